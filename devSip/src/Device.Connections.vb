' Handles the SIP library's callbacks for one device, plays local call tones on two NAudio
' outputs, and turns call progress and device state into event packets raised through
' RaiseDeviceEvent. Registration success tunes the transfer flags from the remote user agent and
' then posts the ONHOOK state. PostConnection builds contact data, stops tones owned by a
' connection that has moved on, and publishes the result. Lookups by id, state or position read
' the shared Connections array under m_ConnectionsLock. Every posting method advances the same
' rolling EventNo counter and stamps m_Id as AccountId, so InitializeBase should have set m_Id
' before events flow.
Imports System.Web
Imports System.Threading
Imports NAudio.Wave
Imports System.IO.Ports
Imports System.Management
Imports UCClient
Imports UCClient.Interfaces
Imports UCClientUi

Partial Public Class Device
    Implements IDeviceTelephony
    Implements IDeviceMessaging
    Implements IDevicePeers
    Implements IDeviceContacts
    Implements IDeviceVideo
    Implements PortSIP.SIPCallbackEvents
    Implements IDevice

#Region " --- Teles --- "

    '   ------------------------------------------------------------------------------------------------------------------------------
    '   Callbacks
    '   ------------------------------------------------------------------------------------------------------------------------------

    Public Function onRegisterSuccess(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal statusText As String, ByVal statusCode As Integer) As Integer Implements PortSIP.SIPCallbackEvents.onRegisterSuccess
        ' On any error, DealError reports it and Resume Next continues at the statement after the
        ' one that failed, so the callback still returns 0 instead of throwing back into the SIP
        ' library.
        On Error GoTo PROC_ERR

        ' Signalled first, so a thread waiting on m_Started is released even if header parsing or
        ' logging below fails.
        m_Started.Set()

        gUserAgent = GetHeaderValue("User-Agent")

        If Len(gUserAgent) = 0 Then gUserAgent = QT("(None)")
        AppendLog("User agent: " & gUserAgent)

        ' Select Case True runs only the first case whose test is true. The 11-character prefix
        ' case has no body, so agents starting with it keep their current transfer flags and never
        ' reach the broader 7-character prefix case beneath it.
        Select Case True
            Case UCase(Left(gUserAgent, 11)) = "SAMSUNG SCM"
            Case UCase(Left(gUserAgent, 7)) = "SAMSUNG"
                ' These agents lose managed blind, double blind and deflect support; the other
                ' listed cases change no flags.
                m_ManagedBlind = False
                m_DoubleBlind = False
                m_CanDeflect = False
            Case UCase(Left(gUserAgent, 9)) = "PANASONIC"
                m_ManagedBlind = False
                m_DoubleBlind = False
                m_CanDeflect = False
            Case UCase(Left(gUserAgent, 10)) = "NETSAPIENS"
            Case UCase(m_Server) = "DALMETRO.NET"
                AppendLog("Server: " & m_Server)
        End Select

        AppendLog("Registered")
        ' PostStateEvent ignores a repeat of the current state, and when not multi-device it also
        ' clears stored connections on ONHOOK, so registering again can drop existing calls.
        PostStateEvent("ONHOOK")

PROC_EXIT:
        Return 0
PROC_ERR:
        DealError(Err.Description & "  @  basSip.onRegisterSuccess")
        Resume Next
    End Function

    Public Function onRemoteHold(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal sessionId As Integer) As Integer Implements PortSIP.SIPCallbackEvents.onRemoteHold
        ' This and the other callbacks that contain only Return 0 acknowledge the event and take
        ' no action.
        Return 0
    End Function

    Public Function onRemoteUnHold(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal sessionId As Integer, ByVal audioCodecNames As String, ByVal videoCodecNames As String, ByVal existsAudio As Boolean, ByVal existsVideo As Boolean) As Integer Implements PortSIP.SIPCallbackEvents.onRemoteUnHold
        Return 0
    End Function

    Public Function onSendingRtpPacket(ByVal callbackObject As IntPtr, ByVal sessionId As Integer, ByVal isAudio As Boolean, ByVal RTPPacket() As Byte, ByVal packetSize As Integer) As Integer Implements PortSIP.SIPCallbackEvents.onSendingRtpPacket
        Return 0
    End Function

    Public Function onSendingSignaling(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal sessionId As Integer, ByVal signaling As System.Text.StringBuilder) As Integer Implements PortSIP.SIPCallbackEvents.onSendingSignaling
        On Error GoTo PROC_ERR

        ' Records the outgoing SIP message text under the "Sent" label.
        AddSipLog("Sent", signaling.ToString)

