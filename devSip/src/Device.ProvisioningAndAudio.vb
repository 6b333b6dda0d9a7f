' Provides the part of the SIP device that pulls account settings from a provisioning server,
' keeps the SIP engine alive and reloads it when it stops, picks audio devices and codecs, and
' unloads the engine. AutoProvision fills the m_Server, m_Proxy, m_Extension, m_Display, m_User
' and m_Password fields from two chained HTTP requests. KeepAliveTimer watches the m_Started
' handle and calls Unload and then Load when the handle is not set. InitAudio matches configured
' device names against what the SDK and NAudio report, using NiceDevice to strip index prefixes
' first.
#Region "References"
Imports System.Text
Imports System.Timers
Imports System.Xml
Imports System.Threading

Imports UCClient
Imports NAudio.Wave
Imports System.Management

Partial Public Class Device
    Implements UCClient.Interfaces.IDeviceTelephony
    Implements UCClient.Interfaces.IDeviceMessaging
    Implements UCClient.Interfaces.IDevicePeers
    Implements UCClient.Interfaces.IDeviceContacts
    Implements UCClient.Interfaces.IDeviceVideo
    Implements devSip.PortSIP.SIPCallbackEvents
    Implements UCClient.Interfaces.IDevice
#End Region
#Region "Variable Declarations"

