' Collects market data items from a DDE server, or from a terminal API object, and appends them as
' numbered comma-separated lines to rotating text files under TempDir. StartConnection drives the
' DDE path: init opens a cold link, plus a hot link unless OnlySnapshot is set. RunSnapshot then
' loads the item list and field list and requests every item once, and StartHotConnection
' subscribes advises that Hot_DDE_Advise turns into further lines. The Terminal_API path hands the
' field list to the terminal object, and its events write the lines instead. All paths share
' BondsListDic, FieldsList and the single writer with its line and file counters, and report
' progress through ConnectionStatusChanged; error lines start with -99 and the snapshot trailer
' with 99.
#Region "Includes"

Imports System.IO
Imports System.Threading
Imports System.ComponentModel
Imports Client


#End Region


Public Class Connection_Control
#Region "Variables"
    ''' <summary>
    ''' Time of the last forced flush in write2File, compared on every written line.
    ''' </summary>
    Dim LastTimedFlush As DateTime = Now
    ''' <summary>
    ''' The hot link carries the long-lived advises; the cold link serves one-off requests during
    ''' the snapshot and whenever a bond line is rebuilt. Both use the same service and topic.
    ''' </summary>
    Private WithEvents Hot_DDE As DDE_Control
    Private WithEvents Cold_DDE As DDE_Control
    Private WithEvents Terminal As Tlc_terminal

    ''' <summary>
    ''' Values raised through ConnectionStatusChanged; each err value names the stage that failed.
    ''' </summary>
    Public Enum ConnectStatus
        Init = 0
        connecting = 1
        connected = 2
        RunSnapShot = 3
        closeing = 4
        disconnected = 5
        errInit = 6
        errHotAdvisesConn = 7
        errSnapShot = 8
        errConn = 9
    End Enum

    Public Enum ConnectType
        Auto = 0
        Bizportal = 1
        Terminal = 2
        Megama = 3
        Tiker = 4
        TradeOne = 5
        Terminal_API = 6
    End Enum

    ''' <summary>
    ''' Set by the constructor; Bizportal and Terminal also pick the field-then-item naming scheme
    ''' in GetColdDataLine, every other type item-then-field.
    ''' </summary>
    Private iConnectionType As Connection_Control.ConnectType = Connection_Control.ConnectType.Auto

    ''' <summary>
    ''' CStr on these values gives the number, which becomes the first column of a line, e.g. an
    ''' FxRates item writes "3,key,value".
    ''' </summary>
    Public Enum ConnectDataType
        Bond = 1
        Convs = 2
        FxRates = 3
        DollarFuture = 4
        ETF = 5
        Books = 6
    End Enum



    ''' <summary>
    ''' Item key to section type, filled from BondList.csv; a key listed twice keeps the type of its
    ''' first section.
    ''' </summary>
    Private BondsListDic As New Dictionary(Of String, ConnectDataType)
    Private FieldsList As New List(Of String)
    ''' <summary>
    ''' TempDir is read by the two file-name initializers below when an instance is built, so it
    ''' must be set before New is called.
    ''' </summary>
    Public Shared TempDir As String = ""
    ''' <summary>
    ''' {0} is replaced by FileIndex to name the current output file.
    ''' </summary>
    Private OutPutFileName As String = TempDir + "quavitor\DdeOutPut{0}.txt"
    Private CloseConnectionFileName As String = TempDir + "quavitor/haltrans.txt"
    Private fs As FileStream
    Private sr As StreamReader
    ''' <summary>
    ''' Work queue for CheckUpdates, guarded by SyncLock on the list itself.
    ''' </summary>
    Private NeededUpdateList As New List(Of String)
    Private TrdupdateData As New Thread(AddressOf CheckUpdates)

    Friend Event ConnectionStatusChanged(ByVal Status As ConnectStatus)

    ''' <summary>
    ''' LineIndex numbers lines within the current output file from 1; FileIndex advances when
    ''' write2File rotates to a new file.
    ''' </summary>
    Dim LineIndex As Integer = 1
    Dim FileIndex As Integer = 0

    Dim wf As StreamWriter = Nothing

    Dim Dde_Topic As String
    Dim Dde_Service As String
    ''' <summary>
    ''' Set by close so that advise handlers still in flight stop writing.
    ''' </summary>
    Dim RunExit As Boolean = False
    ''' <summary>
    ''' When True, init opens no hot link and StartConnection reports connected right after the
    ''' snapshot.
    ''' </summary>
    Friend OnlySnapshot As Boolean = False
    ''' <summary>
    ''' The two totals are exposed through the properties; the two Checked counters track runs of
    ''' good and bad reads in GetBondLineData.
    ''' </summary>
    Dim iGetgoodData As Integer = 0
    Dim iGetBadData As Integer = 0
    Dim iBadDataChecked As Integer = 0
    Dim iGoodDataChecked As Integer = 0
#End Region

#Region "Properites"
    Public ReadOnly Property GetgoodData As Integer
        Get
            Return iGetgoodData
        End Get
    End Property
    Public ReadOnly Property GetBadData As Integer
        Get
            Return iGetBadData
        End Get
    End Property
#End Region

#Region "Methods"
    ''' <summary>
    ''' Maps the connection type to a DDE service and topic; Bizportal and Terminal share one pair,
    ''' Auto gets empty strings and Terminal_API sets none because it uses no DDE link.
    ''' </summary>
    Public Sub New(ByVal ConnectType As ConnectType)

        Select Case ConnectType
            Case Connection_Control.ConnectType.Bizportal
                Dde_Service = "STAR32"
                Dde_Topic = "DDE"
            Case Connection_Control.ConnectType.Terminal
                Dde_Service = "STAR32"
                Dde_Topic = "DDE"
            Case Connection_Control.ConnectType.Terminal_API
            Case Connection_Control.ConnectType.Megama
                Dde_Service = "Megama"
                Dde_Topic = "tbl"
            Case Connection_Control.ConnectType.Tiker
                Dde_Service = "Mivzak"
                Dde_Topic = "onl"
            Case Connection_Control.ConnectType.TradeOne
                Dde_Service = "tradeone"
                Dde_Topic = "cds"
            Case Connection_Control.ConnectType.Auto
                Dde_Service = ""
                Dde_Topic = ""
        End Select

        iConnectionType = ConnectType
    End Sub

    ''' <summary>
    ''' Clears old output files, then opens the links. Cold-link failure returns False. Hot-link
    ''' failure raises errInit and writes a -99 line, but init still raises connecting and returns
    ''' True. For Terminal_API a failed Tlc_Init throws into the inner Catch, which reports errInit
    ''' and returns False.
    ''' </summary>
    Public Function init() As Boolean
        Try
            ClearAllOutPutFile()
            Try
                RaiseEvent ConnectionStatusChanged(ConnectStatus.Init)
                If iConnectionType <> ConnectType.Terminal_API Then
                    Cold_DDE = New DDE_Control(Dde_Service, Dde_Topic)
                    If Cold_DDE.IsConnected = True Then
                        If OnlySnapshot = False Then
                            Hot_DDE = New DDE_Control(Dde_Service, Dde_Topic)
                            If Hot_DDE.IsConnected = True Then
                                Hot_DDE.IsHot = True
                            Else
                                RaiseEvent ConnectionStatusChanged(ConnectStatus.errInit)
                                write2File("-99,Cannaot Init3", True)
                            End If

                        End If
                        RaiseEvent ConnectionStatusChanged(ConnectStatus.connecting)
                        Return True
                    Else
                        RaiseEvent ConnectionStatusChanged(ConnectStatus.errInit)
                        write2File("-99,Cannaot Init2", True)
                        Return False
                    End If
                Else
                    Terminal = New Tlc_terminal
                    If Terminal.Tlc_Init() Then
                    Else
                        Throw New Exception("Terminal Not Init")
                    End If
                End If
                Return True
            Catch ex As Exception

                RaiseEvent ConnectionStatusChanged(ConnectStatus.errInit)
                write2File("-99,Cannaot Init1", True)
                Log_Control.Write2Log("Connection_Control init New DDE_Control ERR :  " + ex.Message + " Place : " + ex.StackTrace, True, True)

                Return False
            End Try
        Catch ex As Exception

            ' Reached mainly when ClearAllOutPutFile throws, e.g. because the quavitor folder does
            ' not exist.
            Log_Control.Write2Log("Connection_Control init ERR :  " + ex.Message + " Place : " + ex.StackTrace, True, True)
            RaiseEvent ConnectionStatusChanged(ConnectStatus.errInit)
                write2File("-99,Cannaot Init2", False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Needs init to have created Hot_DDE; if it is Nothing, the resulting exception is caught and
    ''' False is returned. countBad counts consecutive failed advises and resets on each success, so
    ''' 16 failures in a row abort with errHotAdvisesConn, while 15 failures followed by a success
    ''' carry on.
    ''' </summary>
    Public Function StartHotConnection() As Boolean
        Try

            If Hot_DDE.IsConnected Then

                Dim countBad As Integer = 0
                For Each key As String In BondsListDic.Keys
                    If Hot_DDE.DDE_StartAdvise(key, False) = True Then
                        countBad = 0
                    Else
                        countBad += 1
                    End If
                    If countBad > 15 Then
                        RaiseEvent ConnectionStatusChanged(ConnectStatus.errHotAdvisesConn)
                        write2File("-99,Bad Too Much Start Advise", True)
                        Return False

                    End If
                Next


            Else
                Return False
            End If


            Return True

        Catch ex As Exception
            Log_Control.Write2Log("Connection_Control StartHotConnection ERR :  " + ex.Message + " Place : " + ex.StackTrace, True, True)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads both lists and passes the fields to the terminal; connected is raised later by
    ''' Terminal_EndSnapShot, not here.
    ''' </summary>
    Public Function StartTerminalConnection() As Boolean
        Try

            RaiseEvent ConnectionStatusChanged(ConnectStatus.connecting)
            GetBondsList()
            GetBondFieldsList()
            Terminal.ConnectList2Terminal(FieldsList)
            RaiseEvent ConnectionStatusChanged(ConnectStatus.RunSnapShot)
            Return True
        Catch ex As Exception
            RaiseEvent ConnectionStatusChanged(ConnectStatus.errSnapShot)
            Log_Control.Write2Log("Connection_Control StartTerminalConnection ERR :  " + ex.Message + " Place : " + ex.StackTrace, True, True)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' RunExit is set first so that callbacks pumped by DoEvents below return without writing.
    ''' Passing False leaves the hot link's advises and the link itself alive, which is how
    ''' RunSnapShot's error path closes.
    ''' </summary>
    Public Sub close(Optional ByVal CloseAdvises As Boolean = True)
        RunExit = True
        If Hot_DDE IsNot Nothing Then
            Hot_DDE.IsHot = False
            If Not fs Is Nothing Then
                fs.Close()
            End If
            If Not sr Is Nothing Then
                sr.Close()
            End If
            If Not wf Is Nothing Then
                wf.Close()
            End If
            ' Gives queued window messages, including pending DDE callbacks, a chance to run
            ' before the advises are stopped.
            For i = 1 To 50
                System.Windows.Forms.Application.DoEvents()
            Next
            RaiseEvent ConnectionStatusChanged(ConnectStatus.closeing)
            If CloseAdvises Then
                Hot_DDE.DDE_StopAllAdvises()
                Hot_DDE.Dispose()

            End If
        ElseIf Not wf Is Nothing Then
            ' With no hot link, as in OnlySnapshot and Terminal_API, the writer is closed here.
            wf.Close()
        End If
        If Cold_DDE IsNot Nothing Then
            Cold_DDE.Dispose()
        End If
        RaiseEvent ConnectionStatusChanged(ConnectStatus.disconnected)
    End Sub

    ''' <summary>
    ''' Lines such as "--Convs--" switch the type for the lines after them; lines before any header
    ''' count as Bond. For example, "--ETF--" followed by "ABC" stores ABC as ETF.
    ''' FileShare.ReadWrite lets the list be read while another process has it open for writing.
    ''' </summary>
    Public Function GetBondsList()
        Dim FullFileName = TempDir + "quavitor\BondList.csv"
        fs = New FileStream(FullFileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
        sr = New StreamReader(fs)
        BondsListDic.Clear()
        Dim DataType As ConnectDataType = ConnectDataType.Bond
        Dim Line As String = sr.ReadLine()
        While Not Line Is Nothing
            Select Case Line
                Case "--Bonds--"
                    DataType = ConnectDataType.Bond
                Case "--Convs--"
                    DataType = ConnectDataType.Convs
                Case "--FxRates--"
                    DataType = ConnectDataType.FxRates
                Case "--DollarFuture--"
                    DataType = ConnectDataType.DollarFuture
                Case "--ETF--"
                    DataType = ConnectDataType.ETF
                Case "--Books--"
                    DataType = ConnectDataType.Books
                Case Else
                    If Not BondsListDic.ContainsKey(Line) Then BondsListDic.Add(Line, DataType)
            End Select
           
            Line = sr.ReadLine()
        End While
        sr.Close()
        fs.Close()
        sr.Dispose()
        fs.Dispose()

        Return True
    End Function

    ''' <summary>
    ''' Bond items go through GetBondLineData; an "Error" from it closes the connection without
    ''' stopping advises and returns False. Books items match no case and produce no line. Any
    ''' exception writes a -99 line and raises errSnapShot.
    ''' </summary>
    Public Function RunSnapShot() As Boolean
        Try
            GetBondsList()
            GetBondFieldsList()

            RaiseEvent ConnectionStatusChanged(ConnectStatus.RunSnapShot)
            For Each key As String In BondsListDic.Keys
                Select Case BondsListDic.Item(key)
                    Case ConnectDataType.Bond
                        Dim DataInline As String = GetBondLineData(key)
                        If DataInline = "Error" Then
                            close(False)
                            RaiseEvent ConnectionStatusChanged(ConnectStatus.errSnapShot)
                            Return False
                        Else
                            write2File(DataInline)
                        End If
                    ' For Bizportal and Terminal an advise is held open only around the single
                    ' request; other types request directly.
                    Case ConnectDataType.Convs, ConnectDataType.FxRates, ConnectDataType.DollarFuture, ConnectDataType.ETF
                        Dim DataInline As String = ""
                        'for now we will grab convesions without advise
                        If iConnectionType = ConnectType.Bizportal OrElse iConnectionType = ConnectType.Terminal Then
                            ' unless its bizportal or terminal
                            If Cold_DDE.DDE_StartAdvise(key, True) Then
                                DataInline = Cold_DDE.DDE_Request(key)
                                Cold_DDE.DDE_StopAdvise(key)
                            Else
                                DataInline = "ERROR"
                            End If
                        Else
                            DataInline = Cold_DDE.DDE_Request(key)

                        End If
                        If DataInline = "ERROR" Then
                        End If

                        ' Line layout is type number, item key, raw value.
                        write2File(CStr(BondsListDic.Item(key)) + "," + key + "," + DataInline)

                End Select
            Next
            ' Flushed trailer marking the end of the snapshot for whatever reads the output file.
            write2File("99,Finish SnapShot", True)
            Return True
        Catch ex As Exception
            RaiseEvent ConnectionStatusChanged(ConnectStatus.errSnapShot)
            write2File("-99,Cannaot RunSnapShot", True)
            Log_Control.Write2Log("Connection_Control RunSnapShot ERR :  " + ex.Message + " Place : " + ex.StackTrace, True, True)

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the stages in order and stops silently at the first one that returns False; the failing
    ''' stage has already raised its own error status.
    ''' </summary>
    Public Sub StartConnection()
        If iConnectionType <> ConnectType.Terminal_API Then
            If init() Then
                If RunSnapShot() Then

                    If OnlySnapshot = False Then
                        If StartHotConnection() Then
                            RaiseEvent ConnectionStatusChanged(ConnectStatus.connected)
                        Else
                        End If
                    Else
                        RaiseEvent ConnectionStatusChanged(ConnectStatus.connected)
                    End If
                Else

                End If
            Else
            End If
        Else
            If init() Then
                StartTerminalConnection()
            Else
            End If
        End If

    End Sub

    ''' <summary>
    ''' Reduces the key to the bare item number, e.g. "UTIM1234" becomes "1234" for Bizportal or
    ''' Terminal and "1234_A" becomes "1234" otherwise, then reads every field through the cold
    ''' link. Bizportal and Terminal reads hold an advise open for each field. A good read gives
    ''' "1,1234,f1,f2,…" and an empty read gives "-1,1234".
    ''' </summary>
    Public Function GetBondLineData(ByVal Key As String) As String
        Dim returnVal As String = ""
        Dim BondLine As String = ""
        Dim bondNumber As String = ""
        If iConnectionType = ConnectType.Bizportal OrElse iConnectionType = ConnectType.Terminal Then
            bondNumber = Key.Replace("UTIM", "")
            BondLine = GetColdDataLine(bondNumber, True)
        Else
            bondNumber = Key.Split("_")(0)
            BondLine = GetColdDataLine(bondNumber, False)
        End If


        BondLine = BondLine.Replace(System.Environment.NewLine, "")
        If BondLine.Length > 0 AndAlso Not BondLine.Contains("ERROR") Then
            returnVal = CStr(ConnectDataType.Bond) & "," & bondNumber & "," & BondLine
            iGetgoodData += 1
            iGoodDataChecked += 1
            ' Only a run of 11 consecutive good reads clears the bad count. Fewer good reads
            ' between failures let bad reads accumulate, and the 101st returns "Error".
            If iGoodDataChecked > 10 Then
                iGoodDataChecked = 0
                iBadDataChecked = 0
            End If

        Else
            returnVal = "-1" & "," & bondNumber
            iGetBadData += 1
            iBadDataChecked += 1
            iGoodDataChecked = 0
            If iBadDataChecked > 100 Then
                write2File("-99,100 Bad GetBondLineData Emety", True)
                Log_Control.Write2Log("Connection Problem GetBondLineData Emepty > 100", True, True)

                Return "Error"
            End If

        End If
        Return returnVal
    End Function
    ''' <summary>
    ''' Duplicate field names are dropped while file order is kept; that order fixes the column
    ''' order of every bond line.
    ''' </summary>
    Public Function GetBondFieldsList()
        Dim FullFileName = TempDir + "quavitor\DdeFields.csv"

        fs = New FileStream(FullFileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
        sr = New StreamReader(fs)
        FieldsList.Clear()

        Dim line As String = sr.ReadLine()
        While Not line Is Nothing
            If Not FieldsList.Contains(line) Then FieldsList.Add(line)
            line = sr.ReadLine()
        End While
        sr.Close()
        fs.Close()
        sr.Dispose()
        fs.Dispose()
        Return True
    End Function

#End Region

#Region "Events"
    ''' <summary>
    ''' Work is done only while DDE_Pause returns True. Bond updates ignore Value and rebuild the
    ''' whole line through the cold link; the other types write Value directly. An item missing from
    ''' BondsListDic makes the dictionary lookup throw.
    ''' </summary>
    Private Sub Hot_DDE_Advise(ByVal Item As String, ByVal Value As String) Handles Hot_DDE.Advise
        If RunExit Then Exit Sub
        If Hot_DDE.DDE_Pause Then
            Select Case BondsListDic.Item(Item)
                Case ConnectDataType.Bond
                    Dim BondLine As String = GetBondLineData(Item)
                    If BondLine = "Error" Then
                        RaiseEvent ConnectionStatusChanged(ConnectStatus.errConn)
                    Else
                        write2File(BondLine)
                    End If

                Case ConnectDataType.Convs, ConnectDataType.FxRates, ConnectDataType.DollarFuture, ConnectDataType.ETF
                    write2File(CStr(BondsListDic.Item(Item)) + "," + Item + "," + Value.Trim.Replace(System.Environment.NewLine, ""))
                    iGetgoodData += 1

            End Select
            If RunExit Then Exit Sub
            ' When resuming fails, pending messages are pumped so the link can make progress.
            If Not Hot_DDE.DDE_Resume Then
                System.Windows.Forms.Application.DoEvents()
            End If
        Else
            System.Windows.Forms.Application.DoEvents()
        End If
    End Sub

    ''' <summary>
    ''' Raised once the terminal's snapshot is done; the book bulks are added before the trailer and
    ''' the connected status.
    ''' </summary>
    Private Sub Terminal_EndSnapShot() Handles Terminal.EndSnapShot
        Terminal.AddBookBluks(FieldsList)

        write2File("99,Finish SnapShot", True)
        RaiseEvent ConnectionStatusChanged(ConnectStatus.connected)
    End Sub
    ''' <summary>
    ''' Items can arrive without leading zeros, so an unknown key is retried padded to eight digits,
    ''' e.g. "12345" becomes "00012345". An empty Value writes "-1,key".
    ''' </summary>
    Private Sub Terminal_Advise(ByVal Item As String, ByVal Value As String) Handles Terminal.Advise
        If RunExit Then Exit Sub
        Dim ItemKey As String = Item
        If Not BondsListDic.ContainsKey(ItemKey) Then
            ItemKey = ItemKey.PadLeft(8, "0")
        End If

        If BondsListDic.ContainsKey(ItemKey) Then
            Dim DataInline As String
            If Value <> "" Then
                DataInline = CStr(BondsListDic.Item(ItemKey)) & ","
                DataInline &= ItemKey & "," & Value
                iGetgoodData += 1
            Else
                DataInline = "-1," & ItemKey
            End If

            write2File(DataInline)
        Else
            System.Windows.Forms.Application.DoEvents()
        End If
    End Sub

    ''' <summary>
    ''' Polls every 200 ms without end. Each pass handles as many items as the queue held at its
    ''' start, always taking the head item and removing it after the cold read, and holds the lock
    ''' only around the list access.
    ''' </summary>
    Public Sub CheckUpdates()
        While 1 = 1
            If NeededUpdateList.Count > 0 Then
                For i = 0 To NeededUpdateList.Count - 1
                    Dim Value As String
                    Dim Item As String
                    SyncLock NeededUpdateList
                        Item = NeededUpdateList.Item(0)
                    End SyncLock
                    Value = GetColdDataLine(Item)

                    If Value IsNot Nothing Then
                        System.Windows.Forms.Application.DoEvents()
                    End If
                    SyncLock NeededUpdateList
                        NeededUpdateList.Remove(Item)
                    End SyncLock
                Next
            End If
            Thread.Sleep(200)
        End While

    End Sub
    ''' <summary>
    ''' Builds one item name per field, e.g. field LAST and item 1234 become "LAST1234" for
    ''' Bizportal or Terminal and "1234LAST" otherwise. Commas are stripped from values so they
    ''' cannot shift columns, and a lone space counts as empty. With N fields the result has N-1
    ''' separators, so it is returned only if the values add up to at least two characters: with
    ''' three fields, ",,5" has length 3, which is not over 3, so "" is returned.
    ''' </summary>
    Public Function GetColdDataLine(ByVal Item As String, Optional ByVal NeedAdvise As Boolean = False)
        Dim ret As String = ""
        Dim shortItem As String
        If iConnectionType = ConnectType.Bizportal OrElse iConnectionType = ConnectType.Terminal Then
            shortItem = Item.Replace("UTIM", "")
        Else
            shortItem = Item.Split("_")(0)
        End If

        For j = 0 To FieldsList.Count - 1
            If j > 0 Then ret += ","
            Dim ItemName = ""
            If iConnectionType = ConnectType.Bizportal OrElse iConnectionType = ConnectType.Terminal Then
                ItemName = FieldsList.Item(j) + shortItem
            Else

                ItemName = shortItem + FieldsList.Item(j)
            End If
            Dim val As String
            If NeedAdvise Then
                If Cold_DDE.DDE_StartAdvise(ItemName, True) Then
                    val = Cold_DDE.DDE_Request(ItemName)
                    Cold_DDE.DDE_StopAdvise(ItemName)
                Else
                    val = "ERROR"
                End If
            Else
                val = Cold_DDE.DDE_Request(ItemName)

            End If

            If val.Contains(",") Then
                val = val.Replace(",", "")
            End If
            If val.Length = 1 AndAlso val = " " Then
                val = ""
            End If
            ret += val

        Next
        If ret.Length > FieldsList.Count Then
            Return ret
        End If
        Return ""
    End Function
    Private Sub Cold_DDE_Advise(Item As String, Value As String) Handles Cold_DDE.Advise

    End Sub
    Public Sub ClearAllOutPutFile()
        Dim dirsplit() As String = OutPutFileName.Split("\")

        ' The segments before the last one are the folder and the last is the file pattern, with
        ' {0} turned into * so every numbered output file matches.
        For Each outPutFiles In Directory.GetFiles(String.Join("\", dirsplit, 0, dirsplit.Length - 1), dirsplit(dirsplit.Length - 1).Replace("{0}", "*"))
            File.Delete(outPutFiles)
        Next
    End Sub
    ''' <summary>
    ''' The writer opens in append mode, so the file for the new index is deleted first to make it
    ''' start empty.
    ''' </summary>
    Public Sub ClearCurrectOutPutFile()
        Dim FileName As String = OutPutFileName.Replace("{0}", FileIndex)
        If File.Exists(FileName) Then
            File.Delete(FileName)
        End If
    End Sub
    ''' <summary>
    ''' Opens the writer lazily, and again after close because a closed StreamWriter reports no
    ''' BaseStream. Each line becomes "LineIndex,LineStr,#", and the literal "Error" is refused with
    ''' False.
    ''' </summary>
    Public Function write2File(ByVal LineStr As String, Optional ByVal FlushFile As Boolean = False) As Boolean
        If wf Is Nothing OrElse wf.BaseStream Is Nothing Then
            wf = New StreamWriter(OutPutFileName.Replace("{0}", FileIndex), True)
        End If


        If LineStr <> "Error" Then
            ' Flushes are forced about every two seconds, and always when the caller asks.
            ' Lines in between may stay buffered.
            If DateDiff(DateInterval.Second, LastTimedFlush, Now) > 1 Then
                LastTimedFlush = Now
                FlushFile = True
            End If
            Dim Lstr = LineIndex & "," & LineStr & ",#"
            LineIndex += 1
            wf.WriteLine(Lstr)
            If LineIndex = 10000 Then
                wf.WriteLine("EndOfFile,#")
                wf.Flush()
                wf.Close()
                wf.Dispose()
                FileIndex += 1
                LineIndex = 1
                ClearCurrectOutPutFile()
                wf = New StreamWriter(OutPutFileName.Replace("{0}", FileIndex), True)
            Else
                If FlushFile Then
                    wf.Flush()
                End If

            End If

            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' The halt file is deleted as soon as it is seen, so each file placed there makes this return
    ''' True once.
    ''' </summary>
    Public Function ChkClose() As Boolean
        If System.IO.File.Exists(CloseConnectionFileName) Then
            File.Delete(CloseConnectionFileName)
            Return True
        Else
            Return False
        End If
    End Function
#End Region
End Class
