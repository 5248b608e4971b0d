' Stands in for the market-data terminal program, which is not to be had here. It listens on
' 127.0.0.1 port 7170 and serves the values of the data file named by its argument, whose lines
' are "id|value" and which is read again whenever it is used. Each message is one line: a client
' sends "S|<id>" to subscribe an id, answered at once with "<id>|<value>", "U|<id>" to end that
' subscription and "X" to end them all. About every 200 ms each changed value of a subscribed id
' is sent again as "<id>|<value>".
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Module Program
    Private DataFile As String

    Sub Main(ByVal args() As String)
        DataFile = args(0)
        Dim Listener As New TcpListener(IPAddress.Loopback, 7170)
        Listener.Start()
        While True
            Dim Client As TcpClient = Listener.AcceptTcpClient()
            Dim Session As New Thread(Sub() Serve(Client)) With {.IsBackground = True}
            Session.Start()
        End While
    End Sub

    ''' <summary>The file's value of Id, or "" when the file lacks it.</summary>
    Private Function ValueOf(ByVal Lines() As String, ByVal Id As String) As String
        For Each Line As String In Lines
            If Line.StartsWith(Id & "|") Then Return Line.Substring(Id.Length + 1)
        Next
        Return ""
    End Function

    Private Sub Serve(ByVal Client As TcpClient)
        ' The value last sent, by subscribed id.
        Dim Subscribed As New Dictionary(Of String, String)
        Dim Writer As New StreamWriter(Client.GetStream()) With {.NewLine = vbLf, .AutoFlush = True}
        Dim Sender As New Thread(Sub() SendChanges(Subscribed, Writer)) With {.IsBackground = True}
        Sender.Start()
        Try
            Dim Reader As New StreamReader(Client.GetStream())
            Dim Line As String = Reader.ReadLine()
            While Line IsNot Nothing
                Dim Parts() As String = Line.Split("|"c)
                SyncLock Subscribed
                    Select Case Parts(0)
                        Case "S"
                            Subscribed(Parts(1)) = ValueOf(File.ReadAllLines(DataFile), Parts(1))
                            Writer.WriteLine(Parts(1) & "|" & Subscribed(Parts(1)))
                        Case "U"
                            Subscribed.Remove(Parts(1))
                        Case "X"
                            Subscribed.Clear()
                    End Select
                End SyncLock
                Line = Reader.ReadLine()
            End While
        Catch ex As IOException
        End Try
        SyncLock Subscribed
            Writer.Close()
        End SyncLock
        Client.Close()
    End Sub

    Private Sub SendChanges(ByVal Subscribed As Dictionary(Of String, String), ByVal Writer As StreamWriter)
        Try
            Do
                Thread.Sleep(200)
                Dim Lines() As String = File.ReadAllLines(DataFile)
                SyncLock Subscribed
                    ' Serve closes the writer once the client has gone.
                    If Writer.BaseStream Is Nothing Then Exit Do
                    For Each Id As String In Subscribed.Keys.ToList()
                        Dim Value As String = ValueOf(Lines, Id)
                        If Value <> Subscribed(Id) Then
                            Subscribed(Id) = Value
                            Writer.WriteLine(Id & "|" & Value)
                        End If
                    Next
                End SyncLock
            Loop
        Catch ex As IOException
        End Try
    End Sub
End Module
