Imports System.IO
Imports System.Reflection
Imports NUnit.Framework

Public Class OutputTests
    <Test>
    Public Sub StartWithoutTypeFailsInitAndClosesOnHaltrans()
        TestFolder.Prepare({"1234"}, {"A"})
        File.WriteAllText(TestFolder.Root & "quavitor/DdeOutPut3.txt", "left from an earlier run")
        File.WriteAllText(TestFolder.Root & "quavitor/haltrans.txt", "")
        Program.Main({})
        Assert.AreEqual({"1,-99,Cannaot Init2,#"}, TestFolder.Output())
        Assert.IsFalse(File.Exists(TestFolder.Root & "quavitor/DdeOutPut3.txt"))
        Assert.IsFalse(File.Exists(TestFolder.Root & "quavitor/haltrans.txt"))
        ' A working folder given with backslashes, as on Windows.
        Directory.CreateDirectory(TestFolder.Root & "work/quavitor")
        File.WriteAllText(TestFolder.Root & "work/quavitor/DdeOutPut3.txt", "")
        ' TempDir is shared by every test, so Finally puts it back. The file still being deleted
        ' shows that ClearAllOutPutFile reaches quavitor under a folder given with a trailing
        ' backslash.
        Connection_Control.TempDir = TestFolder.Root & "work\"
        Try
            Call New Connection_Control(Connection_Control.ConnectType.Auto).ClearAllOutPutFile()
        Finally
            Connection_Control.TempDir = TestFolder.Root
        End Try
        Assert.IsFalse(File.Exists(TestFolder.Root & "work/quavitor/DdeOutPut3.txt"))
    End Sub

    <Test>
    Public Sub Write2FileNumbersLinesAndStartsTheNextFileAfterLine9999()
        TestFolder.Prepare({}, {})
        Dim Connection As New Connection_Control(Connection_Control.ConnectType.Auto)
        ' Error returns False and is not written, as the first line of the file is x1.
        Assert.IsFalse(Connection.write2File("Error", True))
        For i = 1 To 10000
            Connection.write2File("x" & i, True)
        Next
        Dim First As List(Of String) = TestFolder.Output(0)
        Assert.AreEqual(10000, First.Count)
        Assert.AreEqual("1,x1,#", First(0))
        Assert.AreEqual("9999,x9999,#", First(9998))
        Assert.AreEqual("EndOfFile,#", First(9999))
        Assert.AreEqual({"1,x10000,#"}, TestFolder.Output(1))
    End Sub

    <Test>
    Public Sub GetBondsListTypesKeysBySectionAndKeepsTheFirstType()
        ' Keys before any header are bonds. 100 under --Convs-- keeps the Bond type from its first
        ' entry, and --Bonds-- switches back to Bond.
        TestFolder.Prepare({"100", "--Convs--", "USD", "100", "--FxRates--", "EUR", "--DollarFuture--", "DF",
                            "--ETF--", "E1", "--Books--", "B1", "--Bonds--", "200"}, {})
        Dim Connection As New Connection_Control(Connection_Control.ConnectType.Auto)
        Connection.GetBondsList()
        ' The dictionary is a private field, so it is read through reflection.
        Dim Keys = GetType(Connection_Control).GetField("BondsListDic", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Connection)
        Assert.AreEqual(New Dictionary(Of String, Connection_Control.ConnectDataType) From {
            {"100", Connection_Control.ConnectDataType.Bond}, {"USD", Connection_Control.ConnectDataType.Convs},
            {"EUR", Connection_Control.ConnectDataType.FxRates}, {"DF", Connection_Control.ConnectDataType.DollarFuture},
            {"E1", Connection_Control.ConnectDataType.ETF}, {"B1", Connection_Control.ConnectDataType.Books},
            {"200", Connection_Control.ConnectDataType.Bond}}, Keys)
    End Sub
End Class
