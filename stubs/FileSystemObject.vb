' Stand-in for Windows' Scripting.FileSystemObject, which this machine does not have: only
' DeleteFile, which the program calls through CreateObject("scripting.filesystemObject").
Imports System.IO
Imports System.Runtime.InteropServices

Namespace Scripting

    <ProgId("Scripting.FileSystemObject")>
    Public Class FileSystemObject
        ''' <summary>Deletes a file; like the real one, a missing file is an error.</summary>
        Public Sub DeleteFile(ByVal FileSpec As String, Optional ByVal Force As Boolean = False)
            Dim local As String = FileSpec.Replace("\"c, Path.DirectorySeparatorChar)
            If Not File.Exists(local) Then Throw New FileNotFoundException("File not found", FileSpec)
            File.Delete(local)
        End Sub
    End Class

End Namespace
