Imports System.IO
Imports System.Threading
Imports NUnit.Framework

''' <summary>DDE jobs, served by the stand-in libuser32.so from the file DDE_SERVER_FILE names.</summary>
Public Class DdeTests
    ''' <summary>
    ''' Writes the lines the server answers from: first the service and topic, such as Megama|tbl,
    ''' then item|value pairs. Because the variable is set on each call, a second Serve replaces the
    ''' data under a connection that is already open.
    ''' </summary>
    Private Shared Sub Serve(ParamArray Lines() As String)
        File.WriteAllLines(TestFolder.Root & "server.txt", Lines, System.Text.Encoding.GetEncoding(1255))
        Environment.SetEnvironmentVariable("DDE_SERVER_FILE", TestFolder.Root & "server.txt")
    End Sub

    ''' <summary>
    ''' OnlySnapshot must be set before StartConnection, because StartConnection decides whether hot
    ''' links follow the snapshot. Callers must close the connection.
    ''' </summary>
    Private Shared Function Start(Type As Connection_Control.ConnectType, Optional OnlySnapshot As Boolean = False) As Connection_Control
        Dim Connection As New Connection_Control(Type) With {.OnlySnapshot = OnlySnapshot}
        Connection.StartConnection()
        Return Connection
    End Function

    <TestCase(Connection_Control.ConnectType.Megama, "Megama|tbl")>
    <TestCase(Connection_Control.ConnectType.Tiker, "Mivzak|onl")>
    <TestCase(Connection_Control.ConnectType.TradeOne, "tradeone|cds")>
    Public Sub SnapshotReadsKeyThenFieldAndMarksMissingBonds(Type As Connection_Control.ConnectType, Service As String)
        ' Bond 1234_A is read as 1234Bid and 1234Ask, and the comma in 1,1 is dropped, giving 11.
        ' Bond 5678 has no items and gives -1, and book B1 gives no snapshot record although it is
        ' served.
        TestFolder.Prepare({"1234_A", "5678_B", "--Convs--", "USD", "--ETF--", "E1", "--Books--", "B1"}, {"Bid", "Ask"})
        Serve(Service, "1234Bid|10", "1234Ask|1,1", "USD|3.5", "E1|7", "B1|1")
        Start(Type).close()
        Assert.AreEqual({"1,1234,10,11", "-1,5678", "2,USD,3.5", "5,E1,7", "99,Finish SnapShot"}, TestFolder.Records())
    End Sub

    <TestCase(Connection_Control.ConnectType.Bizportal)>
    <TestCase(Connection_Control.ConnectType.Terminal)>
    Public Sub SnapshotReadsFieldThenKeyWithoutUtim(Type As Connection_Control.ConnectType)
        ' These types expect STAR32|DDE and put the field first, so UTIM1234 is read as Bid1234
        ' and written as bond 1234.
        TestFolder.Prepare({"UTIM1234", "--FxRates--", "EUR"}, {"Bid", "Ask"})
        Serve("STAR32|DDE", "Bid1234|10", "Ask1234|11", "EUR|4.1")
        Start(Type).close()
        Assert.AreEqual({"1,1234,10,11", "3,EUR,4.1", "99,Finish SnapShot"}, TestFolder.Records())
    End Sub

    <Test>
    Public Sub HotLinkWritesChangedBondAgainAndChangedConversion()
        TestFolder.Prepare({"1234_A", "--Convs--", "USD"}, {"Bid", "Ask"})
        Serve("Megama|tbl", "1234_A|t1", "USD|3.5", "1234Bid|10", "1234Ask|11")
        Dim Connection As Connection_Control = Start(Connection_Control.ConnectType.Megama)
        ' Bid becomes 12, so the bond is written again as a whole line with the unchanged Ask 11,
        ' and USD keeps its ₪. The order of the change records is not asserted.
        Serve("Megama|tbl", "1234_A|t2", "USD|3.6₪", "1234Bid|12", "1234Ask|11")
        Thread.Sleep(1500)
        Connection.close()
        CollectionAssert.AreEquivalent({"1,1234,10,11", "2,USD,3.5", "99,Finish SnapShot", "1,1234,12,11", "2,USD,3.6₪"}, TestFolder.Records())
    End Sub

    <Test>
    Public Sub OnlySnapshotOpensNoHotLink()
        TestFolder.Prepare({"--Convs--", "USD"}, {"Bid"})
        Serve("Megama|tbl", "USD|3.5")
        Dim Connection As Connection_Control = Start(Connection_Control.ConnectType.Megama, True)
        ' No hot link is open, so 3.6 never appears.
        Serve("Megama|tbl", "USD|3.6")
        Thread.Sleep(1500)
        Connection.close()
        Assert.AreEqual({"2,USD,3.5", "99,Finish SnapShot"}, TestFolder.Records())
        ' close released the output file.
        File.Open(TestFolder.Root & "quavitor/DdeOutPut0.txt", FileMode.Open, FileAccess.ReadWrite, FileShare.None).Close()
    End Sub

    <Test>
    Public Sub AnotherServiceFailsInit()
        TestFolder.Prepare({"1234_A"}, {"Bid"})
        Serve("Megama|tbl", "1234Bid|10")
        ' Tiker expects Mivzak|onl, so init fails and only the -99 record is written.
        Start(Connection_Control.ConnectType.Tiker).close()
        Assert.AreEqual({"-99,Cannaot Init2"}, TestFolder.Records())
    End Sub

    <Test>
    Public Sub HaltransClosesTheStartedProgram()
        TestFolder.Prepare({"--Convs--", "USD"}, {"Bid"})
        Serve("Megama|tbl", "USD|3.5")
        ' Because haltrans.txt already exists, the loop in Main ends at its first check, after the
        ' snapshot. close then logs the disconnected status as the last line.
        File.WriteAllText(TestFolder.Root & "quavitor/haltrans.txt", "")
        Program.Main({"Megama"})
        Assert.AreEqual({"2,USD,3.5", "99,Finish SnapShot"}, TestFolder.Records())
        StringAssert.EndsWith("ConnectionStatusChanged : disconnected", File.ReadAllLines(TestFolder.Root & "tridot/Log.Txt").Last())
    End Sub

    <Test>
    Public Sub GetColdDataLineNeedsTwoCharactersOfData()
        TestFolder.Prepare({}, {"Bid", "Ask"})
        Serve("Megama|tbl", "5Bid|5", "5Ask|", "52Bid|5", "52Ask|2")
        Dim Connection As New Connection_Control(Connection_Control.ConnectType.Megama) With {.OnlySnapshot = True}
        ' init and GetBondFieldsList must come first, opening the service and loading Bid and Ask.
        ' The values 5 and empty give too little data, so the line is empty; 5 and 2 give 5,2.
        Connection.init()
        Connection.GetBondFieldsList()
        Assert.AreEqual("", Connection.GetColdDataLine("5_A"))
        Assert.AreEqual("5,2", Connection.GetColdDataLine("52_A"))
        Connection.close()
    End Sub

    Private Shared Function Keys(Prefix As String, Count As Integer) As IEnumerable(Of String)
        Return Enumerable.Range(1, Count).Select(Function(i) Prefix & i)
    End Function

    <Test>
    Public Sub SnapshotStopsAfterMoreThan100BadReadsWithout11GoodBetween()
        ' Serve may come before Prepare, because server.txt lies in Root and Prepare empties only
        ' quavitor.
        Serve({"Megama|tbl"}.Concat(Keys("G", 11).Select(Function(Key) Key & "Bid|10")).ToArray())
        TestFolder.Prepare(Keys("B", 100).Concat(Keys("G", 11)).Concat(Keys("C", 100)), {"Bid"})
        ' Eleven good G reads between 100 bad B reads and 100 bad C reads let the snapshot finish.
        Start(Connection_Control.ConnectType.Megama, True).close()
        Assert.AreEqual("99,Finish SnapShot", TestFolder.Records().Last())
        ' With only 10 good reads between them, C1 is the 101st bad read and stops the snapshot.
        TestFolder.Prepare(Keys("B", 100).Concat(Keys("G", 10)).Concat(Keys("C", 1)), {"Bid"})
        Start(Connection_Control.ConnectType.Megama, True).close()
        ' The 110 skipped records are the 100 -1 records and the 10 G records. Only the -99 record
        ' follows, with no 99 record.
        Assert.AreEqual({"-99,100 Bad GetBondLineData Emety"}, TestFolder.Records().Skip(110))
    End Sub
End Class
