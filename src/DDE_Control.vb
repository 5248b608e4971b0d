' Wraps a DDEML client conversation with one service and topic. The constructor initializes a
' client-only DDEML instance and connects. DDE_Request performs synchronous text requests, and
' DDE_StartAdvise and DDE_StopAdvise manage hot links whose updates arrive in DDECallback and are
' raised as the Advise event. The instance id, conversation handle and service and topic string
' handles are fields shared by all methods; init must come before connect, and Dispose disconnects
' before uninitializing. Requests and advise callbacks serialize on one lock shared by every
' instance, and most failures are logged through Write2Log and reported as False or empty results
' rather than thrown.
Imports System.Runtime.InteropServices
Friend Class DDE_Control

#Region "Constants"
    'DDEML Consatants.
    Private Const MAGIC_NUMBER As Byte = &H3
    ''' <summary>
    ''' Error codes that DdeGetLastError can return; ReturnLastError maps each one to a message, and
    ''' DMLERR_NO_ERROR (0) is also the success result checked after DdeInitialize.
    ''' </summary>
    Private Const DMLERR_NO_ERROR As Byte = 0
    Private Const DMLERR_ADVACKTIMEOUT As Int32 = &H4000
    Private Const DMLERR_BUSY As Int32 = &H4001
    Private Const DMLERR_DATAACKTIMEOUT As Int32 = &H4002
    Private Const DMLERR_DLL_NOT_INITIALIZED As Int32 = &H4003
    Private Const DMLERR_DLL_USAGE As Int32 = &H4004
    Private Const DMLERR_EXECACKTIMEOUT As Int32 = &H4005
    Private Const DMLERR_INVALIDPARAMETER As Int32 = &H4006
    Private Const DMLERR_LOW_MEMORY As Int32 = &H4007
    Private Const DMLERR_MEMORY_ERROR As Int32 = &H4008
    Private Const DMLERR_NOTPROCESSED As Int32 = &H4009
    Private Const DMLERR_NO_CONV_ESTABLISHED As Int32 = &H400A
    Private Const DMLERR_POKEACKTIMEOUT As Int32 = &H400B
    Private Const DMLERR_POSTMSG_FAILED As Int32 = &H400C
    Private Const DMLERR_REENTRANCY As Int32 = &H400D
    Private Const DMLERR_SERVER_DIED As Int32 = &H400E
    Private Const DMLERR_SYS_ERROR As Int32 = &H400F
    Private Const DMLERR_UNADVACKTIMEOUT As Int32 = &H4010
    Private Const DMLERR_UNFOUND_QUEUE_ID As Int32 = &H4011
    Private Const DNS_REGISTER As Long = &H1
    Private Const DNS_UNREGISTER As Long = &H2
    ''' <summary>
    ''' Transaction type values combine a class bit with a type code, so XTYP_ADVDATA is
    ''' XCLASS_FLAGS (&amp;H4000) Or &amp;H10 = &amp;H4010; DDECallback matches uType against these
    ''' full values.
    ''' </summary>
    Private Const XCLASS_BOOL As Long = &H1000
    Private Const XCLASS_DATA As Long = &H2000
    Private Const XCLASS_FLAGS As Long = &H4000
    Private Const XCLASS_NOTIFICATION As Long = &H8000
    Private Const XTYPF_NOBLOCK As Long = &H2
    Private Const XTYP_ADVDATA As Long = &H4010
    Private Const XTYP_ADVREQ As Long = &H2022
    Private Const XTYP_ADVSTART As Long = &H1030
    Private Const XTYP_ADVSTOP As Long = &H8040
    Private Const XTYPF_NODATA As Long = &H8004
    Private Const XTYP_CONNECT As Long = &H1062
    Private Const XTYP_CONNECT_CONFIRM As Long = &H8072
    Private Const XTYP_DISCONNECT As Long = &H80C2
    Private Const XTYP_ERROR As Long = &H8002
    Private Const XTYP_EXECUTE As Long = &H4050
    Private Const XTYP_MASK As Long = &HF0
    Private Const XTYP_MONITOR As Long = &H80F2
    Private Const XTYP_POKE As Long = &H4090
    Private Const XTYP_REGISTER As Long = &H80A2
    Private Const XTYP_REQUEST As Long = &H20B0
    Private Const XTYP_SHIFT As Byte = &H4
    Private Const XTYP_UNREGISTER As Long = &H80D2
    Private Const XTYP_WILDCONNECT As Long = &H20E2
    Private Const XTYP_XACT_COMPLETE As Long = &H8080
    ''' <summary>
    ''' Code page passed when creating and querying string handles, so service, topic and item names
    ''' are all handled as ANSI.
    ''' </summary>
    Private Const CP_WINANSI As Long = 1004
    Private Const CP_WINUNICODE As Long = 1200
    Private Const CF_TEXT As Long = 1
    Private Const CBF_SKIP_ALLNOTIFICATIONS As Long = &H3C0000
    Private Const APPCLASS_MONITOR As Long = &H1
    Private Const APPCMD_CLIENTONLY As Long = &H10
    Private Const MF_CALLBACKS As Long = &H8000000
    Private Const MF_CONV As Long = &H40000000
    Private Const MF_ERRORS As Long = &H10000000
    Private Const MF_HSZ_INFO As Long = &H1000000
    Private Const MF_LINKS As Long = &H20000000
    Private Const MF_POSTMSGS As Long = &H4000000
    Private Const MF_SENDMSGS As Long = &H2000000
    Private Const TIMEOUT_ASYNC As Long = &HFFFF
    Private Const QID_SYNC As Long = &HFFFF
    ''' <summary>
    ''' DDECallback returns DDE_FACK to acknowledge advise data it has processed; returning 0, the
    ''' DDE_FNOTPROCESSED value, reports it as not processed.
    ''' </summary>
    Private Const DDE_FACK As Long = &H8000
    Private Const DDE_FBUSY As Long = &H4000
    Private Const DDE_FNOTPROCESSED As Long = &H0
    ''' <summary>
    ''' Commands for DdeEnableCallback: DDE_Pause sends EC_DISABLE and DDE_Resume sends
    ''' EC_ENABLEALL.
    ''' </summary>
    Private Const EC_ENABLEALL As Long = 0
    Private Const EC_DISABLE As Long = &H8&
#End Region

#Region "Private Structures"
    Private Structure SECURITY_QUALITY_OF_SERVICE
        Dim Length As Long               'Asign the length of the structure
        Dim Impersonationlevel As Long 'If the shorter rdes' header is used then Lenght should be asign to the quality of service size
        Dim ContextTrackingMode As Long  'Asign 1 if you want to use dynamic tracking
        Dim EffectiveOnly As Long 'If dynamic traching is on (1) the by asigning 1 yopu'll only let the server impersonate the client on its effective context
    End Structure

    ''' <summary>
    ''' Layout named after the DDEML conversation context; DDE_Connect passes IntPtr.Zero in its
    ''' place, so the system default context applies.
    ''' </summary>
    Private Structure CONVCONTEXT
        Dim cb As Long
        Dim wFlags As Long
        Dim wCountryID As Long
        Dim iCodePage As Long
        Dim dwLangID As Long
        Dim dwSecurity As Long
        Dim qos As SECURITY_QUALITY_OF_SERVICE
    End Structure

    Private Structure CONVINFO
        Dim cb As Long
        Dim hUser As Long
        Dim hConvPartner As Long
        Dim hszSvcPartner As Long
        Dim hszServiceReq As Long
        Dim hszTopic As Long
        Dim hszItem As Long
        Dim wFmt As Long
        Dim wType As Long
        Dim wStatus As Long
        Dim wConvst As Long
        Dim wLastError As Long
        Dim hConvList As Long
        Dim ConvCtxt As CONVCONTEXT
        Dim hwnd As Long
        Dim hwndPartner As Long
    End Structure
#End Region

#Region "Public Events"
    'A Event used to notify the advise info
    Friend Event Advise(ByVal Item As String, ByVal Value As String)
    'A Event used to notify disconnection from the server.
    Private Event Disconnected()
#End Region

#Region "Public Properties"
    ''' <summary>
    ''' Timeout in milliseconds for the synchronous advise start and stop transactions;
    ''' DDE_StopAdvise lowers it to 2 after repeated failures.
    ''' </summary>
    Public Property TimeOutAdvice As Integer = 500
    ''' <summary>
    ''' Timeout in milliseconds for the synchronous XTYP_REQUEST transaction in myRequest.
    ''' </summary>
    Public Property TimeOutGetData As Integer = 10000
    ''' <summary>
    ''' Status text from the last operation; ReturnLastError overwrites it with the decoded error
    ''' and returns it.
    ''' </summary>
    Private LastMsg As String
    ''' <summary>
    ''' When False, DDECallback ignores incoming advise data, so no Advise events are raised even
    ''' for links that are active.
    ''' </summary>
    Public Property IsHot As Boolean = False