PROC_EXIT:
        Return 0
PROC_ERR:
        DealError(Err.Description & "  @  basSip.onSendingSignaling")
        Resume Next
    End Function

    Public Function onSendMessageFailure(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal sessionId As Integer, ByVal messageId As Integer, ByVal reason As String, ByVal code As Integer) As Integer Implements PortSIP.SIPCallbackEvents.onSendMessageFailure
        Return 0
    End Function

    Public Function onSendMessageSuccess(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal sessionId As Integer, ByVal messageId As Integer) As Integer Implements PortSIP.SIPCallbackEvents.onSendMessageSuccess
        Return 0
    End Function

    Public Function onSendOutOfDialogMessageFailure(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal messageId As Integer, ByVal fromDisplayName As String, ByVal from As String, ByVal toDisplayName As String, ByVal [to] As String, ByVal reason As String, ByVal code As Integer) As Integer Implements PortSIP.SIPCallbackEvents.onSendOutOfDialogMessageFailure
        Return 0
    End Function

    Public Function onSendOutOfDialogMessageSuccess(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal messageId As Integer, ByVal fromDisplayName As String, ByVal from As String, ByVal toDisplayName As String, ByVal [to] As String) As Integer Implements PortSIP.SIPCallbackEvents.onSendOutOfDialogMessageSuccess
        Return 0
    End Function

    Public Function onTransferRinging(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal sessionId As Integer) As Integer Implements PortSIP.SIPCallbackEvents.onTransferRinging
        Return 0
    End Function

    Public Function onTransferTrying(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal sessionId As Integer) As Integer Implements PortSIP.SIPCallbackEvents.onTransferTrying
        Return 0
    End Function

    Public Function onVideoRawCallback(ByVal callbackObject As IntPtr, ByVal sessionId As Integer, ByVal callbackType As Integer, ByVal width As Integer, ByVal height As Integer, ByVal data() As Byte, ByVal dataLength As Integer) As Integer Implements PortSIP.SIPCallbackEvents.onVideoRawCallback
        Return 0
    End Function

    Public Function onVideoDecoderCallback(ByVal callbackObject As IntPtr, ByVal sessionId As Integer, ByVal width As Integer, ByVal height As Integer, ByVal framerate As Integer, ByVal bitrate As Integer) As Integer Implements PortSIP.SIPCallbackEvents.onVideoDecoderCallback
        Return 0
    End Function

    Public Function onWaitingFaxMessage(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal messageAccount As String, ByVal urgentNewMessageCount As Integer, ByVal urgentOldMessageCount As Integer, ByVal newMessageCount As Integer, ByVal oldMessageCount As Integer) As Integer Implements PortSIP.SIPCallbackEvents.onWaitingFaxMessage
        Return 0
    End Function

    Public Function onWaitingVoiceMessage(ByVal callbackIndex As Integer, ByVal callbackObject As Integer, ByVal messageAccount As String, ByVal urgentNewMessageCount As Integer, ByVal urgentOldMessageCount As Integer, ByVal newMessageCount As Integer, ByVal oldMessageCount As Integer) As Integer Implements PortSIP.SIPCallbackEvents.onWaitingVoiceMessage
        On Error GoTo PROC_ERR

        Dim oValues As New dbValues

        ' Urgent and ordinary new messages count. Zero gives "OFF", and 3 gives 3. IIf evaluates
        ' both branches.
        m_LocalData.Value("MessageState") = IIf(urgentNewMessageCount + newMessageCount = 0, "OFF", urgentNewMessageCount + newMessageCount)
        ' PostEvent writes EventNo, Event and, if missing, AccountId into the packet it receives,
        ' so these keys end up stored in m_LocalData itself, and the whole local data set is
        ' posted, not only MessageState.
        PostEvent("Update", m_LocalData)

