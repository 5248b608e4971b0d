' Returns a file's length in bytes, or -1 when the file does not exist and -2 when checking or
' reading throws.
Imports System.IO
Public Class Files_Control
    Public Shared Function GetFileSize(ByVal FileFullPath As String) As Long
        Try
            If IO.File.Exists(FileFullPath) Then
                Return New FileInfo(FileFullPath).Length
            End If
            Return -1
        Catch ex As Exception
            Return -2
        End Try
    End Function
End Class