#End Region

#Region "Private Fields"
    ''' <summary>
    ''' Holding the delegate in a field keeps it from being garbage collected while DDEML still
    ''' holds the callback pointer passed to DdeInitialize.
    ''' </summary>
    Private DCB As New DdeCallbackDelegate(AddressOf DDECallback)
    ''' <summary>
    ''' Signature DDEML invokes for every transaction sent to this instance; handles and data words
    ''' are pointer-sized.
    ''' </summary>
    Private Delegate Function DdeCallbackDelegate(ByVal uType As Integer, ByVal uFmt As Integer, ByVal hConv As IntPtr, ByVal hsz1 As IntPtr, ByVal hsz2 As IntPtr, ByVal hData As IntPtr, ByVal dwData1 As IntPtr, ByVal dwData2 As IntPtr) As IntPtr
    Private Delegate Function myRequestDelegate(ByVal item As String, ByVal format As Integer) As Byte()
    Private Service As String
    Private Topic As String
    ''' <summary>
    ''' DDEML instance id; zero means not initialized, and DDE_Init, DDE_Connect and the pause
    ''' methods test it.
    ''' </summary>
    Private g_lInstID As Int32
    ''' <summary>
    ''' Conversation handle; zero means not connected, and advise, disconnect and pause logic all
    ''' test it.
    ''' </summary>
    Private g_hDDEConv As IntPtr
    ''' <summary>
    ''' String handles for service and topic, created by DDE_CreateStringHandles and released by
    ''' DDE_FreeStringHandles.
    ''' </summary>
    Private g_hService As IntPtr
    Private g_hTopic As IntPtr
    ''' <summary>
    ''' Set by DDE_Connect from the DdeConnect result.
    ''' </summary>
    Public IsConnected As Boolean = False
    ''' <summary>
    ''' Shared, so requests and locked advise handling of all instances serialize on one lock.
    ''' </summary>
    Private Shared LockObj As New Object
    ''' <summary>
    ''' Keys are items with an active advise link; an item is added only after a successful
    ''' XTYP_ADVSTART and removed only after a successful XTYP_ADVSTOP.
    ''' </summary>
    Private Hot_Advise_Items As New Dictionary(Of String, Boolean)  'the advise items
    ''' <summary>
    ''' Counts DDE_StopAdvise failures; once it reaches 20, the next failure cuts TimeOutAdvice and
    ''' parks the count at 21.
    ''' </summary>
    Private StopAdviseErrorCount As Integer = 0
    ''' <summary>
    ''' Item name and value of the last advise event raised, joined into one string, used by
    ''' DDECallback to drop repeats.
    ''' </summary>
    Private LastDDECallItem As String = ""