#End Region
#Region "Provisioning"
#Enable Warning
    ''' <summary>
    ''' With no branding it succeeds without doing anything. Only the "DMS" method does any work;
    ''' any other method falls through to SUCCESS. Equipment branding makes "DMS" the default when
    ''' no method is configured.
    ''' </summary>
    Public Function AutoProvision() As dbResult
        On Error GoTo errorHandler
        If (m_Branding2 Is Nothing) Then
            Return New dbResult("SUCCESS")
        End If
        Dim bEquipmentBranding As Boolean = UCase(m_Branding2.GetText("Device", "")) = "DEVEQUIPMENT"
        Dim sProvisioningMethod As String = m_Branding2.GetText("ProvisioningMethod", IIf(bEquipmentBranding, "DMS", ""))
        Select Case sProvisioningMethod
            Case "DMS"
                Dim sUrl As String = m_Branding2.GetText("ProvisioningUrl", "")
                Dim sUser As String = ""
                Dim sPass As String = ""
                Dim bSoftphone As Boolean = False
                Dim Response As dbPacket
                Dim xAccessDevice As dbPacket
                ' A user name, or failing that a Username value, is required because it fills the
                ' {user} placeholder and is the login for the first request.
                If Len(m_Config.Value("User", m_Config.Value("Username"))) = 0 Then
                    Return New dbResult("FAILURE", "INVALIDUSER")
                End If
                If Len(sUrl) = 0 Then
                    sUrl = "{XSI}/com.broadsoft.xsi-actions/v2.0/user/{user}/profile/device"
                End If
                sUrl = Replace(Replace(sUrl, "{XSI}", m_Config.Value("XSI", "Http://" & m_Config.Value("IP")), 1, -1, CompareMethod.Text), "{user}", m_Config.Value("User", m_Config.Value("Username")), 1, -1, CompareMethod.Text)
                AppendLog("Provisioning", "")
                If UCase(Left(sUrl, 4)) <> "HTTP" Then
                    Return New dbResult("FAILURE", "NOTAVAILABLE")
                End If
                Response = GetRequest(sUrl, m_Config.Value("User", m_Config.Value("Username")), DecodeText(m_Config.Value("Password")))
                If Not Response.Valid Then
                    AppendLog("Provisioning failure", "")
                    Return New dbResult("FAILURE", "NOTAVAILABLE", "Provisioning failure")
                End If
                sUrl = ""
                ' Each listed access device is scanned. A "Business Communicator - PC" entry is
                ' kept only if no URL was taken yet, and it sets bSoftphone. The other two types
                ' always overwrite, so the last matching entry of those types wins.
                For Each xAccessDevice In Response.SubPackets("accessDevice")
                    Select Case xAccessDevice.Value("deviceType")
                        Case "Business Communicator - PC"
                            bSoftphone = True
                            If Len(sUrl) = 0 Then
                                gUserAgent = xAccessDevice.Value("deviceType")
                                sUrl = xAccessDevice.Value("deviceTypeUrl")
                                sUser = xAccessDevice.Value("deviceUserNamePassword\userName")
                                sPass = xAccessDevice.Value("deviceUserNamePassword\password")
                            End If
                        Case "Softphone"
                            gUserAgent = xAccessDevice.Value("deviceType")
                            sUrl = xAccessDevice.Value("deviceTypeUrl")
                            sUser = xAccessDevice.Value("deviceUserNamePassword\userName")
                            sPass = xAccessDevice.Value("deviceUserNamePassword\password")
                        Case "Galnotec Communicator - PC"
                            gUserAgent = xAccessDevice.Value("deviceType")
                            sUrl = xAccessDevice.Value("deviceTypeUrl")
                            sUser = xAccessDevice.Value("deviceUserNamePassword\userName")
                            sPass = xAccessDevice.Value("deviceUserNamePassword\password")
                    End Select
                Next
                If Len(sUrl) = 0 Then
                    Return New dbResult("FAILURE", "NOTAVAILABLE", "No device found")
                End If
                ' The second request uses the device's own credentials, not the user's, and
                ' appends "config.xml" directly to the device URL.
                Response = GetRequest(sUrl & "config.xml", sUser, sPass)
                If Not Response.Valid Then
                    Return New dbResult("FAILURE", "NOTAVAILABLE", "Could not get profile")
                End If
                If bSoftphone Then
                    ' Softphone profiles are read with absolute "\protocols\sip" paths. The proxy
                    ' falls back to the domain when the proxy element has no address attribute.
                    m_Server = Response.Value("\protocols\sip\domain")
                    m_Proxy = Response.SubPacket("\protocols\sip\proxy").Attribute("address", m_Server)
                    m_Extension = Response.Value("\protocols\sip\credentials\username")
                    m_Display = Response.Value("\protocols\sip\credentials\phone-number")
                    m_User = Response.Value("\protocols\sip\auth\auth401\default\username")
                    m_Password = Response.Value("\protocols\sip\auth\auth401\default\password")
                    ' A specific proxy host name is swapped for a fixed address and port.
                    If m_Proxy = "sbc.provider.example" Then
                        m_Proxy = "203.0.113.10:5060"
                    End If
                Else
                    m_Server = Response.Value("sip\domain")
                    ' For other devices the port comes from "\config\sip\proxy" and defaults to
                    ' 5060. For example, with no address attribute and domain D, the proxy becomes
                    ' "D:5060".
                    m_Proxy = Response.SubPacket("sip\proxy").Attribute("address", m_Server) & ":" & Response.SubPacket("\config\sip\proxy").Attribute("port", "5060")
                    m_Extension = Response.Value("sip\credentials\username")
                    m_Display = Response.Value("sip\credentials\phone-number")
                    m_User = Response.Value("sip\auth\auth401\default\username")
                    m_Password = Response.Value("sip\auth\auth401\default\password")
                    If m_Proxy = "sbc.provider.example:5060" Then
                        m_Proxy = "203.0.113.10:5060"
                    End If
                End If
        End Select
        Return New dbResult("SUCCESS")
' Any runtime error ends provisioning with the same NOTAVAILABLE failure that a failed first
' request returns.
errorHandler:
        DealError(Err.Description & " @ AutoProvision")
        Return New dbResult("FAILURE", "NOTAVAILABLE", "Provisioning failure")
    End Function
    ''' <summary>
    ''' m_TimerThread acts as an ownership token. A later call writes its own thread id, which ends
    ''' an earlier loop on its next pass. A loop ended that way does not reload.
    ''' </summary>
    Public Sub KeepAliveTimer(ByVal state As Object)
        On Error GoTo ErrorHandler
        Dim needToReload As Boolean = False

        ' * Need to give time for others to stop for a restart
        m_TimerThread = Threading.Thread.CurrentThread.ManagedThreadId
        ' The first wait allows up to 20 seconds for the engine to signal that it started. On
        ' timeout it clears ownership and forces a reload.
        If m_Started.WaitOne(20000) = False Then
            m_TimerThread = 0
            needToReload = True
        End If

        While m_TimerThread = Threading.Thread.CurrentThread.ManagedThreadId
            ' The 1 ms wait only polls the handle. Once the handle is no longer set, the loop
            ' stops and reloads.
            If m_Started.WaitOne(1) = False Then
                needToReload = True
                Exit While
            End If

            Thread.Sleep(15000)
        End While

        If needToReload Then
            Me.Unload()
            Me.Load()
        End If
        Exit Sub
ErrorHandler:
        DealError(Err.Description & " @ KeepAliveTimer")
        ' Resume Next continues at the statement after the one that failed, so the reload can
        ' still run after an error.
        Resume Next
    End Sub
#End Region
#Region "Unload"
    ''' <summary>
    ''' Devices are chosen by where the device name appears inside the configured name, and the
    ''' earliest nonzero position wins. For example, with the configured name "Speakers (USB
    ''' Headset)", a device named "USB Headset" scores 11 and one named "Speakers (USB Headset)"
    ''' scores 1, so the second is chosen.
    ''' </summary>
    Public Sub InitAudio()
        On Error GoTo errorHandler
        Dim num, nbrOfInCards, nbrOfOutCards, idxFoundIn, idxFoundOut, idxFrom As Integer
        Dim idxDeviceIn As Integer = -1
        Dim idxDeviceOut As Integer = -1
        Dim idxDeviceRing As Integer = -1
        Dim sAnswer As String = ""
        ' Static keeps the last announced headset across calls, so the notice appears only when
        ' the choice changes.
        Static sLastHeadSet As String = "x"

        Dim result As Integer
        '///////Settings For Audio////////

        nbrOfOutCards = m_sdkLib.getNumOfPlayoutDevices - 1
        nbrOfInCards = m_sdkLib.getNumOfRecordingDevices - 1

        For idxFrom = 0 To nbrOfOutCards
            Dim sPlayback As New StringBuilder(256)
            If m_sdkLib.getPlayoutDeviceName(idxFrom, sPlayback, 256) = 0 Then
                num = InStr(m_SpeakerName, NiceDevice(sPlayback.ToString), CompareMethod.Text)
                ' idxFoundIn holds the best position for playout devices here. idxDeviceOut keeps
                ' -1 when no name matches.
                If num <> 0 And (idxFoundIn = 0 Or num < idxFoundIn) Then
                    idxDeviceOut = idxFrom
                    idxFoundIn = num
                End If
            End If
        Next

        For idxFrom = 0 To nbrOfInCards
            Dim sRecording As New StringBuilder(256)
            If m_sdkLib.getRecordingDeviceName(idxFrom, sRecording, 256) = 0 Then
                num = InStr(m_MicrophoneName, NiceDevice(sRecording.ToString), CompareMethod.Text)
                If num <> 0 And (idxFoundOut = 0 Or num < idxFoundOut) Then
                    idxDeviceIn = idxFrom
                    idxFoundOut = num
                    sAnswer = sRecording.ToString()
                End If
            End If
        Next
        ' The first call after load stays silent, and so does a call where no recording device
        ' matched.
        If Not bFirstTimeAudio And idxFoundOut > 0 Then
            If sAnswer <> sLastHeadSet Then
                PostEventInfo(QT("New headset selected:") & " " & vbNewLine & sAnswer)
            End If
            sLastHeadSet = sAnswer
        End If

        ' The SDK gets both indexes together, including -1 for a side that had no match.
        result = m_sdkLib.setAudioDeviceId(idxDeviceIn, idxDeviceOut)

        ' * See how to set the ring device
        idxFoundOut = 0
        idxDeviceOut = -1
        For idxFrom = 0 To WaveOut.DeviceCount - 1
            Dim waveOutCapabilities As WaveOutCapabilities = WaveOut.GetCapabilities(idxFrom)
            num = InStr(m_SpeakerName, NiceDevice(waveOutCapabilities.ProductName), CompareMethod.Text)
            If num <> 0 And (idxFoundOut = 0 Or num < idxFoundOut) Then
                idxDeviceOut = idxFrom
                idxFoundOut = num
            End If
        Next

        idxFoundOut = 0
        For idxFrom = 0 To WaveOut.DeviceCount - 1
            Dim waveOutCapabilities As WaveOutCapabilities = WaveOut.GetCapabilities(idxFrom)
            ' Ringer names are matched without NiceDevice, so prefixes such as "2- " are not
            ' stripped here.
            num = InStr(m_RingerName, waveOutCapabilities.ProductName, CompareMethod.Text)
            If num <> 0 And (idxFoundOut = 0 Or num < idxFoundOut) Then
                idxDeviceRing = idxFrom
                idxFoundOut = num
            End If
        Next
        m_RingingOut.DeviceNumber = idxDeviceRing
        m_RingbackOut.DeviceNumber = idxDeviceOut

        ' The codec list is rebuilt from scratch on each call, adding the enabled codecs in this
        ' fixed order.
        m_sdkLib.clearAudioCodec()
        If IsTrue(m_AudioConfig.Value("CodecPCMU")) Then
            m_sdkLib.addAudioCodec(PortSIP.AUDIOCODEC_TYPE.AUDIOCODEC_PCMU)
        End If
        If IsTrue(m_AudioConfig.Value("CodecPCMA")) Then
            m_sdkLib.addAudioCodec(PortSIP.AUDIOCODEC_TYPE.AUDIOCODEC_PCMA)
        End If
        If IsTrue(m_AudioConfig.Value("CodecG729")) Then
            m_sdkLib.addAudioCodec(PortSIP.AUDIOCODEC_TYPE.AUDIOCODEC_G729)
        End If
        If IsTrue(m_AudioConfig.Value("CodecGSM")) Then
            m_sdkLib.addAudioCodec(PortSIP.AUDIOCODEC_TYPE.AUDIOCODEC_GSM)
        End If
        If IsTrue(m_AudioConfig.Value("CodecG722")) Then
            m_sdkLib.addAudioCodec(PortSIP.AUDIOCODEC_TYPE.AUDIOCODEC_G722)
        End If
        If IsTrue(m_AudioConfig.Value("CodecG723")) Then
            m_sdkLib.addAudioCodec(PortSIP.AUDIOCODEC_TYPE.AUDIOCODEC_G723)
        End If
        ' Cleared last, so later calls may announce headset changes.
        bFirstTimeAudio = False
        Exit Sub
errorHandler:
        m_Error = Err.Description
        AppendLog("Error: " & m_Error, "")
        Resume Next
    End Sub
    ''' <summary>
    ''' Numbered prefixes from "40- " down to "1- " are removed. Descending order matters: "12-
    ''' Headset" loses "12- " and becomes "Headset". In ascending order, the "2- " inside "12- "
    ''' would be removed first, leaving "1Headset".
    ''' </summary>
    Private Function NiceDevice(ByVal sName As String) As String
        On Error Resume Next
        Dim idx As Integer
        For idx = 40 To 1 Step -1
            If InStr(sName, "" & idx & "- ", CompareMethod.Binary) > 0 Then
                sName = Replace(sName, "" & idx & "- ", "")
            End If
        Next
        NiceDevice = sName
    End Function
    ''' <summary>
    ''' m_Ready is cleared first. The SDK is then unregistered, uninitialized and stripped of its
    ''' callback handlers, in that order. After that the media watcher is stopped and disposed and
    ''' the inner device is unloaded. Resume Next in the handler lets the remaining steps run after
    ''' a failure.
    ''' </summary>
    Public Function Unload() As dbResult Implements UCClient.Interfaces.IDevice.Unload
        On Error GoTo errorHandler
        AppendLog("Unloading", "")
        m_Ready = False
        DiagnosticsOutput("===Unload")
        If m_sdkLib IsNot Nothing Then
            m_sdkLib.unRegisterServer()
            m_sdkLib.unInitialize()
            m_sdkLib.releaseCallbackHandlers()
        End If
        If m_MediaConnectWatcher IsNot Nothing Then
            m_MediaConnectWatcher.Stop()
            m_MediaConnectWatcher.Dispose()
        End If
        If m_DevUc IsNot Nothing Then
            m_DevUc.Unload()
        End If
        AppendLog("Unloaded", "")
        ' The two-second pause runs before returning, which gives the released SDK time to settle
        ' before a following Load, as KeepAliveTimer does.
        Thread.Sleep(2000)
        Return New dbResult("SUCCESS")
errorHandler:
        m_Error = Err.Description
        AppendLog("Error: " & m_Error, "")
        Resume Next
    End Function

#End Region
#Region "Interface Implementations"
    ''' <summary>
    ''' The picture key is compared without regard to case. "ICON" converts the icon resource to a
    ''' bitmap, and any unknown key returns the PNG image.
    ''' </summary>
    Public Function GetPicture(ByVal sPicture As String, ByVal sState As String) As System.Drawing.Image
        On Error GoTo errorHandler
        Select Case UCase(sPicture)
            Case "ICON16"
                Return My.Resources.telephone16
            Case "ICON"
                Return My.Resources.telephone_ico.ToBitmap()
            Case Else
                Return My.Resources.telephone_png
        End Select
errorHandler:
        DealError(Err.Description & " @ GetPicture")
        Resume Next
    End Function
#End Region
#Region "Variables"
#End Region
End Class
