Imports System.IO
Imports System.Net.Sockets
Imports System.Threading
Imports NUnit.Framework

''' <summary>Terminal_API jobs, served by the stand-in terminal stubs/Terminal on port 7170.</summary>
Public Class TerminalTests
    <Test>
    Public Sub WithNoTerminalInitFails()
        ' No terminal listens on port 7170, so init fails with -99,Cannaot Init1. A bare
        ' Tlc_terminal also refuses both init and book subscriptions.
        TestFolder.Prepare({"00000001"}, {"S|1"})
        Dim Connection As New Connection_Control(Connection_Control.ConnectType.Terminal_API)
        Connection.StartConnection()
        Connection.close()
        Assert.AreEqual({"-99,Cannaot Init1"}, TestFolder.Records())
        Dim Terminal As New Tlc_terminal
        Assert.IsFalse(Terminal.Tlc_Init())
        Assert.IsFalse(Terminal.AddBookBluks(New List(Of String) From {"--Books--", "S|1"}))
    End Sub

    <Test>
    Public Sub SnapshotEndsOnThe851stMessageThenBooksAndChangesFollow()
        Dim Ids As IEnumerable(Of Integer) = Enumerable.Range(1, 860)
        ' Bond keys are the ids written as eight digits, and the fields list holds the subscribe
        ' lines. 7777 is subscribed but is not a bond, and 9001 is a book.
        TestFolder.Prepare(Ids.Select(Function(i) i.ToString("D8")).Concat({"--Books--", "00009001"}),
                           Ids.Concat({7777}).Select(Function(i) "S|" & i).Concat({"--Books--", "S|9001"}))
        Dim DataFile As String = TestFolder.Root & "terminal.txt"
        Dim Data As String() = Ids.Select(Function(i) i & "|v" & i).Concat({"7777|x", "9001|b1"}).ToArray()
        ' Id 2 gets an empty value, which gives the -1 record for bond 00000002.
        Data(1) = "2|"
        File.WriteAllLines(DataFile, Data)
        ' The terminal reads the data file on each use, so the later rewrite reaches the
        ' connection as a change to id 1.
        Dim Terminal As Process = Process.Start(New ProcessStartInfo("mono", """" & Path.Combine(TestContext.CurrentContext.TestDirectory, "Terminal.exe") & """ """ & DataFile & """") With {.UseShellExecute = False})
        Try
            WaitForTerminal()
            Dim Connection As New Connection_Control(Connection_Control.ConnectType.Terminal_API)
            Connection.StartConnection()
            Assert.IsTrue(TestFolder.WaitFor("99,Finish SnapShot"))
            ' Lines after the snapshot's end are flushed once two seconds have passed since the last flush.
            Thread.Sleep(3000)
            Data(0) = "1|w1"
            File.WriteAllLines(DataFile, Data)
            Assert.IsTrue(TestFolder.WaitFor("1,00000001,w1"))
            Dim Records As List(Of String) = TestFolder.Records()
            Assert.AreEqual("1,00000001,v1", Records(0))
            Assert.Contains("-1,00000002", Records)
            ' Book 9001 is written as type 6 after the snapshot end, and 7777 is never written
            ' because it has no bond.
            Assert.Greater(Records.IndexOf("6,00009001,b1"), Records.IndexOf("99,Finish SnapShot"))
            Assert.IsFalse(Records.Exists(Function(Record) Record.Contains("7777")))
            ' A list file missing when the terminal is reached.
            File.Delete(TestFolder.Root & "quavitor/DdeFields.csv")
            Dim Statuses As New List(Of Connection_Control.ConnectStatus)
            ' The terminal is still serving, so the missing DdeFields.csv is what ends this
            ' connection with errSnapShot.
            Connection = New Connection_Control(Connection_Control.ConnectType.Terminal_API)
            AddHandler Connection.ConnectionStatusChanged, Sub(Status) Statuses.Add(Status)
            Connection.StartConnection()
            Assert.AreEqual(Connection_Control.ConnectStatus.errSnapShot, Statuses.Last())
        Finally
            ' The terminal accepts clients without end, so it must be killed.
            Terminal.Kill()
            Terminal.WaitForExit()
        End Try
    End Sub

    ''' <summary>
    ''' Tries to connect up to 100 times, 100 ms apart, and returns quietly if the terminal never
    ''' listens. Each probe closes at once, which ends its session on the terminal.
    ''' </summary>
    Private Shared Sub WaitForTerminal()
        For i = 1 To 100
            Try
                Using Probe As New TcpClient("127.0.0.1", 7170)
                    Return
                End Using
            Catch ex As SocketException
                Thread.Sleep(100)
            End Try
        Next
    End Sub
End Class