#End Region

#Region "DLL Imports"
    'DLL Imports for dealing with DDE
    <DllImport("kernel32.dll")> Private Shared Function GetCurrentThreadId() As Integer
    End Function
    <DllImport("user32.dll")> _
    Private Shared Function DdeAbandonTransaction(ByVal idInst As Integer, _
        ByVal hConv As IntPtr, _
        ByVal idTransaction As Integer) As Boolean
    End Function
    <DllImport("user32.dll")> _
    Private Shared Function DdeAccessData(ByVal hData As IntPtr, _
        ByRef pcbDataSize As Integer) As IntPtr
    End Function
    <DllImport("user32.dll")> _
    Private Shared Overloads Function DdeAddData(ByVal hData As IntPtr, _
        ByVal pSrc() As Byte, _
        ByVal cb As Integer, _
        ByVal cbOff As Integer) As IntPtr
    End Function
    ''' <summary>
    ''' Two overloads let a transaction pass either a raw pointer or a byte array; the calls here
    ''' use the pointer form with IntPtr.Zero and a length of 0.
    ''' </summary>
    <DllImport("user32.dll")> _
    Private Shared Overloads Function DdeClientTransaction(ByVal pData As IntPtr, _
        ByVal cbData As Integer, _
        ByVal hConv As IntPtr, _
        ByVal hszItem As IntPtr, _
        ByVal wFmt As Integer, _
        ByVal wType As Integer, _
        ByVal dwTimeout As Integer, _
        ByRef pdwResult As Integer) As IntPtr
    End Function
    <DllImport("user32.dll")> _
    Private Shared Overloads Function DdeClientTransaction(ByVal pData() As Byte, _
        ByVal cbData As Integer, _
        ByVal hConv As IntPtr, _
        ByVal hszItem As IntPtr, _
        ByVal wFmt As Integer, _
        ByVal wType As Integer, _
        ByVal dwTimeout As Integer, _
        ByRef pdwResult As Integer) As IntPtr
    End Function
    <DllImport("user32.dll")> _
    Private Shared Function DdeCmpStringHandles(ByVal hsz1 As IntPtr, _
        ByVal hsz2 As IntPtr) As Integer
    End Function
    <DllImport("user32.dll")> _
    Private Shared Function DdeConnect(ByVal idInst As Integer, _
        ByVal hszService As IntPtr, _
        ByVal hszTopic As IntPtr, _
        ByVal pCC As IntPtr) As IntPtr
    End Function
    <DllImport("user32.dll")> _
    Private Shared Function DdeConnectList(ByVal idInst As Integer, _
        ByVal hszService As IntPtr, _
        ByVal hszTopic As IntPtr, _
        ByVal hConvList As IntPtr, _
        ByVal pCC As IntPtr) As IntPtr
    End Function
    <DllImport("user32.dll")> Private Shared Overloads Function DdeCreateDataHandle(ByVal idInst As Integer, _
        ByVal pSrc() As Byte, _
        ByVal cb As Integer, _
        ByVal cbOff As Integer, _
        ByVal hszItem As IntPtr, _
        ByVal wFmt As Integer, _
        ByVal afCmd As Integer) As IntPtr
    End Function
    <DllImport("user32.dll")> _
    Private Shared Function DdeCreateStringHandle( _
        ByVal idInst As Integer, _
        ByVal psz As String, _
        ByVal iCodePage As Integer) As IntPtr
    End Function
    <DllImport("user32.dll")> _
    Private Shared Function DdeDisconnect(ByVal hConv As IntPtr) _
                     As Boolean
    End Function
    <DllImport("user32.dll")> _
    Private Shared Function DdeDisconnectList(ByVal hConvList As IntPtr) As Boolean
    End Function
    <DllImport("user32.dll")> _
    Private Shared Function DdeEnableCallback(ByVal idInst As Integer, _
        ByVal hConv As IntPtr, _
        ByVal wCmd As Integer) As Boolean
    End Function
    <DllImport("user32.dll")> _
    Private Shared Function DdeFreeDataHandle(ByVal hData As IntPtr) As Boolean
    End Function
    <DllImport("user32.dll")> _
    Private Shared Function DdeFreeStringHandle(ByVal idInst As Integer, _
        ByVal hsz As IntPtr) As Boolean
    End Function
    ''' <summary>
    ''' Used in two calls per transfer: with a null buffer and size 0 it returns the data size, then
    ''' a second call copies that many bytes.
    ''' </summary>
    <DllImport("user32.dll", CharSet:=CharSet.Unicode)> Private Shared Function DdeGetData(ByVal hData As IntPtr, _
        <Out()> ByVal pDst() As Byte, _
        ByVal cbMax As Integer, _
        ByVal cbOff As Integer) As Integer
    End Function
    <DllImport("user32.dll")> Private Shared Function DdeGetLastError(ByVal idInst As Integer) As Integer
    End Function
    <DllImport("user32.dll")> Private Shared Function DdeImpersonateClient(ByVal hConv As IntPtr) As Boolean
    End Function
    ''' <summary>
    ''' Fills pidInst with the new instance id and returns DMLERR_NO_ERROR on success.
    ''' </summary>
    <DllImport("user32.dll")> Private Shared Function DdeInitialize(ByRef pidInst As Integer, ByVal pfnCallback As DdeCallbackDelegate, _
    ByVal afCmd As Integer, ByVal ulRes As Integer) As Integer
    End Function
    <DllImport("user32.dll")> Private Shared Function DdeKeepStringHandle(ByVal idInst As Integer, ByVal hsz As IntPtr) As Boolean
    End Function
    <DllImport("user32.dll")> _
    Private Shared Function DdeNameService(ByVal idInst As Integer, _
        ByVal hsz1 As IntPtr, _
        ByVal hsz2 As IntPtr, _
        ByVal afCmd As Integer) As IntPtr
    End Function
    <DllImport("user32.dll")> _
    Private Shared Function DdePostAdvise(ByVal idInst As Integer, _
        ByVal hszTopic As IntPtr, _
        ByVal hszItem As IntPtr) As Boolean
    End Function
    <DllImport("user32.dll")> _
    Private Shared Function DdeQueryConvInfo(ByVal hConv As IntPtr, _
        ByVal idTransaction As Integer, _
        ByVal pConvInfo As IntPtr) As Integer
    End Function
    <DllImport("user32.dll")> _
    Private Shared Function DdeQueryNextServer(ByVal hConvList As IntPtr, _
        ByVal hConvPrev As IntPtr) As IntPtr
    End Function
    <DllImport("user32.dll")> _
    Private Shared Function DdeQueryString( _
        ByVal idInst As Integer, _
        ByVal hsz As IntPtr, _
        ByVal psz As System.Text.StringBuilder, _
        ByVal cchMax As Integer, _
        ByVal iCodePage As Integer) As Integer
    End Function
    <DllImport("user32.dll")> _
    Private Shared Function DdeReconnect(ByVal hConv As IntPtr) As IntPtr
    End Function
    <DllImport("user32.dll")> _
    Private Shared Function DdeSetUserHandle(ByVal hConv As IntPtr, _
            ByVal id As Integer, _
            ByVal hUser As IntPtr) As Boolean
    End Function
    <DllImport("user32.dll")> _
    Private Shared Function DdeUnaccessData(ByVal hData As IntPtr) As Boolean
    End Function
    <DllImport("user32.dll")> Private Shared Function DdeUninitialize(ByVal idInst As Integer) As Boolean
    End Function
#End Region

    ''' <summary>
    ''' Initializes DDEML if needed and connects to the given service and topic; if either step
    ''' fails, the object is still created with IsConnected False, so callers must check it before
    ''' use.
    ''' </summary>
    Public Sub New(ByVal Service As String, ByVal Topic As String)
        MyBase.New()
        'init DDe if it should not init before
        If DDE_Init() = True Then
            'then start the connection
            If DDE_Connect(Service, Topic) = False Then
                IsConnected = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Uninitialization happens after a failed connect, or when connected and the disconnect
    ''' succeeds.
    ''' </summary>
    Public Sub Dispose()
        'If DDE is on then Disconnect
        If IsConnected = False OrElse
        DDE_Disconnect() = True Then
            ' DDE_Uninit itself disconnects any open conversation before releasing the instance
            ' and string handles.
            DDE_Uninit()
        End If
    End Sub

