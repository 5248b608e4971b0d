Imports System.IO
Imports System.Threading
''' <summary>
''' The start: args(0) names the ConnectType (Auto when absent) and an optional "OnlySnapshot"
''' follows it. Runs until quavitor\haltrans.txt appears.
''' </summary>
Module Program
    Public Sub Main(ByVal args() As String)
        ' Every log write fails into a message box while the log folder is missing.
        Directory.CreateDirectory(Connection_Control.TempDir & "tridot")
        Dim ConnType As Connection_Control.ConnectType = Connection_Control.ConnectType.Auto
        If args.Length > 0 Then ConnType = [Enum].Parse(GetType(Connection_Control.ConnectType), args(0))
        Dim Connection As New Connection_Control(ConnType)
        Connection.OnlySnapshot = args.Length > 1 AndAlso args(1) = "OnlySnapshot"
        AddHandler Connection.ConnectionStatusChanged, Sub(Status) Log_Control.Write2Log("ConnectionStatusChanged : " & Status.ToString)
        Connection.StartConnection()
        While Not Connection.ChkClose()
            Application.DoEvents()
            Thread.Sleep(100)
        End While
        Connection.close()
    End Sub
End Module
