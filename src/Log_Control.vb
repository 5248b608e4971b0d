' Appends lines to a single shared log file, opening one StreamWriter lazily on the first call and
' keeping it open for every later call. A shared lock serializes writers, and each line is flushed
' at once.
Imports System.IO
Public Class Log_Control
    Private Shared GWriteLog As Boolean = True

    Private Shared objLocker As New Object
    Private Shared objWriter As StreamWriter = Nothing
    Private Shared File_Name As String = Connection_Control.TempDir & "tridot/Log.Txt"

    Public Shared Function Write2Log(ByVal Str As String, Optional ByVal NewLine As Boolean = True, Optional ByVal ShowTime As Boolean = True) As Boolean
        Try
            If Str.ToLower.Contains("err") Then
                Application.DoEvents()
            End If
            If Not GWriteLog Then Return False
            SyncLock (objLocker)
                If objWriter Is Nothing Then
                    If Not System.IO.File.Exists(File_Name) Then
                        System.IO.File.CreateText(File_Name).Dispose()
                    ElseIf Files_Control.GetFileSize(File_Name) > 500000 Then
                        IO.File.Delete(File_Name)
                    End If
                    objWriter = New StreamWriter(File_Name, True)
                End If
                SyncLock objWriter
                    Dim sTxt As String = ""
                    If ShowTime Then
                        ' Example line: short date, " | ", long time, " = ", then the message.
                        sTxt = Now.ToShortDateString & " | " & Now.ToLongTimeString & " = " & Str
                    Else
                        sTxt = Str
                    End If
                    If NewLine Then objWriter.WriteLine(sTxt) Else objWriter.Write(sTxt)
                    objWriter.Flush()
                End SyncLock
            End SyncLock
        Catch ex As Exception
            MsgBox("שגיאה בעת כתיבת לוג : " & ex.Message & " Place :" & ex.StackTrace)
        End Try

        ' True is returned even after a failed write; False only when logging is switched off.
        Return True
    End Function

 
End Class
