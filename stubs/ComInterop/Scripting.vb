' Stand-in for the COM library Scripting (Microsoft Scripting Runtime, scrrun.dll): only
' FileSystemObject.FileExists, which PrisaVel calls. It tells whether a file (not a folder) exists.
Namespace Scripting

    Public Class FileSystemObject
        Public Function FileExists(ByVal FileSpec As String) As Boolean
            Return System.IO.File.Exists(FileSpec)
        End Function
    End Class

End Namespace
