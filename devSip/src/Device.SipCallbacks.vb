Imports System.Text
Imports System.Threading
Imports UCClient
Imports UCClient.Interfaces

Partial Public Class Device

#Region "Construction"
    Public Sub New()
        ' Both events start unsignalled, so KeepAliveTimer's first WaitOne on m_Started blocks
        ' until something sets it, and forces a reload if 20 seconds pass without that.
        m_Started = New ManualResetEvent(False)
        m_mrLoad = New ManualResetEvent(False)
        syncConnection = New Object
        syncDeviceEvent = New Object
        ' Connections begins as a one-element array rather than Nothing, so code that indexes or
        ' resizes it has an array to work with from the start.
        ReDim Connections(0)
        m_LocalData = New dbPacket("LocalData")
        m_Names = New dbPacket("Names")
        m_Directory = New dbPacket("Directory")
        m_Capabilities = New dbPacket("Capabilities")
        m_Log = New dbPacket("Log")
        m_AudioConfig = New dbPacket("Audio")
        m_Contacts = New dbPacket("Contacts")
        ' ValidateDestination treats any destination with at most this many digits as an
        ' extension, so 4 makes "201" short and "02012345" a full phone number.
        m_MaxExtLength = 4
        m_MinSearchLen = 3
        ' Transfers are managed and calls can be deflected unless the registrar's user agent says otherwise (onRegisterSuccess).
        m_ManagedBlind = True
        m_CanDeflect = True
        ' Each player is created once here and reused. InitAudio only changes its DeviceNumber.
        m_RingbackOut = New NAudio.Wave.WaveOutEvent
        m_RingingOut = New NAudio.Wave.WaveOutEvent
        ' Each tone is a single on/off cycle. Busy is 425 Hz for 500 ms then 500 ms of silence,
        ' ringback is 425 Hz for 1000 ms then 4000 ms of silence, and ringing mixes 440 and 480 Hz
        ' for 2000 ms then 4000 ms of silence.
        m_BusyStream = New Audio.LoopStream(Tone(425, 0, 500, 500))
        m_RingbackStream = New Audio.LoopStream(Tone(425, 0, 1000, 4000))
        m_RingingStream = New Audio.LoopStream(Tone(440, 480, 2000, 4000))
    End Sub

    ''' <summary>A call-progress tone: one or two frequencies for iOnMs, then silence for iOffMs (8 kHz, 16 bit, mono).</summary>
    Private Shared Function Tone(f1 As Integer, f2 As Integer, iOnMs As Integer, iOffMs As Integer) As NAudio.Wave.WaveStream
        ' At 8000 samples per second there are 8 samples per millisecond. For busy (500 on, 500
        ' off), iOn is 4000 samples and iAll is 8000 samples.
        Dim iOn As Integer = iOnMs * 8, iAll As Integer = (iOnMs + iOffMs) * 8
        ' Two bytes per 16-bit sample, so busy needs 16000 bytes. Samples from iOn onward are
        ' never written and keep their zero value, which is the silent part of the cycle.
        Dim b(iAll * 2 - 1) As Byte
        For i As Integer = 0 To iOn - 1
            ' When f2 is 0 only one sine is used. Otherwise the two sines are added, so v lies
            ' between -2 and 2.
            Dim v As Double = Math.Sin(2 * Math.PI * f1 * i / 8000) + If(f2 > 0, Math.Sin(2 * Math.PI * f2 * i / 8000), 0)
            ' Scaling by 6000 keeps the mixed peak near ±12000, well inside the Short range, so
            ' CShort cannot overflow.
            Dim s As Short = CShort(v * 6000)
            ' The sample is stored little-endian, low byte first, which is the byte order
            ' WaveFormat PCM expects.
            b(2 * i) = CByte(s And &HFF) : b(2 * i + 1) = CByte((s >> 8) And &HFF)
        Next
        ' The format passed here must match how the bytes were built (8000 Hz, 16 bit, one
        ' channel), or the tone would play at the wrong pitch or speed.
        Return New NAudio.Wave.RawSourceWaveStream(New IO.MemoryStream(b), New NAudio.Wave.WaveFormat(8000, 16, 1))
    End Function
#End Region

#Region "SIP callbacks"
    Public Function onRegisterFailure(callbackIndex As Integer, callbackObject As Integer, statusText As String, statusCode As Integer) As Integer Implements PortSIP.SIPCallbackEvents.onRegisterFailure
        AppendLog("Registration failed: " & statusCode & " " & statusText)
        ' Resetting m_Started makes KeepAliveTimer's one-millisecond WaitOne fail on its next
        ' pass, which ends its loop and runs Unload followed by Load.
        m_Started.Reset()
        PostStateEvent("FAILED")
        Return 0
    End Function

    Public Function onInviteIncoming(callbackIndex As Integer, callbackObject As Integer, sessionId As Integer, callerDisplayName As String, caller As String, calleeDisplayName As String, callee As String, audioCodecNames As String, videoCodecNames As String, existsAudio As Boolean, existsVideo As Boolean) As Integer Implements PortSIP.SIPCallbackEvents.onInviteIncoming
        ' The session id becomes the connection id in text form. The same CStr(sessionId) key is
        ' used by every later callback for this call.
        PostConnection(CStr(sessionId), "RINGING", caller, callerDisplayName, callee, calleeDisplayName)
        PlayRinging(CStr(sessionId))
        Return 0
    End Function

    Public Function onInviteTrying(callbackIndex As Integer, callbackObject As Integer, sessionId As Integer) As Integer Implements PortSIP.SIPCallbackEvents.onInviteTrying
        PostConnection(CStr(sessionId), "DIALING")
        Return 0
    End Function

    Public Function onInviteSessionProgress(callbackIndex As Integer, callbackObject As Integer, sessionId As Integer, audioCodecNames As String, videoCodecNames As String, existsEarlyMedia As Boolean, existsAudio As Boolean, existsVideo As Boolean) As Integer Implements PortSIP.SIPCallbackEvents.onInviteSessionProgress
        PostConnection(CStr(sessionId), "RINGBACK")
        ' Early media brings the far end's own tone.
        If Not existsEarlyMedia Then PlayRingback(CStr(sessionId))
        Return 0
    End Function

    ''' <summary>
    ''' Unlike onInviteSessionProgress, this plays local ringback whether or not early media was
    ''' present.
    ''' </summary>
    Public Function onInviteRinging(callbackIndex As Integer, callbackObject As Integer, sessionId As Integer, statusText As String, statusCode As Integer) As Integer Implements PortSIP.SIPCallbackEvents.onInviteRinging
        PostConnection(CStr(sessionId), "RINGBACK")
        PlayRingback(CStr(sessionId))
        Return 0
    End Function

    ''' <summary>
    ''' onInviteAnswered and onInviteConnected both call Connected, so Connected can run twice for
    ''' one call.
    ''' </summary>
    Public Function onInviteAnswered(callbackIndex As Integer, callbackObject As Integer, sessionId As Integer, callerDisplayName As String, caller As String, calleeDisplayName As String, callee As String, audioCodecNames As String, videoCodecNames As String, existsAudio As Boolean, existsVideo As Boolean) As Integer Implements PortSIP.SIPCallbackEvents.onInviteAnswered
        Connected(sessionId)
        Return 0
    End Function

    Public Function onInviteConnected(callbackIndex As Integer, callbackObject As Integer, sessionId As Integer) As Integer Implements PortSIP.SIPCallbackEvents.onInviteConnected
        Connected(sessionId)
        Return 0
    End Function

    ''' <summary>A call is up; a managed transfer waiting for this consultation call completes now.</summary>
    Private Sub Connected(sessionId As Integer)
        ' The transfer only goes ahead when this session is the stored consultation call and a
        ' destination was recorded. Any other session is simply reported as connected.
        If CStr(sessionId) = m_TransferConsultId AndAlso Len(m_TransferDest) > 0 Then
            Dim sHeld As String = m_TransferHeldId, sDest As String = m_TransferDest
            ' The transfer fields are cleared before the refer is sent. If Connected runs a second
            ' time for the same session, it then just posts CONNECTED and does not send a second
            ' refer.
            m_TransferConsultId = "" : m_TransferDest = ""
            ' The held call is referred to the destination, with the answered consultation session
            ' used as the replacing call. Val turns the stored id text back into a number.
            m_sdkLib.attendedRefer(Val(sHeld), sessionId, sDest)
            Exit Sub
        End If
        ' A consultation call that starts a transfer returns above without posting CONNECTED for
        ' that first call.
        PostConnection(CStr(sessionId), "CONNECTED")
    End Sub

    Public Function onInviteUpdated(callbackIndex As Integer, callbackObject As Integer, sessionId As Integer, audioCodecNames As String, videoCodecNames As String, existsAudio As Boolean, existsVideo As Boolean) As Integer Implements PortSIP.SIPCallbackEvents.onInviteUpdated
        Return 0
    End Function

    Public Function onInviteBeginingForward(callbackIndex As Integer, callbackObject As Integer, forwardTo As String) As Integer Implements PortSIP.SIPCallbackEvents.onInviteBeginingForward
        AppendLog("Forwarded to " & forwardTo)
        Return 0
    End Function

    Public Function onInviteClosed(callbackIndex As Integer, callbackObject As Integer, sessionId As Integer) As Integer Implements PortSIP.SIPCallbackEvents.onInviteClosed
        PostConnection(CStr(sessionId), "CLEARED")
        Return 0
    End Function

    Public Function onInviteFailure(callbackIndex As Integer, callbackObject As Integer, sessionId As Integer, reason As String, code As Integer) As Integer Implements PortSIP.SIPCallbackEvents.onInviteFailure
        AppendLog("Call " & sessionId & ": " & code & " " & reason)
        ' The transfer state is dropped and the held party is taken off hold, so a failed
        ' consultation does not leave that party parked.
        If CStr(sessionId) = m_TransferConsultId Then
            ' The consultation of a managed transfer failed: the held party comes back.
            m_TransferConsultId = "" : m_TransferDest = ""
            Unhold(m_TransferHeldId)
        End If
        ' SIP codes 486 (Busy Here) and 600 (Busy Everywhere) play the busy tone. Other failures
        ' are only cleared.
        If code = 486 Or code = 600 Then PlayBusy(CStr(sessionId))
        PostConnection(CStr(sessionId), "CLEARED")
        Return 0
    End Function

    Public Function onReceivedRefer(callbackIndex As Integer, callbackObject As Integer, sessionId As Integer, referId As Integer, [to] As String, [from] As String, referSipMessage As String) As Integer Implements PortSIP.SIPCallbackEvents.onReceivedRefer
        Return 0
    End Function

    ''' <summary>
    ''' The SIP peer accepted a blind transfer, so this leg is treated as finished.
    ''' </summary>
    Public Function onReferAccepted(callbackIndex As Integer, callbackObject As Integer, sessionId As Integer) As Integer Implements PortSIP.SIPCallbackEvents.onReferAccepted
        AppendLog("Transferred " & sessionId)
        PostConnection(CStr(sessionId), "CLEARED")
        Return 0
    End Function

    Public Function onReferRejected(callbackIndex As Integer, callbackObject As Integer, sessionId As Integer, reason As String, code As Integer) As Integer Implements PortSIP.SIPCallbackEvents.onReferRejected
        PostEventError(QT("Transfer failed") & ": " & code & " " & reason)
        ' The session that could not be transferred is taken off hold again, so the user gets the
        ' call back.
        Unhold(CStr(sessionId))
        Return 0
    End Function

    ''' <summary>
    ''' An attended transfer completed, so this session is cleared just as for an accepted refer.
    ''' </summary>
    Public Function onACTVTransferSuccess(callbackIndex As Integer, callbackObject As Integer, sessionId As Integer) As Integer Implements PortSIP.SIPCallbackEvents.onACTVTransferSuccess
        PostConnection(CStr(sessionId), "CLEARED")
        Return 0
    End Function

    Public Function onACTVTransferFailure(callbackIndex As Integer, callbackObject As Integer, sessionId As Integer, reason As String, code As Integer) As Integer Implements PortSIP.SIPCallbackEvents.onACTVTransferFailure
        PostEventError(QT("Transfer failed") & ": " & code & " " & reason)
        Return 0
    End Function

    Public Function onReceivedSignaling(callbackIndex As Integer, callbackObject As Integer, sessionId As Integer, signaling As StringBuilder) As Integer Implements PortSIP.SIPCallbackEvents.onReceivedSignaling
        ' Only the most recent message is kept. GetHeaderValue reads headers from it, so header
        ' lookups always refer to the last signalling received.
        m_LastSignalling = signaling.ToString
        AddSipLog("Received", m_LastSignalling)
        Return 0
    End Function

    Public Function onRecvDtmfTone(callbackIndex As Integer, callbackObject As Integer, sessionId As Integer, tone As Integer) As Integer Implements PortSIP.SIPCallbackEvents.onRecvDtmfTone
        Return 0
    End Function

    Public Function onRecvOptions(callbackIndex As Integer, callbackObject As Integer, optionsMessage As StringBuilder) As Integer Implements PortSIP.SIPCallbackEvents.onRecvOptions
        Return 0
    End Function

    Public Function onRecvInfo(callbackIndex As Integer, callbackObject As Integer, infoMessage As StringBuilder) As Integer Implements PortSIP.SIPCallbackEvents.onRecvInfo
        Return 0
    End Function

    Public Function onPresenceRecvSubscribe(callbackIndex As Integer, callbackObject As Integer, subscribeId As Integer, fromDisplayName As String, from As String, subject As String) As Integer Implements PortSIP.SIPCallbackEvents.onPresenceRecvSubscribe
        Return 0
    End Function

    Public Function onPresenceOnline(callbackIndex As Integer, callbackObject As Integer, fromDisplayName As String, from As String, stateText As String) As Integer Implements PortSIP.SIPCallbackEvents.onPresenceOnline
        PostPeer(from, fromDisplayName, "ONLINE")
        Return 0
    End Function

    Public Function onPresenceOffline(callbackIndex As Integer, callbackObject As Integer, fromDisplayName As String, from As String) As Integer Implements PortSIP.SIPCallbackEvents.onPresenceOffline
        PostPeer(from, fromDisplayName, "OFFLINE")
        Return 0
    End Function

    Private Sub PostPeer(sFrom As String, sName As String, sState As String)
        Dim xPeer As New dbPacket("Peer")
        ' Presence addresses come as full SIP URIs, and GetTel reduces them to the number, so
        ' "<sip:305@host>" becomes ShortName "305".
        xPeer.Value("ShortName") = GetTel(sFrom)
        xPeer.Value("Name") = sName
        xPeer.Value("State") = sState
        xPeer.Value("AccountId") = m_Id
        RaiseEvent PeerEvent(xPeer)
    End Sub

    Public Function onRecvMessage(callbackIndex As Integer, callbackObject As Integer, sessionId As Integer, mimeType As String, subMimeType As String, messageData() As Byte, messageDataLength As Integer) As Integer Implements PortSIP.SIPCallbackEvents.onRecvMessage
        Return 0
    End Function

    Public Function onRecvOutOfDialogMessage(callbackIndex As Integer, callbackObject As Integer, fromDisplayName As String, from As String, toDisplayName As String, [to] As String, mimeType As String, subMimeType As String, messageData() As Byte, messageDataLength As Integer) As Integer Implements PortSIP.SIPCallbackEvents.onRecvOutOfDialogMessage
        Return 0
    End Function

    Public Function onPlayAudioFileFinished(callbackIndex As Integer, callbackObject As Integer, sessionId As Integer, fileName As String) As Integer Implements PortSIP.SIPCallbackEvents.onPlayAudioFileFinished
        Return 0
    End Function

    Public Function onPlayVideoFileFinished(callbackIndex As Integer, callbackObject As Integer, sessionId As Integer) As Integer Implements PortSIP.SIPCallbackEvents.onPlayVideoFileFinished
        Return 0
    End Function

    Public Function onReceivedRtpPacket(callbackObject As IntPtr, sessionId As Integer, isAudio As Boolean, RTPPacket() As Byte, packetSize As Integer) As Integer Implements PortSIP.SIPCallbackEvents.onReceivedRtpPacket
        Return 0
    End Function

    Public Function onAudioRawCallback(callbackObject As IntPtr, sessionId As Integer, callbackType As Integer, data() As Byte, dataLength As Integer, samplingFreqHz As Integer) As Integer Implements PortSIP.SIPCallbackEvents.onAudioRawCallback
        Return 0
    End Function
