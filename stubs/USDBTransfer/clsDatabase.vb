' Stand-in for USDBTransfer's database classes (outside code that can't be had). clsMYOBDatabase
' opens the MYOB company file through ODBC with the values the Options dialog saved. MYOB's own
' ODBC driver runs only on Windows, so runs and tests name another ODBC driver (SQLite3) and a
' company file made from myob_schema.sql.
Namespace USDBTransfer.Tables

    Public Class clsDatabase
        Friend Connection As OdbcConnection

        ''' <summary>
        ''' The registry root the connection settings are read from, as clsPrisaVel.RegistryKey.
        ''' </summary>
        Public Property RegistryKey As String = "HKEY_CURRENT_USER"
    End Class

    Public Class clsMYOBDatabase
        Inherits clsDatabase

        ''' <summary>
        ''' Opens the company file named in the Options page MYOB (MYOFile, MYODriver, MYOUsername
        ''' and MYOPassword, which is stored encrypted) of the current profile. Any earlier
        ''' connection is closed first. False when the file is missing or the driver refuses it.
        ''' </summary>
        Public Function Connect() As Boolean
            Try
                If Connection IsNot Nothing Then Connection.Close()
                Connection = Nothing

                Dim settings As New PrisaVel.clsPrisaVel(False)
                settings.RegistryKey = RegistryKey
                Dim crypt As New PrisaVel.Crypting
                crypt.RegistryKey = RegistryKey
                ' The same profile path as LorvoZa's PROFILE.
                Dim sPage As String = ("Profiles\" & settings.GetReg("Profiles", "CurrentProfile", "{No Profile}")).ToString.Replace("Profiles\{No Profile}", "") & "\MYOB"

                Dim sFile As String = settings.GetReg(sPage, "MYOFile", "")
                ' A driver such as SQLite's would make a new empty file; MYOB's opens only an
                ' existing company file.
                If Not IO.File.Exists(sFile) Then Return False

                Dim builder As New OdbcConnectionStringBuilder
                ' Options can list no ODBC drivers off Windows and then saves a blank driver: the
                ' stand-in's own driver takes its place.
                builder.Driver = settings.GetReg(sPage, "MYODriver", "")
                If builder.Driver = "" Then builder.Driver = "SQLite3"
                builder("DATABASE") = sFile
                builder("UID") = settings.GetReg(sPage, "MYOUsername", "")
                builder("PWD") = crypt.decrypt_string(settings.GetReg(sPage, "MYOPassword", ""))

                Connection = New OdbcConnection(builder.ConnectionString)
                Connection.Open()
                Return True
            Catch ex As Exception
                Connection = Nothing
                Return False
            End Try
        End Function
    End Class

End Namespace