#Region "Utility Private & Public Functions"
    ''' <summary>
    ''' Reads the last DDEML error for this instance and turns it into a message kept in LastMsg; an
    ''' unrecognized code keeps the numeric form, for example 5 gives "TranslateError() return=5".
    ''' </summary>
    Private Function ReturnLastError() As String
        Try
            Dim result As Long
            result = DdeGetLastError(g_lInstID)
            LastMsg = "TranslateError() return=" & result & vbNewLine
            Select Case result
                Case DMLERR_NO_ERROR
                    LastMsg = "TranslateError() DMLERR_NO_ERROR" & vbNewLine
                Case DMLERR_ADVACKTIMEOUT
                    LastMsg = "TranslateError() DMLERR_ADVACKTIMEOUT" & vbNewLine
                Case DMLERR_BUSY
                    LastMsg = "TranslateError() DMLERR_BUSY" & vbNewLine
                Case DMLERR_DATAACKTIMEOUT
                    LastMsg = "TranslateError() DMLERR_DATAACKTIMEOUT" & vbNewLine
                Case DMLERR_DLL_NOT_INITIALIZED
                    LastMsg = "TranslateError() DMLERR_NOT_INITIALIZED" & vbNewLine
                Case DMLERR_DLL_USAGE
                    LastMsg = "TranslateError() DMLERR_USAGE" & vbNewLine
                Case DMLERR_EXECACKTIMEOUT
                    LastMsg = "TranslateError() DMLERR_EXECACKTIMEOUT" & vbNewLine
                Case DMLERR_INVALIDPARAMETER
                    LastMsg = "TranslateError() DMLERR_INVALIDPARAMETER" & vbNewLine
                Case DMLERR_LOW_MEMORY
                    LastMsg = "TranslateError() DMLERR_LOW_MEMORY" & vbNewLine
                Case DMLERR_MEMORY_ERROR
                    LastMsg = "TranslateError() DMLERR_MEMORY_ERROR" & vbNewLine
                Case DMLERR_NOTPROCESSED
                    LastMsg = "TranslateError() DMLERR_NOTPROCESSED" & vbNewLine
                Case DMLERR_NO_CONV_ESTABLISHED
                    LastMsg = "TranslateError() DMLERR_NO_CONV_ESTABLISHED" & vbNewLine
                Case DMLERR_POKEACKTIMEOUT
                    LastMsg = "TranslateError() DMLERR_POKEACKTIMEOUT" & vbNewLine
                Case DMLERR_POSTMSG_FAILED
                    LastMsg = "TranslateError() DMLERR_POSTMSG_FAILED" & vbNewLine
                Case DMLERR_REENTRANCY
                    LastMsg = "TranslateError() DMLERR_REENTRANCY" & vbNewLine
                Case DMLERR_SERVER_DIED
                    LastMsg = "TranslateError() DMLERR_SERVER_DIED" & vbNewLine
                Case DMLERR_SYS_ERROR
                    LastMsg = "TranslateError() DMLERR_SYS_ERROR" & vbNewLine
                Case DMLERR_UNADVACKTIMEOUT
                    LastMsg = "TranslateError() DMLERR_UNADVACKTIMEOUT" & vbNewLine
                Case DMLERR_UNFOUND_QUEUE_ID
                    LastMsg = "TranslateError() DMLERR_UNFOUND_QUEUE_ID" & vbNewLine
            End Select
            Return LastMsg
        Catch exp As Exception
            Write2Log("iDDE ReturnLastError Err : " & exp.Message, True, True)
            Return ""
        End Try
    End Function
    'Initializes the DDEML Instance and Module
    Private Function DDE_Init() As Boolean
        Try
            ' A nonzero id means this object already has an instance, so repeated calls reuse it
            ' instead of initializing again.
            If g_lInstID = 0 Then
                ' DdeInitialize returns DMLERR_NO_ERROR on success and fills g_lInstID.
                ' APPCMD_CLIENTONLY keeps this instance from acting as a server.
                If DdeInitialize(g_lInstID, DCB, APPCMD_CLIENTONLY Or MF_SENDMSGS Or MF_POSTMSGS, 0) <> DMLERR_NO_ERROR Then
                    LastMsg = "DDE_Init() initialize failure." & vbNewLine
                    ' ReturnLastError replaces the failure text just put in LastMsg with the
                    ' decoded error code.
                    Write2Log("DDE_Init ERR : " & ReturnLastError, True, True)
                    Return False
                Else
                    LastMsg = "DDE_Init() initialize success." & vbNewLine
                    Return True
                End If
            Else
                Return True
            End If
        Catch exp As Exception
            Write2Log("iDDE DDE_Init Err : " & exp.Message, True, True)
            Return False
        End Try
    End Function
    'Releases the DDEML instance and Module
    Private Function DDE_Uninit() As Long
        Try
            If g_hDDEConv <> 0 Then DDE_Disconnect()
            Dim lReturn As Boolean = True
            If g_lInstID <> 0 Then
                ' Only after DdeUninitialize succeeds are the delegate released, the id reset and
                ' the string handles freed; on failure all of them are left as they were.
                lReturn = DdeUninitialize(g_lInstID)
                If lReturn = True Then
                    DCB = Nothing
                    LastMsg = "DDE_Uninit() uninitialize success." & vbNewLine
                    g_lInstID = 0
                    DDE_FreeStringHandles()
                Else
                    LastMsg = "DDE_Uninit() uninitialize failure." & vbNewLine
                    Write2Log("DDE_Uninit ERR : " & ReturnLastError, True, True)
                End If
            End If
            ' The Boolean converts to Long, so success returns -1 and failure returns 0; the
            ' exception path also returns 0.
            Return lReturn
        Catch exp As Exception
            Write2Log("iDDE DDE_Uninit Err : " & exp.Message, True, True)
            Return 0
        End Try
    End Function
    'Establishes a DDE conversation, create and free string handles before and after call this funcion.
    Private Function DDE_Connect(ByVal Service As String, ByVal Topic As String) As Boolean
        Try
            ' Precondition failures throw and are caught below, so the caller only sees a logged
            ' False.
            If g_lInstID = 0 Then Throw New InvalidCastException("The DDE Is Must Init Befure Connected")
            If g_hDDEConv <> 0 Then Throw New InvalidCastException("The DDE Is Already Connect")
            If Service <> "" AndAlso Topic <> "" Then
                ' Sets g_hService and g_hTopic; on failure it throws, and that also ends up as
                ' False here.
                DDE_CreateStringHandles(Service, Topic)
            Else
                Throw New InvalidCastException("Servise Or Topic isNot set")
            End If
            ' A null context pointer asks for the default conversation context; a zero handle
            ' means the connection failed.
            g_hDDEConv = DdeConnect(g_lInstID, g_hService, g_hTopic, IntPtr.Zero)
            If g_hDDEConv <> 0 Then
                IsConnected = True
                LastMsg = "DDE_Connect() connection success." & vbNewLine
            Else
                IsConnected = False
                LastMsg = "DDE_Connect() connection failure." & vbNewLine
            End If
            Return IsConnected
        Catch exp As Exception
            Write2Log("iDDE DDE_Connect Err : " & exp.Message, True, True)
            Return False
        End Try
    End Function
    'Terminates a DDE conversation.
    Private Function DDE_Disconnect() As Boolean
        Try
            Dim Value As Boolean = True
            If g_hDDEConv <> 0 Then
                ' Only a successful DdeDisconnect clears the handle, so a failed attempt can be
                ' retried; with no conversation the method returns True.
                Value = DdeDisconnect(g_hDDEConv)
                If Value = True Then
                    LastMsg = "DDE_Disconnect() disconnect success." & vbNewLine
                    g_hDDEConv = 0
                Else
                    LastMsg = "DDE_Disconnect() disconnect failure." & vbNewLine
                    Write2Log("DDE_Disconnect ERR : " & ReturnLastError, True, True)
                End If
            End If
            Return Value
        Catch exp As Exception
            Write2Log("iDDE DDE_Disconnect Err : " & exp.Message, True, True)
            Return False
        End Try
    End Function
    'Creates string handles
    Private Sub DDE_CreateStringHandles(ByRef sTheService As String, ByRef sTheTopic As String)
        Try
            ' Both handles are created before either is checked, so a zero in either one clears
            ' the stored names and throws.
            g_hService = DdeCreateStringHandle(g_lInstID, sTheService, CP_WINANSI)
            g_hTopic = DdeCreateStringHandle(g_lInstID, sTheTopic, CP_WINANSI)
            If g_hService = 0 OrElse g_hTopic = 0 Then
                Service = ""
                Topic = ""
                Throw New Exception("Service or Topic Can't Set properly")
            Else
                ' Service and Topic here are the class fields, since the parameters have other
                ' names; they hold the names only while both handles are valid.
                Service = sTheService
                Topic = sTheTopic
            End If
        Catch exp As Exception
            Write2Log("iDDE DDE_CreateStringHandles Err : " & exp.Message, True, True)
            Service = ""
            Topic = ""
            ' Rethrowing makes DDE_Connect stop before calling DdeConnect, and that caller turns
            ' the exception into False.
            Throw exp
        End Try
    End Sub
    'Frees string handles
    Private Sub DDE_FreeStringHandles()
        Try
            ' Handles are reset to zero after freeing, so a second call frees nothing twice.
            If g_hService <> 0 Then DdeFreeStringHandle(g_lInstID, g_hService)
            If g_hTopic <> 0 Then DdeFreeStringHandle(g_lInstID, g_hTopic)
            g_hService = 0
            g_hTopic = 0
        Catch exp As Exception
            Write2Log("iDDE DDE_FreeStringHandles Err : " & exp.Message, True, True)
            Throw exp
        End Try
    End Sub

    'Make a request for the value of a specific item.
    Friend Function DDE_Request(ByVal item As String) As String
        Try
            ' Request data is decoded with code page 1255, as advise data in DDECallback is.
            ' Replace removes only CR LF pairs, not a lone CR or LF.
            Return System.Text.Encoding.GetEncoding(1255).GetString(myRequest(item, CF_TEXT)).Trim.Replace(vbNewLine, "")
        Catch exp As Exception
            ' Any exception from myRequest gives an empty string; a zero data handle gives an
            ' empty byte array, which also decodes to an empty string.
            Write2Log("iDDE myRequest1 Err : " & exp.Message, True, True)
            Return ""
        End Try
    End Function
    'DDEml Make a request for the value of a specific item.
    Private Function myRequest(ByVal item As String, ByVal format As Integer) As Byte()
        Dim hItem As IntPtr
        Dim pdwResult As Integer = 0
        ' Empty array is the result when the server returns no data handle.
        Dim pData() As Byte = {}
        Dim phDdeDataHandle As IntPtr

        'Use a SyncLock statement here to be sure your thread will
        'have the serial access of the ddeClientTransaction function
        SyncLock LockObj
            ' This is the same lock DDECallback takes for advise data, so a request and locked
            ' advise handling do not overlap.
            Try
                ' Create an item string...
                hItem = DdeCreateStringHandle(g_lInstID, item, CP_WINANSI)
                ' Perform the hot link...
                phDdeDataHandle = DdeClientTransaction(IntPtr.Zero, _
                        0, _
                        g_hDDEConv, _
                        hItem, _
                        format, _
                        XTYP_REQUEST, _
                       Me.TimeOutGetData, _
                        pdwResult)
                ' Free created handles...
                DdeFreeStringHandle(g_lInstID, hItem)
                ' A zero handle means the request failed or timed out; the item handle is already
                ' freed above, and Return inside SyncLock still releases the lock.
                If phDdeDataHandle = 0 Then Return pData
            Catch exp As Exception
                Write2Log("iDDE myRequest1 Err : " & exp.Message, True, True)
                Throw exp
            End Try
            Try
                ' The first call, with no buffer, yields the size: a 6-byte reply gives ReDim
                ' pData(0 To 5), then the second call copies all 6 bytes. A size of 0 gives ReDim
                ' (0 To -1), an empty array.
                Dim dwBytes As Integer = DdeGetData(phDdeDataHandle, Nothing, 0, 0)
                ReDim pData(0 To dwBytes - 1)
                dwBytes = DdeGetData(phDdeDataHandle, pData, pData.Length, 0)
                ' Data returned by a synchronous client transaction belongs to the caller, so it
                ' is freed once copied.
                DdeFreeDataHandle(phDdeDataHandle)
                Return pData
            Catch exp As Exception
                Write2Log("iDDE myRequest2 Err : " & exp.Message, True, True)
                Throw exp
            End Try
        End SyncLock
    End Function