PROC_EXIT:
        Return 0
PROC_ERR:
        DealError(Err.Description & " @ onWaitingVoiceMessage")
        Resume Next
    End Function

    Public Sub PlayBusy(sConnId As String)
        On Error GoTo PROC_ERR

        ' Busy and ringback share m_RingbackOut, so starting one replaces the other. Stopping
        ' first ensures Init never runs on an output that is still playing.
        m_RingbackOut.Stop()

        ' An empty id means stop only; the output stays stopped and ownership is cleared below.
        If Len(sConnId) > 0 Then
            m_RingbackOut.Init(m_BusyStream)
            m_RingbackOut.Play()
        Else
            m_RingbackOut.Stop()
        End If

        ' Records which connection owns the tone; PostConnection compares against this to stop it
        ' when that call changes state.
        m_RingbackId = sConnId

PROC_EXIT:
        Exit Sub
PROC_ERR:
        DealError(Err.Description & " @ PlayBusy")
        Resume Next
    End Sub

    Public Sub PlayRingback(sConnId As String)
        On Error GoTo PROC_ERR

        ' Same shared output as PlayBusy, loaded with the ringback stream instead of the busy
        ' stream.
        m_RingbackOut.Stop()

        If Len(sConnId) > 0 Then
            m_RingbackOut.Init(m_RingbackStream)
            m_RingbackOut.Play()
        Else
            m_RingbackOut.Stop()
        End If

        m_RingbackId = sConnId

PROC_EXIT:
        Exit Sub
PROC_ERR:
        DealError(Err.Description & " @ PlayRingback")
        Resume Next
    End Sub

    Public Sub PlayRinging(sConnId As String)
        On Error GoTo PROC_ERR

        ' Incoming ringing uses its own output, so it can sound while busy or ringback plays on
        ' m_RingbackOut.
        m_RingingOut.Stop()

        If Len(sConnId) > 0 Then
            m_RingingOut.Init(m_RingingStream)
            m_RingingOut.Play()
        Else
            m_RingingOut.Stop()
        End If

        ' Cleared to empty when called with an empty id, which is how PostConnection stops
        ' ringing.
        m_RingingId = sConnId

PROC_EXIT:
        Exit Sub
