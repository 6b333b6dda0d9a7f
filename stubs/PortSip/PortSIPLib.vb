' Stand-in for the PortSIP VoIP SDK (its managed wrapper PortSIPLib, the enums and the
' SIPCallbackEvents interface, plus the native SDK DLL behind it), which is not to be had here.
' Only the members devSip calls. It keeps sessions, returns the SDK's codes and calls back, on
' its own thread and in order, as a SIP network would: a registrar that accepts the users and
' passwords of SipUsers.xml beside devSip.dll (401 to others), a far end that rings and answers
' (or is busy, see Busy), REFERs that are accepted, and incoming calls placed through
' PlaceIncoming. Sound devices are the machine's ALSA devices.
Imports System.Collections.Concurrent
Imports System.Text

Namespace PortSIP

    Public Enum TRANSPORT_TYPE
        TRANSPORT_UDP = 0
        TRANSPORT_TLS = 1
        TRANSPORT_TCP = 2
    End Enum

    Public Enum PORTSIP_LOG_LEVEL
        PORTSIP_LOG_NONE = -1
        PORTSIP_LOG_ERROR = 1
    End Enum

    Public Enum SRTP_POLICY
        SRTP_POLICY_NONE = 0
    End Enum

    Public Enum EC_MODES
        EC_NONE = 0
        EC_DEFAULT = 1
    End Enum

    Public Enum AGC_MODES
        AGC_NONE = 0
        AGC_DEFAULT = 1
    End Enum

    Public Enum AUDIOCODEC_TYPE
        AUDIOCODEC_G723 = 4
        AUDIOCODEC_G729 = 18
        AUDIOCODEC_PCMA = 8
        AUDIOCODEC_PCMU = 0
        AUDIOCODEC_GSM = 3
        AUDIOCODEC_G722 = 9
    End Enum

    Public Enum DTMF_METHOD
        DTMF_RFC2833 = 0
        DTMF_INFO = 1
    End Enum

    Public Class PortSIP_Errors
        Public Enum PortSIP_Error
            NO_ERROR = 0
            ECoreNotInitialized = -60001
            ECoreAlreadyInitialized = -60002
            ECoreArgumentNull = -60003
            ECoreUserNotSet = -60009
            ECoreSessionNotExist = -60024
            ECoreDeviceIndexInvalid = -60030
            ECoreSessionStateWrong = -60040
            ECoreAlreadyHeld = -60044
            ECoreNotHeld = -60050
        End Enum
        Public Const NO_ERROR As PortSIP_Error = PortSIP_Error.NO_ERROR
    End Class

    Public Interface SIPCallbackEvents
        Function onRegisterSuccess(callbackIndex As Integer, callbackObject As Integer, statusText As String, statusCode As Integer) As Integer
        Function onRegisterFailure(callbackIndex As Integer, callbackObject As Integer, statusText As String, statusCode As Integer) As Integer
        Function onInviteIncoming(callbackIndex As Integer, callbackObject As Integer, sessionId As Integer, callerDisplayName As String, caller As String, calleeDisplayName As String, callee As String, audioCodecNames As String, videoCodecNames As String, existsAudio As Boolean, existsVideo As Boolean) As Integer
        Function onInviteTrying(callbackIndex As Integer, callbackObject As Integer, sessionId As Integer) As Integer
        Function onInviteSessionProgress(callbackIndex As Integer, callbackObject As Integer, sessionId As Integer, audioCodecNames As String, videoCodecNames As String, existsEarlyMedia As Boolean, existsAudio As Boolean, existsVideo As Boolean) As Integer
        Function onInviteRinging(callbackIndex As Integer, callbackObject As Integer, sessionId As Integer, statusText As String, statusCode As Integer) As Integer
        Function onInviteAnswered(callbackIndex As Integer, callbackObject As Integer, sessionId As Integer, callerDisplayName As String, caller As String, calleeDisplayName As String, callee As String, audioCodecNames As String, videoCodecNames As String, existsAudio As Boolean, existsVideo As Boolean) As Integer
        Function onInviteFailure(callbackIndex As Integer, callbackObject As Integer, sessionId As Integer, reason As String, code As Integer) As Integer
        Function onInviteUpdated(callbackIndex As Integer, callbackObject As Integer, sessionId As Integer, audioCodecNames As String, videoCodecNames As String, existsAudio As Boolean, existsVideo As Boolean) As Integer
        Function onInviteConnected(callbackIndex As Integer, callbackObject As Integer, sessionId As Integer) As Integer
        Function onInviteBeginingForward(callbackIndex As Integer, callbackObject As Integer, forwardTo As String) As Integer
        Function onInviteClosed(callbackIndex As Integer, callbackObject As Integer, sessionId As Integer) As Integer
        Function onRemoteHold(callbackIndex As Integer, callbackObject As Integer, sessionId As Integer) As Integer
        Function onRemoteUnHold(callbackIndex As Integer, callbackObject As Integer, sessionId As Integer, audioCodecNames As String, videoCodecNames As String, existsAudio As Boolean, existsVideo As Boolean) As Integer
        Function onReceivedRefer(callbackIndex As Integer, callbackObject As Integer, sessionId As Integer, referId As Integer, [to] As String, [from] As String, referSipMessage As String) As Integer
        Function onReferAccepted(callbackIndex As Integer, callbackObject As Integer, sessionId As Integer) As Integer
        Function onReferRejected(callbackIndex As Integer, callbackObject As Integer, sessionId As Integer, reason As String, code As Integer) As Integer
        Function onTransferTrying(callbackIndex As Integer, callbackObject As Integer, sessionId As Integer) As Integer
        Function onTransferRinging(callbackIndex As Integer, callbackObject As Integer, sessionId As Integer) As Integer
        Function onACTVTransferSuccess(callbackIndex As Integer, callbackObject As Integer, sessionId As Integer) As Integer
        Function onACTVTransferFailure(callbackIndex As Integer, callbackObject As Integer, sessionId As Integer, reason As String, code As Integer) As Integer
        Function onReceivedSignaling(callbackIndex As Integer, callbackObject As Integer, sessionId As Integer, signaling As StringBuilder) As Integer
        Function onSendingSignaling(callbackIndex As Integer, callbackObject As Integer, sessionId As Integer, signaling As StringBuilder) As Integer
        Function onWaitingVoiceMessage(callbackIndex As Integer, callbackObject As Integer, messageAccount As String, urgentNewMessageCount As Integer, urgentOldMessageCount As Integer, newMessageCount As Integer, oldMessageCount As Integer) As Integer
        Function onWaitingFaxMessage(callbackIndex As Integer, callbackObject As Integer, messageAccount As String, urgentNewMessageCount As Integer, urgentOldMessageCount As Integer, newMessageCount As Integer, oldMessageCount As Integer) As Integer
        Function onRecvDtmfTone(callbackIndex As Integer, callbackObject As Integer, sessionId As Integer, tone As Integer) As Integer
        Function onRecvOptions(callbackIndex As Integer, callbackObject As Integer, optionsMessage As StringBuilder) As Integer
        Function onRecvInfo(callbackIndex As Integer, callbackObject As Integer, infoMessage As StringBuilder) As Integer
        Function onPresenceRecvSubscribe(callbackIndex As Integer, callbackObject As Integer, subscribeId As Integer, fromDisplayName As String, from As String, subject As String) As Integer
        Function onPresenceOnline(callbackIndex As Integer, callbackObject As Integer, fromDisplayName As String, from As String, stateText As String) As Integer
        Function onPresenceOffline(callbackIndex As Integer, callbackObject As Integer, fromDisplayName As String, from As String) As Integer
        Function onRecvMessage(callbackIndex As Integer, callbackObject As Integer, sessionId As Integer, mimeType As String, subMimeType As String, messageData() As Byte, messageDataLength As Integer) As Integer
        Function onRecvOutOfDialogMessage(callbackIndex As Integer, callbackObject As Integer, fromDisplayName As String, from As String, toDisplayName As String, [to] As String, mimeType As String, subMimeType As String, messageData() As Byte, messageDataLength As Integer) As Integer
        Function onSendMessageSuccess(callbackIndex As Integer, callbackObject As Integer, sessionId As Integer, messageId As Integer) As Integer
        Function onSendMessageFailure(callbackIndex As Integer, callbackObject As Integer, sessionId As Integer, messageId As Integer, reason As String, code As Integer) As Integer
        Function onSendOutOfDialogMessageSuccess(callbackIndex As Integer, callbackObject As Integer, messageId As Integer, fromDisplayName As String, from As String, toDisplayName As String, [to] As String) As Integer
        Function onSendOutOfDialogMessageFailure(callbackIndex As Integer, callbackObject As Integer, messageId As Integer, fromDisplayName As String, from As String, toDisplayName As String, [to] As String, reason As String, code As Integer) As Integer
        Function onPlayAudioFileFinished(callbackIndex As Integer, callbackObject As Integer, sessionId As Integer, fileName As String) As Integer
        Function onPlayVideoFileFinished(callbackIndex As Integer, callbackObject As Integer, sessionId As Integer) As Integer
        Function onReceivedRtpPacket(callbackObject As IntPtr, sessionId As Integer, isAudio As Boolean, RTPPacket() As Byte, packetSize As Integer) As Integer
        Function onSendingRtpPacket(callbackObject As IntPtr, sessionId As Integer, isAudio As Boolean, RTPPacket() As Byte, packetSize As Integer) As Integer
        Function onAudioRawCallback(callbackObject As IntPtr, sessionId As Integer, callbackType As Integer, data() As Byte, dataLength As Integer, samplingFreqHz As Integer) As Integer
        Function onVideoRawCallback(callbackObject As IntPtr, sessionId As Integer, callbackType As Integer, width As Integer, height As Integer, data() As Byte, dataLength As Integer) As Integer
        Function onVideoDecoderCallback(callbackObject As IntPtr, sessionId As Integer, width As Integer, height As Integer, framerate As Integer, bitrate As Integer) As Integer
    End Interface

    Public Class PortSIPLib
        ''' <summary>Numbers whose far end answers "486 Busy Here".</summary>
        Public Shared ReadOnly Busy As New List(Of String)
        ''' <summary>How long a far end rings before it answers, in milliseconds.</summary>
        Public Shared RingMs As Integer = 200
        ''' <summary>Message-waiting counts (urgent new, urgent old, new, old) the registrar reports after registration.</summary>
        Public Shared Mailbox As Integer() = {0, 0, 0, 0}
        ''' <summary>The last instance created with callbacks (the one a test places incoming calls on).</summary>
        Public Shared Current As PortSIPLib

        Private Class Session
            Public Remote As String
            Public State As String   ' TRYING, RINGING, INCOMING, CONNECTED, HELD
        End Class

        Private ReadOnly m_Index As Integer, m_Object As Integer
        Private ReadOnly m_Events As SIPCallbackEvents
        Private ReadOnly m_Sessions As New Dictionary(Of Integer, Session)
        Private ReadOnly m_Queue As New BlockingCollection(Of Action)
        Private m_Worker As Threading.Thread
        Private m_NextSid As Integer = 1
        Private m_Initialized As Boolean
        Private m_User, m_Auth, m_Display, m_Password, m_Domain, m_Server As String
        Private m_Port As Integer
        Private m_SendSignaling As Boolean
        Private ReadOnly m_Codecs As New List(Of AUDIOCODEC_TYPE)
        Public MicVolume As Integer = 255, SpeakerVolume As Integer = 255
        Public RecordingDevice As Integer = -1, PlayoutDevice As Integer = -1

        Public Sub New(callbackIndex As Integer, callbackObject As Integer, events As SIPCallbackEvents)
            m_Index = callbackIndex : m_Object = callbackObject : m_Events = events
            If events IsNot Nothing Then Current = Me
        End Sub

        Public Function createCallbackHandlers() As Boolean
            m_Worker = New Threading.Thread(Sub()
                                                For Each a As Action In m_Queue.GetConsumingEnumerable()
                                                    Try
                                                        a()
                                                    Catch ex As Exception
                                                    End Try
                                                Next
                                            End Sub) With {.IsBackground = True}
            m_Worker.Start()
            Return True
        End Function

        Public Sub releaseCallbackHandlers()
            m_Queue.CompleteAdding()
        End Sub

        ''' <summary>
        ''' This stub ignores every argument: it opens no transport, writes no log and chooses no
        ''' audio or video device layer. Only a second call made before unInitialize fails.
        ''' </summary>
        Public Function initialize(transport As TRANSPORT_TYPE, logLevel As PORTSIP_LOG_LEVEL, logPath As String, maxLines As Integer, agent As String, audioDeviceLayer As Integer, videoDeviceLayer As Integer) As PortSIP_Errors.PortSIP_Error
            If m_Initialized Then Return PortSIP_Errors.PortSIP_Error.ECoreAlreadyInitialized
            m_Initialized = True
            Return PortSIP_Errors.NO_ERROR
        End Function

        Public Sub unInitialize()
            m_Initialized = False
            SyncLock m_Sessions
                m_Sessions.Clear()
            End SyncLock
        End Sub

        ''' <summary>
        ''' localIP, localSipPort, the STUN server and the outbound proxy are ignored in this stub.
        ''' Only the user, auth name, display name, password, domain, server and port are kept.
        ''' </summary>
        Public Function setUser(userName As String, displayName As String, authName As String, password As String, localIP As String, localSipPort As Integer, userDomain As String, sipServer As String, sipServerPort As Integer, stunServer As String, stunPort As Integer, outboundServer As String, outboundPort As Integer) As Integer
            If Not m_Initialized Then Return PortSIP_Errors.PortSIP_Error.ECoreNotInitialized
            If String.IsNullOrEmpty(userName) OrElse String.IsNullOrEmpty(sipServer) Then Return PortSIP_Errors.PortSIP_Error.ECoreArgumentNull
            m_User = userName : m_Auth = If(String.IsNullOrEmpty(authName), userName, authName) : m_Display = displayName : m_Password = password : m_Domain = userDomain
            m_Server = sipServer : m_Port = If(sipServerPort > 0, sipServerPort, 5060)
            Return 0
        End Function

        ''' <summary>
        ''' Accepts any key without checking it, unlike the SDK, whose licence key decides what the
        ''' library may do.
        ''' </summary>
        Public Function setLicenseKey(key As String) As Integer
            Return 0
        End Function
        ''' <summary>
        ''' These settings report success and have no effect in this stub: no SRTP, echo
        ''' cancellation, gain control, voice detection, comfort noise or reliable provisional
        ''' responses take effect.
        ''' </summary>
        Public Function setSrtpPolicy(policy As SRTP_POLICY) As Integer
            Return 0
        End Function
        Public Function enableAEC(mode As EC_MODES) As Integer
            Return 0
        End Function
        Public Function enableAGC(mode As AGC_MODES) As Integer
            Return 0
        End Function
        Public Function enableVAD(state As Boolean) As Integer
            Return 0
        End Function
        Public Function enableCNG(state As Boolean) As Integer
            Return 0
        End Function
        Public Function enableReliableProvisional(state As Boolean) As Integer
            Return 0
        End Function
        Public Function enableCallbackSendingSignaling(state As Boolean) As Integer
            m_SendSignaling = state
            Return 0
        End Function

        Public Function clearAudioCodec() As Integer
            m_Codecs.Clear()
            Return 0
        End Function
        Public Function addAudioCodec(codec As AUDIOCODEC_TYPE) As Integer
            If Not m_Codecs.Contains(codec) Then m_Codecs.Add(codec)
            Return 0
        End Function
        Public ReadOnly Property Codecs As List(Of AUDIOCODEC_TYPE)
            Get
                Return m_Codecs
            End Get
        End Property

        ''' <summary>The registrar accepts a user (its auth name, else its user name) with the password that SipUsers.xml
        ''' beside this library gives it (200 OK) and refuses a wrong or unknown one (401).</summary>
        Public Function registerServer(expires As Integer, retryTimes As Integer) As Integer
            ' expires and retryTimes are ignored here. No REGISTER goes out on the network and the
            ' registration is never refreshed; SipUsers.xml, read again on each call, alone
            ' decides the result.
            If m_User Is Nothing Then Return PortSIP_Errors.PortSIP_Error.ECoreUserNotSet
            Dim sUser As String = m_User, bOk As Boolean = False
            Dim xUsers As New Xml.XmlDocument
            xUsers.Load(IO.Path.Combine(IO.Path.GetDirectoryName(GetType(PortSIPLib).Assembly.Location), "SipUsers.xml"))
            For Each x As Xml.XmlElement In xUsers.DocumentElement.SelectNodes("User")
                If x("Id").InnerText = m_Auth AndAlso x("Password").InnerText = m_Password Then bOk = True
            Next
            Post(Sub()
                     Signal(0, "REGISTER sip:" & m_Domain & " SIP/2.0", sUser)
                     If bOk Then
                         Reply(0, "SIP/2.0 200 OK", sUser)
                         m_Events.onRegisterSuccess(m_Index, m_Object, "OK", 200)
                         If Mailbox(0) + Mailbox(2) > 0 Then m_Events.onWaitingVoiceMessage(m_Index, m_Object, sUser & "@" & m_Domain, Mailbox(0), Mailbox(1), Mailbox(2), Mailbox(3))
                     Else
                         Reply(0, "SIP/2.0 401 Unauthorized", sUser)
                         m_Events.onRegisterFailure(m_Index, m_Object, "Unauthorized", 401)
                     End If
                 End Sub)
            Return 0
        End Function

        ''' <summary>
        ''' Does nothing in this stub: no un-REGISTER is signalled and no callback follows.
        ''' </summary>
        Public Function unRegisterServer() As Integer
            Return 0
        End Function

        ''' <summary>Places a call: 100 Trying, 180 Ringing, then 200 OK after RingMs (or 486 for a Busy number).</summary>
        Public Function [call](callee As String, sendSdp As Boolean, videoCall As Boolean) As Integer
            ' sendSdp and videoCall are ignored in this stub. The answered call is always reported
            ' as PCMU audio without video.
            If Not m_Initialized Then Return PortSIP_Errors.PortSIP_Error.ECoreNotInitialized
            If String.IsNullOrEmpty(callee) Then Return PortSIP_Errors.PortSIP_Error.ECoreArgumentNull
            Dim sid As Integer = NewSession(callee, "TRYING")
            Dim sUri As String = Uri(callee)
            Post(Sub()
                     Signal(sid, "INVITE " & sUri & " SIP/2.0", callee)
                     Reply(sid, "SIP/2.0 100 Trying", callee)
                     m_Events.onInviteTrying(m_Index, m_Object, sid)
                     If Busy.Contains(callee) Then
                         Reply(sid, "SIP/2.0 486 Busy Here", callee)
                         Drop(sid)
                         m_Events.onInviteFailure(m_Index, m_Object, sid, "Busy Here", 486)
                         Return
                     End If
                     SetState(sid, "RINGING")
                     Reply(sid, "SIP/2.0 180 Ringing", callee)
                     m_Events.onInviteRinging(m_Index, m_Object, sid, "Ringing", 180)
                 End Sub)
            Post(Sub()
                     ' The ring delay sleeps on the single callback thread. Every event posted
                     ' after this call therefore waits until the far end answers or the session
                     ' has gone.
                     Threading.Thread.Sleep(RingMs)
                     If GetState(sid) <> "RINGING" Then Return
                     SetState(sid, "CONNECTED")
                     Reply(sid, "SIP/2.0 200 OK", callee)
                     m_Events.onInviteAnswered(m_Index, m_Object, sid, m_Display, Uri(m_User), "", sUri, "PCMU", "", True, False)
                     m_Events.onInviteConnected(m_Index, m_Object, sid)
                 End Sub)
            Return sid
        End Function

        ''' <summary>A call from the network to this user (what the registrar would route here); returns its session id.</summary>
        Public Function PlaceIncoming(caller As String, callerDisplayName As String) As Integer
            Dim sid As Integer = NewSession(caller, "INCOMING")
            Post(Sub()
                     Reply(sid, "INVITE " & Uri(m_User) & " SIP/2.0", caller)
                     m_Events.onInviteIncoming(m_Index, m_Object, sid, callerDisplayName, Uri(caller), m_Display, Uri(m_User), "PCMU", "", True, False)
                 End Sub)
            Return sid
        End Function

        ''' <summary>The far end of a session hangs up (BYE).</summary>
        Public Sub RemoteHangup(sid As Integer)
            If Not Drop(sid) Then Return
            Post(Sub()
                     Reply(sid, "BYE " & Uri(m_User) & " SIP/2.0", "")
                     m_Events.onInviteClosed(m_Index, m_Object, sid)
                 End Sub)
        End Sub

        Public Function answerCall(sid As Integer, videoCall As Boolean) As Integer
            If GetState(sid) Is Nothing Then Return PortSIP_Errors.PortSIP_Error.ECoreSessionNotExist
            If GetState(sid) <> "INCOMING" Then Return PortSIP_Errors.PortSIP_Error.ECoreSessionStateWrong
            SetState(sid, "CONNECTED")
            Post(Sub()
                     Signal(sid, "SIP/2.0 200 OK", "")
                     m_Events.onInviteConnected(m_Index, m_Object, sid)
                 End Sub)
            Return 0
        End Function

        Public Function hangUp(sid As Integer) As Integer
            If Not Drop(sid) Then Return PortSIP_Errors.PortSIP_Error.ECoreSessionNotExist
            Post(Sub() Signal(sid, "BYE sip:" & m_Domain & " SIP/2.0", ""))
            Return 0
        End Function

        Public Function hold(sid As Integer) As Integer
            Select Case GetState(sid)
                Case Nothing : Return PortSIP_Errors.PortSIP_Error.ECoreSessionNotExist
                Case "HELD" : Return PortSIP_Errors.PortSIP_Error.ECoreAlreadyHeld
                Case "CONNECTED"
                    SetState(sid, "HELD")
                    Post(Sub() Signal(sid, "INVITE (a=sendonly) SIP/2.0", ""))
                    Return 0
                Case Else : Return PortSIP_Errors.PortSIP_Error.ECoreSessionStateWrong
            End Select
        End Function

        Public Function unHold(sid As Integer) As Integer
            Select Case GetState(sid)
                Case Nothing : Return PortSIP_Errors.PortSIP_Error.ECoreSessionNotExist
                Case "HELD"
                    SetState(sid, "CONNECTED")
                    Post(Sub() Signal(sid, "INVITE (a=sendrecv) SIP/2.0", ""))
                    Return 0
                Case Else : Return PortSIP_Errors.PortSIP_Error.ECoreNotHeld
            End Select
        End Function

        ''' <summary>Blind transfer: the far end accepts the REFER (202) and leaves the call (BYE).</summary>
        Public Function refer(sid As Integer, referTo As String) As Integer
            Dim s As String = GetState(sid)
            If s Is Nothing Then Return PortSIP_Errors.PortSIP_Error.ECoreSessionNotExist
            If s <> "CONNECTED" And s <> "HELD" Then Return PortSIP_Errors.PortSIP_Error.ECoreSessionStateWrong
            If String.IsNullOrEmpty(referTo) Then Return PortSIP_Errors.PortSIP_Error.ECoreArgumentNull
            Transferred(sid, "REFER " & Uri(referTo) & " SIP/2.0")
            Return 0
        End Function

        ''' <summary>Consult transfer: the held party is referred to the consulted one (Replaces); both leave.</summary>
        Public Function attendedRefer(sid As Integer, replaceSid As Integer, referTo As String) As Integer
            If GetState(sid) Is Nothing OrElse GetState(replaceSid) Is Nothing Then Return PortSIP_Errors.PortSIP_Error.ECoreSessionNotExist
            Transferred(sid, "REFER " & Uri(referTo) & "?Replaces=" & replaceSid & " SIP/2.0")
            If Drop(replaceSid) Then Post(Sub() m_Events.onInviteClosed(m_Index, m_Object, replaceSid))
            Return 0
        End Function

        ''' <summary>Deflects an incoming call that is not answered (302 Moved Temporarily).</summary>
        Public Function forwardCall(sid As Integer, forwardTo As String) As Integer
            If GetState(sid) Is Nothing Then Return PortSIP_Errors.PortSIP_Error.ECoreSessionNotExist
            If GetState(sid) <> "INCOMING" Then Return PortSIP_Errors.PortSIP_Error.ECoreSessionStateWrong
            Drop(sid)
            Post(Sub() Signal(sid, "SIP/2.0 302 Moved Temporarily (Contact: " & Uri(forwardTo) & ")", ""))
            Return 0
        End Function

        ''' <summary>Sends one DTMF tone (0-9, 10 = *, 11 = #, 12-15 = A-D) on a call that is up.</summary>
        Public Function sendDtmf(sid As Integer, method As DTMF_METHOD, code As Integer, duration As Integer, playTone As Boolean) As Integer
            ' duration and playTone are ignored in this stub; no tone is played or timed, only the
            ' signalling line is reported.
            If GetState(sid) Is Nothing Then Return PortSIP_Errors.PortSIP_Error.ECoreSessionNotExist
            If GetState(sid) <> "CONNECTED" Then Return PortSIP_Errors.PortSIP_Error.ECoreSessionStateWrong
            If code < 0 Or code > 15 Then Return PortSIP_Errors.PortSIP_Error.ECoreArgumentNull
            Post(Sub() Signal(sid, If(method = DTMF_METHOD.DTMF_INFO, "INFO (Signal=", "RTP telephone-event (event=") & code & ")", ""))
            Return 0
        End Function

        ''' <summary>
        ''' Only the stored value changes; no sound device's volume is touched in this stub.
        ''' </summary>
        Public Function setMicVolume(volume As Integer) As Integer
            If volume < 0 Or volume > 255 Then Return PortSIP_Errors.PortSIP_Error.ECoreArgumentNull
            MicVolume = volume
            Return 0
        End Function

        Public Function setSpeakerVolume(volume As Integer) As Integer
            If volume < 0 Or volume > 255 Then Return PortSIP_Errors.PortSIP_Error.ECoreArgumentNull
            SpeakerVolume = volume
            Return 0
        End Function

        ' ---- Sound devices: the ALSA PCM devices of this machine (/proc/asound/pcm) ----
        Public Shared ReadOnly PlayoutDevices As List(Of String) = AlsaDevices("playback")
        Public Shared ReadOnly RecordingDevices As List(Of String) = AlsaDevices("capture")

        ''' <summary>
        ''' The devices come from the machine's ALSA list, not from the sound devices the SDK would
        ''' enumerate. If /proc/asound/pcm cannot be read, the list is empty and both device counts
        ''' are 0.
        ''' </summary>
        Private Shared Function AlsaDevices(sKind As String) As List(Of String)
            Dim l As New List(Of String)
            Try
                For Each sLine As String In IO.File.ReadAllLines("/proc/asound/pcm")
                    ' "00-00: ALC887-VD Analog : ALC887-VD Analog : playback 1 : capture 1"
                    Dim p() As String = sLine.Split(":"c)
                    If p.Length > 2 AndAlso sLine.Contains(sKind) Then l.Add(p(1).Trim)
                Next
            Catch ex As Exception
            End Try
            Return l
        End Function

        Public Function getNumOfPlayoutDevices() As Integer
            Return PlayoutDevices.Count
        End Function
        Public Function getNumOfRecordingDevices() As Integer
            Return RecordingDevices.Count
        End Function
        ''' <summary>
        ''' This stub has no video capture devices: the count is always 0 and every name lookup
        ''' fails with ECoreDeviceIndexInvalid.
        ''' </summary>
        Public Function getNumOfVideoCaptureDevices() As Integer
            Return 0
        End Function
        ''' <summary>
        ''' size is ignored here. The whole name is appended to whatever the builder already holds,
        ''' so a reused builder gets the names run together rather than overwritten.
        ''' </summary>
        Public Function getPlayoutDeviceName(index As Integer, name As StringBuilder, size As Integer) As Integer
            Return DeviceName(PlayoutDevices, index, name)
        End Function
        Public Function getRecordingDeviceName(index As Integer, name As StringBuilder, size As Integer) As Integer
            Return DeviceName(RecordingDevices, index, name)
        End Function
        Public Function getVideoCaptureDeviceName(index As Integer, name As StringBuilder, nameSize As Integer, uniqueName As StringBuilder, uniqueSize As Integer) As Integer
            Return PortSIP_Errors.PortSIP_Error.ECoreDeviceIndexInvalid
        End Function
        Private Shared Function DeviceName(l As List(Of String), index As Integer, name As StringBuilder) As Integer
            If index < 0 Or index >= l.Count Then Return PortSIP_Errors.PortSIP_Error.ECoreDeviceIndexInvalid
            name.Append(l(index))
            Return 0
        End Function

        Public Function setAudioDeviceId(recordingDeviceId As Integer, playoutDeviceId As Integer) As Integer
            If recordingDeviceId >= RecordingDevices.Count Or playoutDeviceId >= PlayoutDevices.Count Then Return PortSIP_Errors.PortSIP_Error.ECoreDeviceIndexInvalid
            RecordingDevice = recordingDeviceId : PlayoutDevice = playoutDeviceId
            Return 0
        End Function

        ' ---- sessions and the callback thread ----
        Private Function NewSession(sRemote As String, sState As String) As Integer
            SyncLock m_Sessions
                Dim sid As Integer = m_NextSid
                m_NextSid += 1
                m_Sessions(sid) = New Session With {.Remote = sRemote, .State = sState}
                Return sid
            End SyncLock
        End Function

        Private Function GetState(sid As Integer) As String
            SyncLock m_Sessions
                Dim s As Session = Nothing
                Return If(m_Sessions.TryGetValue(sid, s), s.State, Nothing)
            End SyncLock
        End Function

        Private Sub SetState(sid As Integer, sState As String)
            SyncLock m_Sessions
                If m_Sessions.ContainsKey(sid) Then m_Sessions(sid).State = sState
            End SyncLock
        End Sub

        Private Function Drop(sid As Integer) As Boolean
            SyncLock m_Sessions
                Return m_Sessions.Remove(sid)
            End SyncLock
        End Function

        Private Sub Transferred(sid As Integer, sRefer As String)
            Post(Sub()
                     Signal(sid, sRefer, "")
                     Reply(sid, "SIP/2.0 202 Accepted", "")
                     m_Events.onReferAccepted(m_Index, m_Object, sid)
                     If Drop(sid) Then
                         Reply(sid, "BYE " & Uri(m_User) & " SIP/2.0", "")
                         m_Events.onInviteClosed(m_Index, m_Object, sid)
                     End If
                 End Sub)
        End Sub

        Private Sub Post(a As Action)
            If m_Events Is Nothing OrElse m_Queue.IsAddingCompleted Then Return
            m_Queue.Add(a)
        End Sub

        Private Function Uri(sNumber As String) As String
            If InStr(sNumber, "sip:") = 1 Then Return sNumber
            Return "sip:" & sNumber & "@" & m_Domain
        End Function

        Private Function Message(sid As Integer, sFirstLine As String, sRemote As String) As StringBuilder
            Return New StringBuilder(sFirstLine & vbCrLf & "From: " & Uri(m_User) & vbCrLf & "To: " & Uri(If(sRemote, "")) & vbCrLf &
                "Call-ID: " & sid & "@" & m_Server & vbCrLf & "User-Agent: PortSIP stand-in " & m_Server & ":" & m_Port & vbCrLf)
        End Function

        Private Sub Signal(sid As Integer, sFirstLine As String, sRemote As String)
            If m_SendSignaling Then m_Events.onSendingSignaling(m_Index, m_Object, sid, Message(sid, sFirstLine, sRemote))
        End Sub

        Private Sub Reply(sid As Integer, sFirstLine As String, sRemote As String)
            m_Events.onReceivedSignaling(m_Index, m_Object, sid, Message(sid, sFirstLine, sRemote))
        End Sub
    End Class

End Namespace