#End Region


#Region "Advise Functions"
    'Here u can put or remove item
    Friend Function DDE_StartAdvise(ByVal Item As String, Optional ByVal OnlyRead As Boolean = False) As Boolean
        Try
            ' A duplicate item throws, which the handler below logs and turns into False without
            ' contacting the server.
            If Hot_Advise_Items.ContainsKey(Item) = True Then
                Throw New Exception("This Items Is Already Advise")
            End If
            Dim hItem As IntPtr = DdeCreateStringHandle(g_lInstID, Item, CP_WINANSI)
            If hItem = 0 Then
                Throw New Exception("DDE_StartAdvise Holder_Item Failed")
            End If
            Dim hDdeDataHandle As IntPtr
            Dim pdwResult As Integer
            ' Without a conversation no transaction is sent, so hDdeDataHandle stays zero and the
            ' call returns False.
            ' OnlyRead makes no difference here: every advise start passes no data.
            If g_hDDEConv <> 0 Then
                ' Synchronous advise start with TimeOutAdvice (500 ms by default); later updates
                ' for the item arrive in DDECallback as XTYP_ADVDATA.
                hDdeDataHandle = DdeClientTransaction(IntPtr.Zero, _
                    0, _
                    g_hDDEConv, _
                    hItem, _
                   CF_TEXT, _
                    XTYP_ADVSTART, _
                    Me.TimeOutAdvice, _
                    pdwResult)
                ' For an advise transaction a nonzero result means the server accepted the link;
                ' only then is the item recorded.
                If hDdeDataHandle <> 0 Then
                    'start Advise successfully
                    LastMsg = "DDE_StartAdvise() advise start success." & vbNewLine
                    Hot_Advise_Items.Add(Item, True)
                Else
                    'error starting Advise
                    LastMsg = "DDE_StartAdvise() advise start failure." & vbNewLine
                End If
            End If
            ' The item handle is freed whether or not the link started.
            If hItem <> 0 Then DdeFreeStringHandle(g_lInstID, hItem)
            Return (hDdeDataHandle <> 0)
        Catch exp As Exception
            Write2Log("iDDE DDE_StartAdvise Exp : " & exp.Message & " Item : " & Item, True, True)
            Return False
        End Try
    End Function

    'Here u can stopor release item
    Friend Function DDE_StopAdvise(ByVal Item As String) As Boolean
        Try
            ' Unknown items return False with no transaction and do not count as a failure.
            If Not Hot_Advise_Items.ContainsKey(Item) Then
                Return False
            End If
            Dim hItem As IntPtr = DdeCreateStringHandle(g_lInstID, Item, CP_WINANSI)
            If hItem = 0 Then
                StopAdviseErrorCount += 1
                Throw New Exception("DDE_StopAdvise Holder_Item Failed")
            End If
            Dim hDdeDataHandle As IntPtr
            Dim pdwResult As Integer
            If g_hDDEConv <> 0 Then
                ' Same synchronous call as the advise start, but with XTYP_ADVSTOP.
                hDdeDataHandle = DdeClientTransaction(IntPtr.Zero, _
                    0, _
                    g_hDDEConv, _
                    hItem, _
                    CF_TEXT, _
                    XTYP_ADVSTOP, _
                    Me.TimeOutAdvice, _
                    pdwResult)

                ' On success the item leaves Hot_Advise_Items, so it can be advised again later.
                If hDdeDataHandle <> 0 Then
                    'stop Advise successfully
                    Hot_Advise_Items.Remove(Item)
                    LastMsg = "DDE_StopAdvise() advise stop success." & vbNewLine
                Else
                    'error stopping Advise
                    LastMsg = "DDE_StopAdvise() advise stop failure." & vbNewLine
                    ' The handle is freed before throwing because the throw skips the common free
                    ' below; the thrown text is the decoded DDEML error.
                    DdeFreeStringHandle(g_lInstID, hItem)
                    Throw New Exception(Me.ReturnLastError)
                End If
            End If
            If hItem <> 0 Then DdeFreeStringHandle(g_lInstID, hItem)
            ' With no conversation no transaction runs, so this returns False and the item stays
            ' recorded.
            Return hDdeDataHandle <> 0
        Catch exp As Exception
            ' Failures are counted without logging; the 21st failure, arriving with the count at
            ' 20, drops TimeOutAdvice to 2 ms for later advise starts and stops and parks the
            ' count at 21 so this happens once. Nothing here resets the count on success.
            If StopAdviseErrorCount = 20 Then
                Me.TimeOutAdvice = 2
                StopAdviseErrorCount = 21
            ElseIf StopAdviseErrorCount < 20 Then
                StopAdviseErrorCount += 1
            End If
            Return False
        End Try
    End Function

    'Generally this function is used by the Disconnected_DDE server event.(but can be used to release all data on program end)
    Friend Function DDE_StopAllAdvises() As Boolean
        ' Keys are copied first because DDE_StopAdvise removes entries, and changing the
        ' dictionary while enumerating its keys would throw; with no items Count - 1 is -1 and the
        ' array is empty.
        Dim hotitem_arry(Hot_Advise_Items.Keys.Count - 1) As String
        Hot_Advise_Items.Keys.CopyTo(hotitem_arry, 0)
        For Each sItem As String In hotitem_arry
            ' Each result is ignored, so True is returned even when some links failed to stop and
            ' remain recorded.
            DDE_StopAdvise(sItem)
        Next
        Return True
    End Function