PROC_ERR:
        DealError(Err.Description & " @ PlayRingback")
        Resume Next
    End Sub

    Private Sub PostConnection(ByVal ConnId As String, sState As String,
            Optional ByVal sCaller As String = Nothing,
            Optional ByVal sCallerName As String = Nothing,
            Optional ByVal sCalled As String = Nothing,
            Optional ByVal sCalledName As String = Nothing)

        On Error GoTo PROC_ERR

        Dim Vars As New dbPacket
        Dim rConn As Connection = Nothing

        ' The whole build and post runs under syncConnection, so events for different connections
        ' are not interleaved by concurrent callers.
        SyncLock syncConnection
            sCaller = GetTel(sCaller)
            sCalled = GetTel(sCalled)

            ' A display name equal to the number adds nothing, so it is blanked and GetName
            ' decides the name from the number.
            If sCallerName = sCaller Then sCallerName = ""
            If sCalledName = sCalled Then sCalledName = ""

            ' A caller name of "MakeCall" marks a dial-back: the called party moves into the
            ' caller slot, the called slot is emptied, and the state is forced to DIALBACK, so
            ' only caller contact fields are filled below.
            If sCallerName = "MakeCall" Then
                sCaller = sCalled
                sCallerName = sCalledName
                sCalled = Nothing
                sState = "DIALBACK"
            End If

            If Not sCaller Is Nothing Then
                Vars.Value("Call\CallerContact\Tel") = sCaller
                Vars.Value("Call\CallerContact\Name") = GetName(ConnId, "Caller", sCaller, sCallerName)

                FirstAddContact(Vars, "Caller")

                ' Either contact being marked external sets Call\External to "1"; nothing here
                ' sets it back to another value.
                If IsTrue(Vars.Value("Call\CallerContact\External")) Then
                    Vars.Value("Call\External") = "1"
                End If

            End If

            If Not sCalled Is Nothing Then
                ' Strips the trunk access prefix before the number is stored. With m_TrunkAccess
                ' "9", "95551234" becomes "5551234". With an empty prefix, Left returns "" which
                ' matches, and Mid from position 1 leaves the number unchanged.
                If Left(sCalled, Len(m_TrunkAccess)) = m_TrunkAccess Then
                    sCalled = Mid(sCalled, 1 + Len(m_TrunkAccess))
                End If

                Vars.Value("Call\CalledContact\Tel") = sCalled
                Vars.Value("Call\CalledContact\Name") = GetName(ConnId, "Called", sCalled, sCalledName)

                FirstAddContact(Vars, "Called")

                If IsTrue(Vars.Value("Call\CalledContact\External")) Then
                    Vars.Value("Call\External") = "1"
                End If
            End If

            ' Ringing stops as soon as its owning connection reports any state other than RINGING,
            ' for example CONNECTED after answer.
            If m_RingingId = ConnId AndAlso sState <> "RINGING" Then
                PlayRinging("")
            End If

            ' Ringback or busy stays on while its connection is DIALING or RINGBACK and stops on
            ' any other state for that connection.
            If m_RingbackId = ConnId AndAlso sState <> "DIALING" And sState <> "RINGBACK" Then
                PlayRingback("")
            End If

            ' A connected call is marked not missed at both the packet and the Call level.
            If sState = "CONNECTED" Then
                Vars.Value("Missed") = "0"
                Vars.Value("Call\Missed") = "0"
            End If

            PostConnectionEvent(ConnId, sState, Vars)
        End SyncLock

PROC_EXIT:
        Exit Sub
PROC_ERR:
        DealError(Err.Description & " @ PostConnection")
        Resume Next
    End Sub