#End Region

#Region "Helpers"
    ''' <summary>The number in a SIP address: "Ann" &lt;sip:201@pbx.example;user=phone&gt; gives 201.</summary>
    Private Function GetTel(ByVal sAddress As String) As String
        If sAddress Is Nothing Then Return Nothing
        ' Everything up to and including the first "<" is dropped, which removes a quoted display
        ' name.
        If InStr(sAddress, "<") > 0 Then sAddress = Mid(sAddress, InStr(sAddress, "<") + 1)
        ' The case-insensitive "sip:" test does not match "sips:", because the letter s comes
        ' before the colon, so each scheme is removed only by its own entry.
        For Each sScheme As String In {"sip:", "sips:", "tel:"}
            If InStr(1, sAddress, sScheme, CompareMethod.Text) > 0 Then sAddress = Mid(sAddress, InStr(1, sAddress, sScheme, CompareMethod.Text) + Len(sScheme))
        Next
        ' The address is cut at the first "@", then ";", then ">". For "tel:201;user=phone>", the
        ' scheme step gives "201;user=phone>", and the ";" cut gives "201".
        For Each sEnd As String In {"@", ";", ">"}
            If InStr(sAddress, sEnd) > 0 Then sAddress = Left(sAddress, InStr(sAddress, sEnd) - 1)
        Next
        ' A Nothing address returns Nothing. An address with no markers is only trimmed.
        Return Trim(sAddress)
    End Function

    ''' <summary>A party's name: the one signalled, else the wrapped PBX's name for the number.</summary>
    Private Function GetName(ByVal ConnId As String, ByVal sSide As String, ByVal sTel As String, ByVal sDisplayName As String) As String
        If Len(sDisplayName) > 0 Then Return sDisplayName
        ' Numbers are stored with an "n" prefix, so tel "201" looks up key "n201". An unknown
        ' number yields an empty string.
        Return m_Names.Value("n" & sTel, "")
    End Function

    ''' <summary>A header of the last SIP message received, e.g. "User-Agent".</summary>
    Private Function GetHeaderValue(ByVal sHeader As String) As String
        ' Appending "" turns a Nothing message into an empty string. Splitting on LF and then
        ' removing CR handles CRLF line endings.
        For Each sLine As String In Split(m_LastSignalling & "", vbLf)
            ' The header must begin the line and is followed by a colon. Mid skips the name and
            ' the colon, so "User-Agent: X1" returns "X1".
            If InStr(1, sLine, sHeader & ":", CompareMethod.Text) = 1 Then Return Trim(Replace(Mid(sLine, Len(sHeader) + 2), vbCr, ""))
        Next
        Return ""
    End Function

    ''' <summary>An HTTP GET with basic authentication whose XML answer becomes a packet.</summary>
    Private Function GetRequest(ByVal sUrl As String, ByVal sUser As String, ByVal sPassword As String) As dbPacket
        Try
            Using oClient As New Net.WebClient
                ' Basic authentication sends "user:password" as UTF-8 and then Base64, set by hand
                ' on the request rather than through WebClient credentials.
                oClient.Headers(Net.HttpRequestHeader.Authorization) = "Basic " & Convert.ToBase64String(Encoding.UTF8.GetBytes(sUser & ":" & sPassword))
                Return UCDatabase.StringToPacket(oClient.DownloadString(sUrl))
            End Using
        Catch ex As Exception
            AppendLog("Error: " & ex.Message & " (" & sUrl & ")")
            ' Any error, whether network, HTTP status or parse failure, is logged with the URL and
            ' returns a new packet instead of throwing. AutoProvision checks Valid on the result.
            Return New dbPacket
        End Try
    End Function

    ''' <summary>Asks the licensing service for the licence this account needs (the service URL is the LicensingUrl setting).</summary>
    Friend Function ServiceCheck() As dbResult
        ' WebClient.UploadValues posts these pairs as an HTML form. UserId and PartnerId are left
        ' out when their source is empty or missing.
        Dim myData As New Specialized.NameValueCollection
        If Len(m_Config.Value("Username")) > 0 Then myData.Add("UserId", m_Config.Value("Username"))
        myData.Add("License", m_Config.Value("LicenseRequired", "NONE"))
        If m_Branding2 IsNot Nothing Then myData.Add("PartnerId", m_Branding2.GetText("PartnerId", ""))
        myData.Add("Server", m_Config.Value("Server"))
        myData.Add("LocationCountry", m_Config.Value("LocationCountry"))
        myData.Add("LocationArea", m_Config.Value("LocationArea"))
        ' The serial is read from the application's registry key and defaults to an empty string
        ' when the value is absent.
        myData.Add("Serial", My.Computer.Registry.GetValue(RegistryKey(), "Serial", ""))
        myData.Add("Version", My.Application.Info.Version.ToString)
        Dim oPacket As dbPacket
        Try
            Using oClient As New Net.WebClient
                ' The response bytes are decoded as UTF-8 and parsed into a packet. Any exception,
                ' including a bad LicensingUrl, ends up in the TIMEOUT result below.
                oPacket = UCDatabase.StringToPacket(Encoding.UTF8.GetString(oClient.UploadValues(My.Settings.LicensingUrl, myData)))
            End Using
        Catch ex As Exception
            ' The result codes separate the cases: TIMEOUT when the service cannot be reached,
            ' UNDERLYING for an unreadable answer, and NOPERMISSION when the service reports an
            ' error.
            Return New dbResult("FAILURE", "TIMEOUT", QT("<1> can't connect to the server. Please check your internet connection. If your connection is fine, please contact your maintainer.", False, ApplicationName(), ""))
        End Try
        If oPacket Is Nothing OrElse Not oPacket.Valid Then Return New dbResult("FAILURE", "UNDERLYING", QT("Invalid answer from the licensing service"))
        If Len(oPacket.Value("Errors\Error")) > 0 Then
            Dim sLicense As String = m_Config.Value("LicenseRequired", "NONE")
            oPacket.Value("ErrorCode") = "NOPERMISSION"
            ' The licence name is shown through the branding label "LICENSE-" plus its code, so
            ' LicenseRequired "PRO" displays the branding text for "LICENSE-PRO", or "PRO" when
            ' there is no branding.
            oPacket.Value("Description") = oPacket.Value("Errors\Error") & " (" & If(m_Branding2 Is Nothing, sLicense, m_Branding2.GetText("LICENSE-" & sLicense, sLicense)) & ")"
            Return New dbResult("FAILURE", oPacket)
        End If
        Return New dbResult("SUCCESS", oPacket)
    End Function

    ''' <summary>Appends a Device packet with the ProductName of each recording (bIn) or playout device of the SDK, named as InitAudio matches them.</summary>
    Private Sub AddAudioDevices(ByVal xType As dbPacket, ByVal bIn As Boolean)
        If m_sdkLib Is Nothing Then Exit Sub
        ' The upper bound is count minus one, so a device count of zero runs no iterations and
        ' appends nothing.
        For i As Integer = 0 To If(bIn, m_sdkLib.getNumOfRecordingDevices, m_sdkLib.getNumOfPlayoutDevices) - 1
            Dim sName As New StringBuilder(256)
            If If(bIn, m_sdkLib.getRecordingDeviceName(i, sName, 256), m_sdkLib.getPlayoutDeviceName(i, sName, 256)) = 0 Then
                ' The names go through NiceDevice, the same way InitAudio strips them before
                ' matching, so a name picked from this list matches the configured speaker or
                ' microphone setting.
                xType.Append(New dbPacket("Device")).Value("ProductName") = NiceDevice(sName.ToString)
            End If
        Next
    End Sub

    Public Function DoAction1Custom(ByVal sAction As String, ByVal sContactId As String, ByVal xValues As dbPacket) As dbResult
        'Callback for Application-specific changes
        Return New dbResult("FAILURE", "COMMANDNOTSUPPORTED")
    End Function
