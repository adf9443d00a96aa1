' Stand-in for USDBTransfer's table classes (outside code that can't be had). A table is one row
' of a MYOB import table: its settable public properties are the import fields, and Store writes
' them, with parameters, to the import table of the connected company file. Members of these base
' classes start with "_" so that the program's field lists leave them out.
Namespace USDBTransfer.Tables

    Public Class GenericTable
        ''' <summary>
        ''' The fields to offer for writing, or Nothing when the table's public properties are the
        ''' fields, as for every table here.
        ''' </summary>
        Public Overridable Function GetWriteFields() As String()
            Return Nothing
        End Function
    End Class

End Namespace

Namespace USDBTransfer.Tables.MYOB

    Public Class MYOB_Table
        Inherits GenericTable

        ' The MYOB table and its key field that the import table fills, and the import table
        ' written to. Only the import table is used here.
        Protected ReadOnly TableName As String
        Protected ReadOnly KeyField As String
        Protected ReadOnly ImportTable As String
        Private _Database As clsDatabase
        Protected _Errors As String = ""
        ' The open entry this row is stored in when its parent stores it.
        Friend Transaction As OdbcTransaction

        Public Sub New(ByVal sTable As String, ByVal sKeyField As String, ByVal sImportTable As String)
            TableName = sTable
            KeyField = sKeyField
            ImportTable = sImportTable
        End Sub

        Public Property _ConnectedDatabase As clsDatabase
            Get
                Return _Database
            End Get
            Set(value As clsDatabase)
                _Database = value
            End Set
        End Property

        ''' <summary>
        ''' The reasons of the last Store's failure, each ended by "|".
        ''' </summary>
        Public ReadOnly Property __LogErrors As String
            Get
                Return _Errors
            End Get
        End Property

        ''' <summary>
        ''' The multi-line entry that gathers rows of this table, or Nothing when each row is an
        ''' entry of its own.
        ''' </summary>
        Public Overridable Function getParent() As ML_MYOB_Table
            Return Nothing
        End Function

        ''' <summary>
        ''' Writes this row to the import table: on its own when bAlone is True, else inside the
        ''' entry its parent has opened. A row the company file refuses gives False, and the reason
        ''' is in __LogErrors.
        ''' </summary>
        Public Overridable Function Store(ByVal bAlone As Boolean) As Boolean
            _Errors = ""
            Try
                Dim fields As New List(Of String)
                For Each prop As Reflection.PropertyInfo In Me.GetType.GetProperties
                    If prop.CanWrite And Not prop.Name.StartsWith("_") Then fields.Add(prop.Name)
                Next

                Using cmd As OdbcCommand = _Database.Connection.CreateCommand()
                    If Not bAlone Then cmd.Transaction = Transaction
                    cmd.CommandText = "INSERT INTO """ & ImportTable & """ (" & String.Join(", ", fields) & ") VALUES (" & _
                        String.Join(", ", fields.Select(Function(f) "?")) & ")"
                    For Each sField As String In fields
                        Dim value As Object = CallByName(Me, sField, CallType.Get)
                        cmd.Parameters.AddWithValue(sField, If(value Is Nothing, DBNull.Value, value))
                    Next
                    cmd.ExecuteNonQuery()
                End Using
                Return True
            Catch ex As Exception
                _Errors &= ImportTable & ": " & ex.Message & "|"
                Return False
            End Try
        End Function
    End Class

    ''' <summary>
    ''' A multi-line entry, such as a general journal: its lines are stored together or not at all.
    ''' </summary>
    Public Class ML_MYOB_Table
        Inherits MYOB_Table

        Private _Lines As New List(Of MYOB_Table)

        Public Sub New()
            MyBase.New("", "", "")
        End Sub

        Public Sub AddLine(ByVal tblLine As MYOB_Table)
            _Lines.Add(tblLine)
        End Sub

        Public Sub ClearLines()
            _Lines.Clear()
        End Sub

        Public ReadOnly Property LineCount As Integer
            Get
                Return _Lines.Count
            End Get
        End Property

        ''' <summary>
        ''' Stores all lines as one entry, in one transaction: if any line is refused, none is kept.
        ''' </summary>
        Public Overrides Function Store(ByVal bAlone As Boolean) As Boolean
            _Errors = ""
            Dim tr As OdbcTransaction = Nothing
            Try
                tr = _ConnectedDatabase.Connection.BeginTransaction()
                For Each tblLine As MYOB_Table In _Lines
                    tblLine.Transaction = tr
                    If tblLine.Store(False) = False Then
                        _Errors &= tblLine.__LogErrors
                        tr.Rollback()
                        Return False
                    End If
                Next
                tr.Commit()
                Return True
            Catch ex As Exception
                _Errors &= ex.Message & "|"
                If tr IsNot Nothing Then tr.Rollback()
                Return False
            End Try
        End Function
    End Class

End Namespace