#End Region

    '----------------------------------------------------------------------------------------------------
    '   Class variables
    '----------------------------------------------------------------------------------------------------

    '----------------------------------------------------------------------------------------------------
    '   IDevice Members
    '----------------------------------------------------------------------------------------------------


    Public Property Id As String Implements IDevice.Id
        Get
            Return m_Id
        End Get
        Set(value As String)
            m_Id = value
        End Set
    End Property

    Public Property Disabled As Boolean Implements IDevice.Disabled
        Get
            Return m_Disabled
        End Get
        Set(value As Boolean)
            m_Disabled = value
        End Set
    End Property

    Public ReadOnly Property ActiveConnectionId As String Implements IDevice.ActiveConnectionId
        Get
            Return m_ActiveConnectionId
        End Get
    End Property

    ''' <summary>
    ''' These read-only views return fields maintained elsewhere in the class; callers cannot set
    ''' them.
    ''' </summary>
    Public ReadOnly Property RingingConnectionId As String
        Get
            Return m_RingingConnectionId
        End Get
    End Property

    Public ReadOnly Property HeldConnectionId As String
        Get
            Return m_HeldConnectionId
        End Get
    End Property

    Public ReadOnly Property ConnectedConnectionId As String
        Get
            Return m_ConnectedConnectionId
        End Get
    End Property

    Public Function GetConnection(ConnectionId As String) As Connection Implements IDevice.GetConnection
        ' Passes an empty State, so an empty or "*" id returns the first connection with a
        ' non-empty Id, whatever its state.
        Return Me.GetConnection(ConnectionId, "")
    End Function

    ''' <summary>
    ''' Both arguments are ByRef inputs and outputs: on a match they are overwritten with the found
    ''' connection's Id and State. On no match the result is Nothing and they keep their inputs,
    ''' except that "*" has already become "".
    ''' </summary>
    Public Function GetConnection(ByRef ConnectionId As String, ByRef State As String) As Connection Implements IDevice.GetConnection
        On Error GoTo PROC_ERR

        ' "*" is turned into the empty id, which selects by state instead of by exact id.
        If ConnectionId = "*" Then ConnectionId = ""
        Dim rConn As Connection
        Dim oPacket As dbPacket

        SyncLock m_ConnectionsLock
            For Each rConn In Connections
                If rConn Is Nothing Then Continue For
                ' Entries with an empty Id are skipped, which is also why an empty ConnectionId
                ' can never match in the exact-id branch.
                If Len(rConn.Id) > 0 Then
                    If rConn.Id = ConnectionId Then
                        ConnectionId = rConn.Id
                        State = rConn.Value("State")

                        ' The result is a new Connection built from rConn.Clone with call actions
                        ' added, not the stored entry.
                        oPacket = rConn.Clone

                        AddCallActions(oPacket)

                        GetConnection = New Connection(oPacket)
                        Exit Function

                    ElseIf Len(ConnectionId) = 0 AndAlso (InStr(State & ",", rConn.Value("State") & ",", vbTextCompare) Or Len(State) = 0) Then

                        ConnectionId = rConn.Id
                        State = rConn.Value("State")

                        oPacket = rConn.Clone

                        AddCallActions(oPacket)

                        GetConnection = New Connection(oPacket)
                        Exit Function
                    End If
                End If
            Next
        End SyncLock

        GetConnection = Nothing

PROC_EXIT:
        Exit Function
PROC_ERR:
        DealError(Err.Description & " @ GetConnection")
        Resume Next
    End Function

    Public Property State As String Implements IDevice.State
        Get
            Return m_State
        End Get
        Set(value As String)
            m_State = value
        End Set
    End Property

    Friend Overloads Function InitializeBase(ByVal Config As dbPacket) As dbResult
        On Error GoTo PROC_ERR

        ' An equal configuration returns early, leaving m_Id and m_ConfigChanged as they are. Any
        ' other value, Nothing included, is stored and flagged as changed.
        If Not m_Config Is Nothing AndAlso m_Config.Equals(Config) Then
            Return New dbResult("SUCCESS")
        Else
            m_Config = Config
            m_ConfigChanged = True
        End If

        ' A missing or invalid configuration is replaced by an empty "Configuration" packet, so
        ' later reads of m_Config need no null check.
        If m_Config Is Nothing OrElse Not m_Config.Valid Then
            m_Config = New dbPacket("Configuration")
        End If

        ' m_Id is re-read only when the configuration changed, so equal configurations keep the
        ' same device Id.
        m_Id = m_Config.Value("Id", GetGuid)

        AppendLog("Initializing")

        Return New dbResult("SUCCESS")
PROC_EXIT:
        Exit Function
PROC_ERR:
        DealError(Err.Description & " @ InitializeBase")
        Resume Next
    End Function

    ''' <summary>
    ''' iIndex is 1-based and counts only entries with a non-empty Id, matching ConnectionIndex and
    ''' ConnectionsCount. Valid values run from 1 to ConnectionsCount; 0 or anything larger returns
    ''' Nothing.
    ''' </summary>
    Public Function GetConnection(ByRef iIndex As Integer) As Connection Implements IDevice.GetConnection
        On Error GoTo PROC_ERR

        Dim iPosition As Integer
        Dim oPacket As dbPacket
        Dim rConn As Connection

        ' Unlike the other lookups, this loop does not take m_ConnectionsLock.
        For Each rConn In Connections
            If Not rConn Is Nothing Then
                If Len(rConn.Id) > 0 Then
                    iPosition += 1

                    If iPosition = iIndex Then
                        oPacket = rConn.Clone
                        AddCallActions(oPacket)
                        Return New Connection(oPacket)
                    End If
                End If
            End If
        Next

        Return Nothing

PROC_EXIT:
        Exit Function
