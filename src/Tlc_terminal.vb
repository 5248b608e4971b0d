Imports Biz.Common
Imports Biz.Common.TerminalProccessCommunication
Imports Biz.Common.ClassesDefinition
Friend Class Tlc_terminal

    ''' <summary>
    ''' Protocol constants: the command letters sent to the terminal and the field positions within
    ''' a received message.
    ''' </summary>
    Public Structure Commands
        Dim i As Integer
        Public Const Subscribe As String = "S"
        Public Const Unsubscribe As String = "U"
        Public Const UnsubscribeAll As String = "X"
        Public Const PaperIdPos As Integer = 0
        Public Const DataPos As Integer = 1
    End Structure
    Private Shared charSeparators As Char() = {"#"c}

    Friend Event Advise(ByVal Item As String, ByVal Value As String)
    Friend Event EndSnapShot()

    Private BizTerminalCon As TerminalProcessCommunicationClient

    ''' <summary>
    ''' Goes up by one for each message with a numeric topic id and down by one for each message
    ''' without one.
    ''' </summary>
    Private Number_Line As Integer = 0
    Private FailConn As Boolean = False

    Private Const ConvertPriceField As String = "Shaar"

    Public Delegate Sub SnapShotEndDelegate()
    Public Delegate Sub UpdateNumberLinesDelegate()
    ''' <summary>
    ''' Message count at which EndSnapShot is raised.
    ''' </summary>
    Private AddBookConnect_Num As Integer = 850

    ''' <summary>
    ''' Pairs a topic id with its data fields.
    ''' </summary>
    Class MyUpdateData

        Private iTopicId As Integer
        Private iTopicData As String()

        Public Property topicId() As Integer
            Get
                Return iTopicId
            End Get
            Set(ByVal value As Integer)
                iTopicId = value
            End Set
        End Property
        Public Property topicData() As String()
            Get
                Return iTopicData
            End Get
            Set(ByVal value As String())
                iTopicData = value
            End Set
        End Property
    End Class


    Public Function Tlc_Init() As Boolean
        Try

            Return ServerStart()

        Catch ex As Exception
            Log_Control.Write2Log("Tlc Tlc_Load ERR : " & ex.Message & " Place :" & ex.StackTrace)
            Return False
        End Try
    End Function

    Public Function ServerStart() As Boolean
        Try

            BizTerminalCon = New TerminalProcessCommunicationClient(7170, AddressOf MessageRecievedFromServerCallback, AddressOf NewServertConnectedCallBack, AddressOf ConnectedToTerminalCallback, AddressOf ErrorCallback, True, "127.0.0.1")
            BizTerminalCon.Connect()
            ' Gives False only if ErrorCallback has already set FailConn by the time Connect
            ' returns.
            If FailConn Then
                Return False
            End If

            Return True
        Catch ex As Exception

            Return False
        End Try
    End Function

    Private Sub MessageRecievedFromServerCallback(ByVal name As String, ByVal message As String)
        Try

            ' Field 0 must parse as an integer topic id, and field 1 is the data. For example,
            ' "12|5.3" raises Advise("12", "5.3"). A message without "|" throws on items(DataPos)
            ' and is only logged.
            Dim items() As String = message.Split("|"c)
            Dim TopicId As Integer
            If Integer.TryParse(items(Commands.PaperIdPos), TopicId) Then

                RaiseEvent Advise(TopicId, items(Commands.DataPos))

                ' The check runs before the increment. With no non-numeric messages, EndSnapShot
                ' fires while handling the 851st message, when the count is still 850.
                If Number_Line = AddBookConnect_Num Then SnapShotEnd()

                Number_Line += 1

            Else

                ' Each message without a numeric id pushes the snapshot-end point one message
                ' later.
                Number_Line -= 1
            End If

        Catch ex As Exception
            Log_Control.Write2Log("Terminal MessageRecievedFromServerCallback Err :" & ex.Message & " Place :" & ex.StackTrace)
        End Try
    End Sub

    Private Sub SnapShotEnd()
        RaiseEvent EndSnapShot()
    End Sub

    Private Sub ConnectedToTerminalCallback(ByVal name As String, ByVal message As String)
        Select Case message
            Case "Connection established!"

            Case Else
                Application.DoEvents()
        End Select
    End Sub
    Private Sub ErrorCallback(ByVal name As String, ByVal message As String)

        ' Only an error containing "No connection" marks the connection as failed and unsubscribes
        ' everything; any other error is just logged.
        If message.Contains("No connection") Then
            Msg2Clint("ישנה תקלה בתקשורת טרמינל", "אנא וודאו שתוכנת טרמינל פועלת כראוי")
            FailConn = True
            StopConnection()
        Else
            Log_Control.Write2Log("Terminal ErrorCallback Err : " & message)
        End If

    End Sub
    Private Sub NewServertConnectedCallBack(ByVal message As String)
    End Sub

    Friend Sub ConnectList2Terminal(ByVal FieldsList As List(Of String))
        Try

            For Each cField As String In FieldsList
                ' Lines starting with "--" are markers and are never sent. Reaching "--Books--"
                ' ends the loop, leaving the rest of the list for AddBookBluks.
                If cField.StartsWith("--") Then
                    If cField = "--Books--" Then Exit For
                Else
                    BizTerminalCon.Send(cField)

                End If
            Next
            System.Threading.Thread.Sleep(1000)
        Catch ex As Exception
            Msg2Clint(" תוכנת מסחר - טריידפלוס", "אנא בדוק הגדרות תקשורת")

            ' The exception is rethrown so the caller sees it, while AddBookBluks returns False
            ' instead.
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Collects every key whose value Equals the criteria, in dictionary enumeration order, and
    ''' returns an empty list when nothing matches.
    ''' </summary>
    Public Function FindInDict(ByVal BondsListDic As Dictionary(Of String, Connection_Control.ConnectDataType), ByVal criteria As Connection_Control.ConnectDataType) As List(Of String)
        Dim criteriaResults As New List(Of String)
        For Each item As String In BondsListDic.Keys
            If BondsListDic(item).Equals(criteria) Then criteriaResults.Add(item)
        Next

        Return criteriaResults
    End Function

    Public Function AddBookBluks(ByVal FieldsList As List(Of String)) As Boolean

        Try
            Dim InBooksSection As Boolean = False
            For Each cField As String In FieldsList
                ' Every line after the first "--Books--" is sent, including any later "--" lines.
                ' With no marker nothing is sent and True is still returned.
                If cField = "--Books--" Then
                    InBooksSection = True
                ElseIf InBooksSection Then
                    BizTerminalCon.Send(cField)
                End If
            Next
            System.Threading.Thread.Sleep(1000)
        Catch ex As Exception
            Msg2Clint(" תוכנת מסחר - טריידפלוס", "אנא בדוק הגדרות תקשורת")
            Log_Control.Write2Log("Tlc AddBookBluks ERR : " & ex.Message & " Place :" & ex.StackTrace)
            Return False
        End Try

        Return True
    End Function


    Public Sub UpdateNumberLines()

    End Sub


    Public Function StopConnection() As Boolean
        Try
            ' A failed send is logged, and True is returned regardless.
            BizTerminalCon.Send(Commands.UnsubscribeAll)
        Catch ex As Exception
            Log_Control.Write2Log("Tlc StopConnection ERR : " & ex.Message & " Place :" & ex.StackTrace)
        End Try
        Return True
    End Function


    Public Sub DisconnectData(ByVal topicId As Integer)
        ' For example, topic 12 is sent as "U|12".
        BizTerminalCon.Send(Commands.Unsubscribe & "|" & topicId.ToString)

    End Sub

    Public Function Msg2Clint(ByVal msg As String, ByVal title As String)
        Return ""

    End Function

   
End Class
