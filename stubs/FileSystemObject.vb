' Stand-in for the COM class Scripting.FileSystemObject, which is not to be had off Windows.
' Only CopyFile, which the computer import calls, is here.
<Runtime.InteropServices.ProgId("Scripting.FileSystemObject")>
Public Class FileSystemObject

    Public Sub CopyFile(ByVal source As String, ByVal destination As String, Optional ByVal overwrite As Boolean = True)
        IO.File.Copy(source, destination, overwrite)
    End Sub

End Class