PROC_ERR:
        DealError(Err.Description & " @ GetConnection (Index)")
        Resume Next
    End Function

    Public ReadOnly Property ConnectionsCount As Integer Implements IDevice.ConnectionsCount
        Get
            On Error GoTo PROC_ERR

            ' Counts the same entries the index lookups number, so empty or Nothing slots in
            ' Connections never count.
            ConnectionsCount = 0

            Dim rConn As Connection

            SyncLock m_ConnectionsLock
                For Each rConn In Connections
                    If Not rConn Is Nothing Then
                        If Len(rConn.Id) > 0 Then
                            ConnectionsCount += 1
                        End If
                    End If
                Next
            End SyncLock

PROC_EXIT:
            Exit Property
PROC_ERR:
            DealError(Err.Description & " @ ConnectionsCount")
            Resume Next
        End Get
    End Property

    ''' <summary>
    ''' Default property: device(id) gives the 1-based position of that connection, or 0 if no entry
    ''' has that Id.
    ''' </summary>
    Default Public ReadOnly Property ConnectionIndex(sId As String) As Integer Implements IDevice.ConnectionIndex
        Get
            On Error GoTo PROC_ERR

            ConnectionIndex = 0

            Dim iPosition As Integer
            Dim rConn As Connection

            SyncLock m_ConnectionsLock
                For Each rConn In Connections
                    If Not rConn Is Nothing Then
                        If Len(rConn.Id) > 0 Then
                            iPosition += 1

                            If rConn.Id = sId Then
                                ConnectionIndex = iPosition
                                Exit Property
                            End If
                        End If
                    End If
                Next
            End SyncLock

PROC_EXIT:
            Exit Property
PROC_ERR:
            DealError(Err.Description & " @ ConnectionIndex")
            Resume Next
        End Get
    End Property

    '----------------------------------------------------------------------------------------------------
    '   Methods
    '----------------------------------------------------------------------------------------------------

    Private Sub PostPrivateEvent(ByVal sEvent As String, Optional Vars As dbPacket = Nothing)
        On Error GoTo PROC_ERR

        ' The event name goes under Private\Event while Event itself is always "Private", so
        ' listeners need both keys to tell private events apart.
        If Vars Is Nothing Then Vars = New dbPacket("Packet")

        ' EventNo runs 1 to 100000 and wraps: after 100000 the next event gets 1.
        EventNo = IIf(EventNo = 100000, 1, EventNo + 1)

        Vars.Value("EventNo") = EventNo
        Vars.Value("Event") = "Private"
        Vars.Value("Private\Event") = sEvent

        ' AccountId is filled only when absent, so a packet that already carries an account keeps
        ' it.
        If Len(Vars.Value("AccountId")) = 0 Then Vars.Value("AccountId") = m_Id

        RaiseDeviceEvent(Vars)

PROC_EXIT:
        Exit Sub
PROC_ERR:
        DealError(Err.Description & " @ PostPrivateEvent")
        Resume Next
    End Sub

    Friend Sub PostEvent(ByVal sEvent As String, Optional Vars As dbPacket = Nothing)
        On Error GoTo PROC_ERR

        ' A caller-supplied packet is changed in place; EventNo, Event and possibly AccountId stay
        ' in it after the call.
        If Vars Is Nothing Then Vars = New dbPacket

        EventNo = IIf(EventNo = 100000, 1, EventNo + 1)

        Vars.Value("EventNo") = EventNo
        Vars.Value("Event") = sEvent

        If Len(Vars.Value("AccountId")) = 0 Then Vars.Value("AccountId") = m_Id

        RaiseDeviceEvent(Vars)

PROC_EXIT:
        Exit Sub
