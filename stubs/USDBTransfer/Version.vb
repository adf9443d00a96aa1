' Stand-in for USDBTransfer.Version (outside code that can't be had): asks an update server over
' HTTP for the newest version of a product. The vendor's server can't be had either; the address
' is the setting USDBTRANSFER_UPDATE_URL (an environment variable), by default the stand-in server
' of stubs/UpdateServer on this machine.
Namespace USDBTransfer

    Public Class Version

        Public Class VersionDef
            Public Major As Integer
            Public Minor As Integer
            Public Build As Integer
            Public Revision As Integer
        End Class

        ''' <summary>
        ''' The server's newest version of sProduct. sExtraQuery, when not empty, is added to the
        ''' request's query. A server that can't be reached or knows no such product throws.
        ''' </summary>
        Public Function GetLatestVersion(ByVal sProduct As String, ByVal sExtraQuery As String) As VersionDef
            Dim sAddress As String = Environment.GetEnvironmentVariable("USDBTRANSFER_UPDATE_URL")
            If String.IsNullOrEmpty(sAddress) Then sAddress = "http://127.0.0.1:8765/"
            sAddress &= "latest?product=" & Uri.EscapeDataString(sProduct)
            If sExtraQuery <> "" Then sAddress &= "&" & sExtraQuery

            Dim request As Net.WebRequest = Net.WebRequest.Create(sAddress)
            request.Timeout = 8000
            Using response As Net.WebResponse = request.GetResponse()
                Using reader As New IO.StreamReader(response.GetResponseStream())
                    Dim latest As Global.System.Version = Global.System.Version.Parse(reader.ReadToEnd().Trim())
                    Return New VersionDef With {.Major = latest.Major, .Minor = latest.Minor,
                                                .Build = Math.Max(latest.Build, 0), .Revision = Math.Max(latest.Revision, 0)}
                End Using
            End Using
        End Function

    End Class

End Namespace
