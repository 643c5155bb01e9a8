' Stand-in for the Windows Scripting Runtime's FileSystemObject, as the program uses it:
' FileExists and DeleteFile, done on System.IO.
Imports System.Runtime.InteropServices

Namespace Scripting

    <ProgId("Scripting.FileSystemObject")>
    Public Class FileSystemObject

        Public Function FileExists(ByVal FileSpec As String) As Boolean
            Return IO.File.Exists(FileSpec)
        End Function

        Public Sub DeleteFile(ByVal FileSpec As String, Optional ByVal Force As Boolean = False)
            IO.File.Delete(FileSpec)
        End Sub

    End Class

End Namespace