PROC_ERR:
        DealError(Err.Description & " @ PostEvent")
        Resume Next
    End Sub

    Friend Sub PostEventError(ByVal sError As String)
        On Error GoTo PROC_ERR

        Dim Vars As New dbPacket

        ' The error text passes through QT before it is both logged and placed in the Text field,
        ' so both carry the same string.
        sError = QT(sError, False, ApplicationName(), "")

        AppendLog(QT("Error:") & " " & sError)

        EventNo = IIf(EventNo = 100000, 1, EventNo + 1)

        Vars.Value("EventNo") = EventNo
        Vars.Value("Event") = "ERROR"
        Vars.Value("Text") = sError

        If Len(Vars.Value("AccountId")) = 0 Then Vars.Value("AccountId") = m_Id

        RaiseDeviceEvent(Vars)

PROC_EXIT:
        Exit Sub
PROC_ERR:
        DealError(Err.Description & " @ PostEventError")
        Resume Next
    End Sub

    Friend Sub PostEventInfo(ByVal sInfo As String)
        On Error GoTo PROC_ERR

        Dim Vars As New dbPacket

        ' Information events are logged and raised with the text exactly as given.
        AppendLog(QT("Information:") & " " & sInfo)

        EventNo = IIf(EventNo = 100000, 1, EventNo + 1)

        Vars.Value("EventNo") = EventNo
        Vars.Value("Event") = "INFO"
        Vars.Value("Text") = sInfo

        If Len(Vars.Value("AccountId")) = 0 Then Vars.Value("AccountId") = m_Id

        RaiseDeviceEvent(Vars)

PROC_EXIT:
        Exit Sub
PROC_ERR:
        DealError(Err.Description & " @ PostEventInfo")
        Resume Next
    End Sub

    Protected Sub PostStateEvent(ByVal sDeviceState As String, Optional ByVal sAvailability As String = "")
        On Error GoTo PROC_ERR

        ' States are stored uppercase, so "onhook" and "ONHOOK" count as the same and raise
        ' nothing. An availability passed alongside an unchanged state is not recorded either.
        If m_State = UCase(sDeviceState) Then Exit Sub

        Dim Vars As New dbPacket("Packet")

        Vars.Value("Event") = "STATEUPDATE"

        m_State = UCase(sDeviceState)
        Vars.Value("State") = m_State

        ' An empty availability leaves m_Availability unchanged and omits the Availability key
        ' from the event.
        If Len(sAvailability) > 0 Then
            m_Availability = UCase(sAvailability)
            Vars.Value("Availability") = m_Availability
        End If

        If Len(Vars.Value("AccountId")) = 0 Then Vars.Value("AccountId") = m_Id

        ' On going on-hook in single-device mode, every valid stored connection is announced with
        ' CONNECTIONREMOVE and the array is cut back to its single slot at index 0. UBound above 0
        ' means more than one slot exists.
        If m_State = "ONHOOK" AndAlso m_MultiDev = False AndAlso UBound(Connections) > 0 Then

            Dim rConn As Connection
            Dim PostingPacket As dbPacket

            SyncLock m_ConnectionsLock
                For Each rConn In Connections
                    If Not rConn Is Nothing Then

                        If Not rConn.Valid Then Continue For

                        ' Each removal is raised from a clone, so setting AccountId, Event and
                        ' EventNo does not modify the stored entry before the array shrinks.
                        PostingPacket = rConn.Clone

                        PostingPacket.Value("AccountId") = m_Id
                        PostingPacket.Value("Event") = "CONNECTIONREMOVE"

                        EventNo = IIf(EventNo = 100000, 1, EventNo + 1)
                        PostingPacket.Value("EventNo") = EventNo

                        RaiseDeviceEvent(PostingPacket)
                    End If
                Next

                ' ReDim Preserve keeps element 0, so whatever sits in that slot survives the
                ' clear.
                ReDim Preserve Connections(0)
            End SyncLock
        End If

        ' The state event's number is taken after the removal events, so it follows them in
        ' sequence, except across a wrap.
        EventNo = IIf(EventNo = 100000, 1, EventNo + 1)
        Vars.Value("EventNo") = EventNo

        RaiseDeviceEvent(Vars)

PROC_EXIT:
        Exit Sub
PROC_ERR:
        DealError(Err.Description & " @ PostStateEvent")
        Resume Next
    End Sub

End Class