#End Region

#Region "Pause\Resume Callback(in current thread)"
    ''' <summary>
    ''' Disables callbacks for this conversation through DdeEnableCallback; unlike most methods
    ''' here, errors are logged and then rethrown to the caller.
    ''' </summary>
    Friend Function DDE_Pause() As Boolean
        Try
            If g_lInstID = 0 Then Throw New InvalidCastException("The DDE Is Must Init Befure Get Status Pause")
            If g_hDDEConv = 0 Then Throw New InvalidCastException("The DDE Is Must Connect Befure Get Status Pause")
            Dim result As Boolean = DdeEnableCallback(g_lInstID, g_hDDEConv, EC_DISABLE)
            If result = True Then
                ' IsPaused changes only when DDEML accepts the command.
                IsPaused = True
            End If
            Return result
        Catch exp As Exception
            Write2Log("iDDE DDE_Pause ERR : " & exp.Message, True, True)
            Throw exp
        End Try
    End Function
    ''' <summary>
    ''' Re-enables all callbacks for the conversation with EC_ENABLEALL; it has the same
    ''' preconditions and rethrow behavior as DDE_Pause.
    ''' </summary>
    Friend Function DDE_Resume() As Boolean
        Try
            If g_lInstID = 0 Then Throw New InvalidCastException("The DDE Is Must Init Befure Get Status Resume")
            If g_hDDEConv = 0 Then Throw New InvalidCastException("The DDE Is Must Connect Befure Get Status Resume")
            Dim result As Boolean = DdeEnableCallback(g_lInstID, g_hDDEConv, EC_ENABLEALL)
            If result = True Then
                IsPaused = False
            End If
            Return result
        Catch exp As Exception
            Write2Log("iDDE DDE_Resume ERR : " & exp.Message, True, True)
            Throw exp
        End Try
    End Function
    ''' <summary>
    ''' Reflects the last successful DDE_Pause or DDE_Resume.
    ''' </summary>
    Public IsPaused As Boolean = False
#End Region

#Region "DDECallback"
    'You need to add your own code to the correct case statement within DDECallback() to process data as it arrives.
    Private Function DDECallback(ByVal uType As Integer, ByVal uFmt As Integer, ByVal hConv As IntPtr, ByVal hsz1 As IntPtr, ByVal hsz2 As IntPtr, ByVal hData As IntPtr, ByVal dwData1 As IntPtr, ByVal dwData2 As IntPtr) As IntPtr
        Try
            ' DDEML reports each transaction here by its full type value; only advise data, advise
            ' stop and disconnect do any work, and the remaining cases return 0.
            Select Case uType

                Case XTYP_ADVDATA
                    ' With IsHot False the case falls through to Return 0, so the data is reported
                    ' as not processed.
                    If Me.IsHot = True Then
                        'received data from topic
                        SyncLock LockObj
                            Try
                                ' Item names too long for the 255-character buffer are truncated
                                ' by DdeQueryString.
                                Dim item As New System.Text.StringBuilder(255)
                                DdeQueryString(g_lInstID, hsz2, item, item.Capacity, CP_WINANSI)
                                Dim Itemstr As String = item.ToString
                                ' Same size-then-copy pattern as myRequest; the data handle given
                                ' to the callback belongs to DDEML, so it is not freed here.
                                Dim dwSize As Integer = DdeGetData(hData, Nothing, 0, 0)
                                Dim pData() As Byte
                                ReDim pData(0 To dwSize - 1)
                                dwSize = DdeGetData(hData, pData, pData.Length, 0)
                                ' Decoded with code page 1255, as DDE_Request decodes requests.
                                Dim strCallback As String = System.Text.Encoding.GetEncoding(1255).GetString(pData)
                                pData = Nothing
                                ' Only one previous item-and-value pair is kept, so a repeat is
                                ' dropped only when nothing else arrived in between: A=1 then A=1
                                ' raises once, but A=1, B=2, A=1 raises three times.
                                If LastDDECallItem <> Itemstr & strCallback Then
                                    LastDDECallItem = Itemstr & strCallback
                                    ' Handlers run inside this callback while LockObj is held.
                                    RaiseEvent Advise(Itemstr, strCallback)
                                End If
                            Catch exp As Exception
                                Write2Log("DDECallback XTYP_ADVDATA Err : " & exp.Message & " | Place : " & exp.StackTrace, True, True)
                            End Try
                        End SyncLock
                        ' Acknowledges the data even when reading or decoding failed, since that
                        ' exception is caught inside the lock.
                        Return DDE_FACK
                    End If


                Case XTYP_ADVREQ

                Case XTYP_ADVSTART

                Case XTYP_ADVSTOP
                    ' Processes pending window messages before the advise stop notification
                    ' returns 0.
                    Application.DoEvents()

                Case XTYP_CONNECT

                Case XTYP_CONNECT_CONFIRM

                Case XTYP_DISCONNECT
                    ' Raised for the disconnect notification; IsConnected and g_hDDEConv are not
                    ' changed here.
                    RaiseEvent Disconnected()

                Case XTYP_ERROR

                Case XTYP_EXECUTE

                Case XTYP_MASK

                Case XTYP_MONITOR

                Case XTYP_POKE

                Case XTYP_REGISTER

                Case XTYP_REQUEST

                Case XTYP_SHIFT

                Case XTYP_UNREGISTER

                Case XTYP_WILDCONNECT

                Case XTYP_XACT_COMPLETE

            End Select
            ' Zero is the reply for every unhandled type and for advise data while IsHot is False.
            Return 0
        Catch exp As Exception
            ' After logging, the function ends without a Return, so DDEML receives IntPtr.Zero.
            Write2Log("iDde DDECallback Err : " & exp.Message, True, True)
        End Try
    End Function
#End Region

End Class