#End Region

#Region "Wrapped device and headset events"
    Private Sub m_DevUc_DeviceEvent(ByVal Packet As dbPacket) Handles m_DevUc.DeviceEvent
        ' Device events are passed through RaiseDeviceEvent, while peer and pending events below
        ' are raised directly unchanged.
        RaiseDeviceEvent(Packet)
    End Sub

    Private Sub m_DevUc_PeerEvent(ByVal Packet As dbPacket) Handles m_DevUc.PeerEvent
        RaiseEvent PeerEvent(Packet)
    End Sub

    Private Sub m_DevUc_PendingEvent(ByVal Result As dbResult) Handles m_DevUc.PendingEvent
        RaiseEvent PendingEvent(Result)
    End Sub

    ''' <summary>
    ''' This handler runs on the watcher's thread, not the UI thread, and calls InitAudio again so
    ''' the SDK and ring players follow the new device set.
    ''' </summary>
    Private Sub m_MediaConnectWatcher_EventArrived(sender As Object, e As System.Management.EventArrivedEventArgs) Handles m_MediaConnectWatcher.EventArrived
        ' A headset was plugged in or out: choose the devices again.
        InitAudio()
    End Sub
#End Region

#Region "Contacts (IList, IEdit, IDeviceTelephony)"
    ''' <summary>
    ''' Contact operations are served from local storage, never from the SIP server.
    ''' </summary>
    Public Function Search(sType As String, Filter As dbPacket) As dbResult Implements UCClientUI.IList.Search
        Return SearchLocal(sType, Filter)
    End Function

    Public Function Save(sType As String, sEntityId As String, xValues As dbPacket) As dbResult Implements UCClientUI.IEdit.Save
        Return SaveLocal(sType, sEntityId, xValues)
    End Function

    Public Function Delete(sType As String, sEntityId As String) As dbResult Implements UCClientUI.IList.Delete
        Return DeleteLocal(sType, sEntityId)
    End Function

    Public Function GetContactData(sType As String, sId As String) As dbResult Implements IDeviceTelephony.GetContactData
        Return GetLocalContactData(sType, sId)
    End Function

    Public Function DoAction(sAction As String, sContactId As String, Optional xValues As dbPacket = Nothing) As dbResult
        Return DoAction1(sAction, sContactId, xValues)
    End Function
#End Region

#Region "IDevice members the softphone does not offer"
    Public Function Configure(Config As dbPacket) As dbResult Implements IDevice.Configure
        Return New dbResult("FAILURE", "COMMANDNOTSUPPORTED")
    End Function

    ''' <summary>Sends digits on a call as RFC 2833 tones.</summary>
    Public Function SendDTMF(ConnectionId As String, DTMF As String) As dbResult Implements IDevice.SendDTMF
        ' Digits are sent only on a connection found in the Connected state. Otherwise NOENTITY is
        ' returned before anything is sent.
        If GetConnection(ConnectionId, "Connected") Is Nothing Then Return New dbResult("FAILURE", "NOENTITY")
        For Each c As Char In DTMF
            ' The position in the string gives the RFC 2833 event code: "0" to "9" map to 0 to 9,
            ' "*" to 10, "#" to 11 and "A" to "D" to 12 to 15. Any other character gives -1 and is
            ' skipped.
            Dim iCode As Integer = InStr("0123456789*#ABCD", UCase(c)) - 1
            If iCode < 0 Then Continue For
            Dim nRV As Integer = m_sdkLib.sendDtmf(Val(ConnectionId), PortSIP.DTMF_METHOD.DTMF_RFC2833, iCode, 160, True)
            ' The first SDK error stops the loop and returns its code, and the digits before it
            ' have already been sent.
            If nRV <> 0 Then Return New dbResult("FAILURE", "UNDERLYING", nRV.ToString)
        Next
        Return New dbResult("SUCCESS")
    End Function

    Public Function TransferVM(ConnectionId As String, Number As String) As dbResult Implements IDevice.TransferVM
        Return New dbResult("FAILURE", "COMMANDNOTSUPPORTED")
    End Function

    Public Function RecordStart(ConnectionId As String, Filename As String) As dbResult Implements IDevice.RecordStart
        Return New dbResult("FAILURE", "COMMANDNOTSUPPORTED")
    End Function

    Public Function RecordStop(ConnectionId As String) As dbResult Implements IDevice.RecordStop
        Return New dbResult("FAILURE", "COMMANDNOTSUPPORTED")
    End Function

    Public Function RecordSuspend(ConnectionId As String) As dbResult Implements IDevice.RecordSuspend
        Return New dbResult("FAILURE", "COMMANDNOTSUPPORTED")
    End Function

    Public Function RecordResume(ConnectionId As String) As dbResult Implements IDevice.RecordResume
        Return New dbResult("FAILURE", "COMMANDNOTSUPPORTED")
    End Function

    Public Function GetActions(oEntity As dbPacket, sEntityType As String) As dbPacket Implements IDevice.GetActions
        ' This returns Nothing rather than an empty packet, so callers must handle a missing
        ' actions list.
        Return Nothing
    End Function

    Public Function ValidateDestination(sDestination As String, bStyleOnly As Boolean) As ValidationResult Implements IDevice.ValidateDestination
        If Len(sDestination) = 0 Then Return ValidationResult.Invalid
        ' Only digits are counted, so "2-0-1" counts as three and is treated as a short number.
        If Len(DigitsOnly(sDestination, False)) <= m_MaxExtLength Then Return ValidationResult.ShortNumber
        Return ValidationResult.Phone
    End Function

    Public Function BeginVideo(ConnectionId As String) As dbResult Implements IDeviceVideo.BeginVideo
        Return New dbResult("FAILURE", "COMMANDNOTSUPPORTED")
    End Function

    Public Function EndVideo(ConnectionId As String) As dbResult Implements IDeviceVideo.EndVideo
        Return New dbResult("FAILURE", "COMMANDNOTSUPPORTED")
    End Function
#End Region

End Class
