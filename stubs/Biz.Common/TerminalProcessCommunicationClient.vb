' Stands in for the terminal communication client of the maker's own library, which is not to be
' had here. It holds only what Tlc_terminal calls: a TCP client that sends and reads
' newline-terminated text lines.
Imports System.IO
Imports System.Net.Sockets
Imports System.Threading

Namespace TerminalProccessCommunication
    Public Class TerminalProcessCommunicationClient
        Private Port As Integer
        Private Host As String
        Private Name As String
        Private MessageReceived As Action(Of String, String)
        Private Connected As Action(Of String, String)
        Private ErrorRaised As Action(Of String, String)
        Private Client As TcpClient
        Private Writer As StreamWriter

        ''' <summary>
        ''' No server ever connects to this client, so NewServerConnected is never called; the
        ''' meaning of Flag is not known from the caller and it is not used.
        ''' </summary>
        Public Sub New(ByVal Port As Integer, ByVal MessageReceived As Action(Of String, String), ByVal NewServerConnected As Action(Of String), ByVal Connected As Action(Of String, String), ByVal ErrorRaised As Action(Of String, String), ByVal Flag As Boolean, ByVal Host As String)
            Me.Port = Port
            Me.Host = Host
            Me.Name = Host & ":" & Port
            Me.MessageReceived = MessageReceived
            Me.Connected = Connected
            Me.ErrorRaised = ErrorRaised
        End Sub

        Public Sub Connect()
            Try
                Client = New TcpClient(Host, Port)
            Catch ex As SocketException
                ErrorRaised(Name, "No connection to " & Name & " : " & ex.Message)
                Return
            End Try
            Writer = New StreamWriter(Client.GetStream()) With {.NewLine = vbLf, .AutoFlush = True}
            Connected(Name, "Connection established!")
            Dim Reader As New Thread(AddressOf ReadLines) With {.IsBackground = True}
            Reader.Start()
        End Sub

        Private Sub ReadLines()
            Try
                Dim sr As New StreamReader(Client.GetStream())
                Dim Line As String = sr.ReadLine()
                While Line IsNot Nothing
                    MessageReceived(Name, Line)
                    Line = sr.ReadLine()
                End While
            Catch ex As IOException
                ErrorRaised(Name, "Connection lost : " & ex.Message)
            End Try
        End Sub

        Public Sub Send(ByVal Text As String)
            If Writer Is Nothing Then Throw New InvalidOperationException("Not connected to " & Name)
            SyncLock Writer
                Writer.WriteLine(Text)
            End SyncLock
        End Sub
    End Class
End Namespace
