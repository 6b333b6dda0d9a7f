' Brings up the SIP softphone line: Load gates startup on a licence check, and LoadLine then
' builds the telephony state. LoadLine can first load a wrapped PBX or equipment device to supply
' server, proxy, location and trunk settings. It then reads the configuration, starts a watcher
' for audio endpoint changes, picks the source IP, and creates, configures and registers the
' PortSIP engine. Finally it derives the dialing rules from the location packet. The class keeps
' its state in shared m_ fields, and m_Ready and m_ConfigChanged decide whether a later Load
' reloads or returns early.
Imports UCClient.Interfaces
Imports System.Net.Mail
Imports System.Threading
Imports UCClient
Imports UCClientUI
Imports System.Net.NetworkInformation
Imports System.Management

Partial Public Class Device
    Implements IDeviceTelephony
    Implements IDeviceMessaging
    Implements IDevicePeers
    Implements IDeviceContacts
    Implements IDeviceVideo
    Implements PortSIP.SIPCallbackEvents
    Implements IDevice

    ''' <summary>
    ''' Wrapped device that LoadLine creates only when m_PbxSip is non-empty; it is declared
    ''' WithEvents so this class can handle its events.
    ''' </summary>
    Private WithEvents m_DevUc As IDeviceAll

    Public Function Load() As dbResult Implements IDevice.Load
        ' The handler sits above StartLoad and is jumped over; on any runtime error it records
        ' Err.Description in m_Error, logs it, and resumes at the next line, so loading carries on
        ' past failures.
        On Error GoTo ErrorHandler
        GoTo StartLoad
ErrorHandler:
        m_Error = Err.Description
        AppendLog(m_Error)
        Resume Next
StartLoad:
        DiagnosticsOutput("===Load")
        bFirstTimeAudio = True
        ' Equipment mode is chosen when the command line contains -sip (case-insensitive) and the
        ' Device branding text is DEVEQUIPMENT; a PbxSip value in m_Branding2 then overrides it,
        ' upper-cased, with the current value as its default.
        If InStr(Command, "-sip", CompareMethod.Text) > 0 AndAlso UCase(m_Branding.GetText("Device")) = "DEVEQUIPMENT" Then
            m_PbxSip = "EQUIPMENT"
        End If
        If m_Branding2 IsNot Nothing Then
            m_PbxSip = UCase(m_Branding2.GetText("PbxSip", m_PbxSip))
        End If
        ' An empty m_PbxSip means a standalone softphone, which must hold its own licence; the
        ' -licove switch skips both failure returns.
        If Len(m_PbxSip) = 0 Then
            If m_Branding2 IsNot Nothing Then
                m_Config.Value("LicenseRequired") = m_Branding2.GetText("SoftphoneLicense", "SOFTPHONE")
            End If
            Dim APIResult As dbResult = ServiceCheck()
            If InStr(Command, "-licove", CompareMethod.Text) <= 0 Then
                If APIResult.Success = False Then
                    PostEventError(APIResult.ErrorText)
                    PostStateEvent("FAILED")
                    Return APIResult
                End If
                ' A missing LicenseAllocated value is read as NONE, so only an explicitly
                ' allocated licence lets loading go on.
                If APIResult.Value("LicenseAllocated", "NONE") = "NONE" Then
                    PostEventError(QT("No license"))
                    PostStateEvent("FAILED")
                    Return New dbResult("FAILURE", "NOPERMISSION", QT("No license"))
                End If
            End If
        End If
        Return LoadLine()
    End Function

    ''' <summary>What Load does once the licence check has passed: the wrapped PBX, the SIP engine and the registration.</summary>
    Friend Function LoadLine() As dbResult
        On Error GoTo ErrorHandler
        GoTo StartLoad
ErrorHandler:
        m_Error = Err.Description
        AppendLog(m_Error)
        Resume Next
StartLoad:

        ' An already loaded line with unchanged config returns success without touching the
        ' engine; otherwise a loaded line is unloaded before it is rebuilt.
        If m_ConfigChanged = False And m_Ready Then Return New dbResult("SUCCESS")
        If m_Ready Then Unload()

        gUserAgent = ""
        m_ErrorShown = False
        m_Error = ""
        m_ConfigChanged = False
        m_Log = New dbPacket("Log")
        m_Started.Reset()
        ThreadPool.QueueUserWorkItem(AddressOf KeepAliveTimer)
        If Len(m_PbxSip) > 0 Then
            If m_PbxSip = "EQUIPMENT" Then
                m_DevUc = AccountManagementGlobal.CreateDevice("devEquipment.dll", "devEquipment.Device")
                m_DevUc.SetProperty("Branding", m_Branding)
                m_DevUc.SetProperty("Branding2", m_Branding2)
            Else
                m_DevUc = AccountManagementGlobal.CreateDevice("devUC.dll", "devUC.Device")
            End If
            m_Config.Value("PbxSip") = m_PbxSip
            ' Initialize receives m_Config with PbxSip already set, and it runs before the session
            ' and this device are attached.
            m_DevUc.Initialize(m_Config)
            m_DevUc.SetProperty("Translation", m_Translate)
        End If
        If m_DevUc IsNot Nothing Then
            m_DevUc.SetProperty("Session", gSession)
            m_DevUc.SetProperty("TelephonyDevice", Me)

            Dim EquipmentResult As dbResult = m_DevUc.Load()
            If EquipmentResult.Success Then
                Dim LoadPacket As dbPacket = m_DevUc.GetPeers()
                ' Peer names are stored under "n" plus the short name, e.g. ShortName 201 becomes
                ' key n201.
                For Each ItemPacket As dbPacket In LoadPacket.SubPackets
                    m_Names.Value("n" & ItemPacket.Value("ShortName")) = ItemPacket.Value("Name")
                Next
            End If
            ' The server comes from the equipment domain, falling back to its IP when the domain
            ' is empty; Proxy2 is only defaulted to Proxy when no value is configured.
            m_Config.Value("Server") = m_DevUc.GetProperty("Equipment.Domain")
            If Len(m_Config.Value("Server")) = 0 Then
                m_Config.Value("Server") = m_DevUc.GetProperty("Equipment.IP")
            End If
            m_Config.Value("Proxy") = m_DevUc.GetProperty("Equipment.PublicIP")
            If Len(m_Config.Value("Proxy2")) = 0 Then m_Config.Value("Proxy2") = m_Config.Value("Proxy")
            m_Config.Value("LocationAreaId") = m_DevUc.GetProperty("Equipment.LocationId")
            m_Config.Value("TrunkAccess") = m_DevUc.GetProperty("Equipment.TrunkAccess")
            If EquipmentResult.Success Then
                If m_Branding2 IsNot Nothing Then
                    If m_Branding2.GetText("SoftphoneLicense") = "SOFTPHONE" Then
                        EquipmentResult = gSession.RequestResource("SOFTPHONE")
                    End If
                End If
            ElseIf EquipmentResult.Pending = True And m_PbxSip = "EQUIPMENT" Then
                EquipmentResult = m_DevUc.GetProperty("SoftphoneLicense")
            End If
            ' Only a result that is neither successful nor pending aborts, unless -licove is on
            ' the command line.
            If (EquipmentResult.Success = False And EquipmentResult.Pending = False) And InStr(Command, "-licove", CompareMethod.Text) = 0 Then
                PostEventError(EquipmentResult.ErrorText)
                PostStateEvent("FAILED")
                Return EquipmentResult
            End If
        End If
        FirstLoad()

        m_Server = m_Config.Value("Server", "")
        m_Proxy = m_Config.Value("Proxy")
        m_Proxy2 = m_Config.Value("Proxy2")
        m_Extension = m_Config.Value("Device")
        m_User = m_Config.Value("Username", m_Extension)
        ' The stored password is passed through DecodeText before use; missing Server or User
        ' after AutoProvision ends the load with MISSINGPARAMETER.
        m_Password = DecodeText(m_Config.Value("Password"))
        AppendLog("Loading")
        m_Display = m_Config.Value("Display", m_Extension)
        Dim APIResult2 As dbResult = AutoProvision()
        If APIResult2.Success = False Then Return APIResult2
        If Len(m_Server) = 0 Then Return New dbResult("FAILURE", "MISSINGPARAMETER")
        If Len(m_User) = 0 Then Return New dbResult("FAILURE", "MISSINGPARAMETER")

        AppendLog("Server: " & m_Server)
        AppendLog("User: " & m_User)

        m_LocalData.Value("ShortName") = m_Extension

        m_TrunkAccess = m_Config.Value("TrunkAccess", m_Config.Value("Server2"))
        ' Per-user audio settings take priority over the general config for each media device
        ' name.
        m_MicrophoneName = m_AudioConfig.Value("Microphone", m_Config.Value("Microphone"))
        m_SpeakerName = m_AudioConfig.Value("Speaker", m_Config.Value("Speaker"))
        m_CameraName = m_AudioConfig.Value("Camera", m_Config.Value("Camera"))
        m_RingerName = m_AudioConfig.Value("Ringer", m_Config.Value("Ringer"))

        m_MaxExtLength = m_Config.Value("MaxExtLength", m_MaxExtLength)

        Dim query As New ManagementObjectSearcher("SELECT * FROM __InstanceOperationEvent")
        Dim data As ManagementObjectCollection = query.Get()

        m_MediaConnectWatcher = New ManagementEventWatcher
        ' Mono's watcher throws from its finalizer, which would end the host process.
        GC.SuppressFinalize(m_MediaConnectWatcher)
        ' Polls every second for Win32_PnPEntity instances of class AudioEndpoint being created,
        ' deleted or modified.
        m_MediaConnectWatcher.Query = New WqlEventQuery("SELECT * FROM __InstanceOperationEvent WITHIN 1 " &
                " WHERE TargetInstance ISA 'Win32_PnPEntity' and TargetInstance.PNPClass = 'AudioEndpoint'")
        m_MediaConnectWatcher.Start()

        Dim NetworkCard As String = UCase(m_AudioConfig.Value("NetworkCard"))
        m_SourceIP = m_Config.Value("SourceIP")
        ' The adapter name is matched case-insensitively; the search stops at the first match, and
        ' the last IPv4 address listed on that adapter wins.
        If Len(NetworkCard) > 0 Then
            For Each adapter As NetworkInterface In NetworkInterface.GetAllNetworkInterfaces()
                If UCase(adapter.Name) = NetworkCard Then
                    For Each uniIpAddress As UnicastIPAddressInformation In adapter.GetIPProperties().UnicastAddresses
                        If uniIpAddress.Address.AddressFamily = System.Net.Sockets.AddressFamily.InterNetwork Then m_SourceIP = uniIpAddress.Address.ToString()
                    Next
                    Exit For
                End If
            Next
        End If

        ' With no configured or discovered address the engine gets the wildcard 0.0.0.0.
        If Len(m_SourceIP) = 0 Then m_SourceIP = "0.0.0.0"
        AppendLog("NIC: " & m_SourceIP)
        DiagnosticsOutput("===CreatePhone")
        m_CurrentCall = 1
        m_sdkLib = New devSip.PortSIP.PortSIPLib(0, 0, Me)
        m_sdkLib.createCallbackHandlers()
        ' If init fails only the callback handlers are released; later failures must also
        ' uninitialize, in reverse order of setup.
        Dim res As PortSIP.PortSIP_Errors.PortSIP_Error = m_sdkLib.initialize(PortSIP.TRANSPORT_TYPE.TRANSPORT_UDP, PortSIP.PORTSIP_LOG_LEVEL.PORTSIP_LOG_ERROR, My.Computer.FileSystem.SpecialDirectories.Temp, MAX_LINES, "SIP Softphone", 0, 0)

        If res <> PortSIP.PortSIP_Errors.NO_ERROR Then
            m_sdkLib.releaseCallbackHandlers()
            Return New dbResult("FAILURE", "UNDERLYING", "Init: " & res.ToString)
        End If

        InitAudio()

        If Len(m_Proxy) = 0 Then m_Proxy = m_Server
        ' A host:port value is split, e.g. host:5070 gives port 5070 and host; without a colon the
        ' port field keeps its previous value.
        If InStr(m_Proxy, ":") > 0 Then
            m_ProxyPort = Val(Mid(m_Proxy, InStr(m_Proxy & ":", ":") + 1))
            m_Proxy = Left(m_Proxy, InStr(m_Proxy & ":", ":") - 1)
        End If
        If Len(m_Proxy2) = 0 Then
            m_Proxy2 = m_Proxy
        End If
        If InStr(m_Proxy2, ":") > 0 Then
            m_ProxyPort2 = Val(Mid(m_Proxy2, InStr(m_Proxy2 & ":", ":") + 1))
            m_Proxy2 = Left(m_Proxy2, InStr(m_Proxy2 & ":", ":") - 1)
        End If

        ' m_IPSel alternates between 0 and 1 on each full load, so successive loads register
        ' through Proxy2 and then Proxy. The local port is random in 5000 to 5999.
        m_IPSel = m_IPSel + 1
        If m_IPSel >= 2 Then m_IPSel = 0
        If m_IPSel = 0 Then
            res = m_sdkLib.setUser(m_Extension, m_Display, m_User, m_Password, m_SourceIP, Int(Rnd() * 1000) + 5000, m_Server, m_Proxy2, m_ProxyPort2, "", 0, "", 0)
        Else
            res = m_sdkLib.setUser(m_Extension, m_Display, m_User, m_Password, m_SourceIP, Int(Rnd() * 1000) + 5000, m_Server, m_Proxy, m_ProxyPort, "", 0, "", 0)
        End If
        If res <> PortSIP.PortSIP_Errors.NO_ERROR Then
            m_sdkLib.unInitialize()
            m_sdkLib.releaseCallbackHandlers()
            Return New dbResult("FAILURE", "UNDERLYING", "User: " & res.ToString)
        End If

        m_sdkLib.setSrtpPolicy(devSip.PortSIP.SRTP_POLICY.SRTP_POLICY_NONE)

        Dim code = "YOUR_PORTSIP_LICENSE_KEY"
        res = m_sdkLib.setLicenseKey(code)

        ' Only the sign of Echo (default 250) and AGC (default 30) matters here: any positive
        ' value turns on the engine's default mode.
        If m_AudioConfig.Value("Echo", 250) > 0 Then
            m_sdkLib.enableAEC(devSip.PortSIP.EC_MODES.EC_DEFAULT)
        Else
            m_sdkLib.enableAEC(devSip.PortSIP.EC_MODES.EC_NONE)
        End If
        m_sdkLib.enableVAD(False)
        m_sdkLib.enableCNG(False)
        If m_AudioConfig.Value("AGC", 30) > 0 Then
            m_sdkLib.enableAGC(devSip.PortSIP.AGC_MODES.AGC_DEFAULT)
        Else
            m_sdkLib.enableAGC(devSip.PortSIP.AGC_MODES.AGC_NONE)
        End If
        m_sdkLib.enableReliableProvisional(False)
        m_sdkLib.enableCallbackSendingSignaling(True)
        res = m_sdkLib.registerServer(120, 0)
        If res <> PortSIP.PortSIP_Errors.NO_ERROR Then
            m_sdkLib.unInitialize()
            m_sdkLib.releaseCallbackHandlers()
            Return New dbResult("FAILURE", "UNDERLYING", "Register: " & res.ToString)
        End If

        AppendLog("Loading areas")
        ' Val gives 0 for a missing or non-numeric area, and area 12 selects sub-packet Loc12.
        m_LocationId = Val(m_Config.Value("LocationAreaId", m_Config.Value("Area")))
        Areas.AddLocation(m_LocationId)
        m_TrunkAccess = m_Config.Value("TrunkAccess", m_TrunkAccess)

        Dim LocationPacket As dbPacket = gLocations.SubPacket("Loc" & m_LocationId)
        m_Location = LocationPacket.Clone("Location")
        m_InternationalAccess = LocationPacket.Value("Country\InternationalAccess", "")
        m_StdAccess = LocationPacket.Value("Country\StdAccess", "")
        m_DialingRule = LocationPacket.Value("Area\DialingRule", "")
        m_OverlayCode = LocationPacket.Value("Area\OverlayCode", "")
        m_LocalAreas = LocationPacket.Value("Area\LocalAreas", "")
        ' Configured country and area codes override those of the location packet.
        m_CountryCode = m_Config.Value("LocationCountry", LocationPacket.Value("Country\Code"))
        m_AreaCode = m_Config.Value("LocationArea", LocationPacket.Value("Area\Code"))
        ' m_Ready is set only here, so any earlier return leaves the next Load doing a full
        ' rebuild.
        m_Ready = True

        AppendLog("Ready")
        Return New dbResult("SUCCESS")

        Return New dbResult("FAILURE", "NOSESSION", "Could not load SIP engine" & vbCrLf & m_Error)
    End Function


    ''' <summary>
    ''' Builds the HKCU path from the branded display name with spaces removed, e.g. a name of My
    ''' Phone gives HKEY_CURRENT_USER\Software\MyPhone. Errors are reported through DealError and
    ''' execution resumes.
    ''' </summary>
    Function RegistryKey() As String
        On Error GoTo ErrorHandler
        GoTo StartKey
ErrorHandler:
        DealError(Err.Description & " @ devEquipment.RegistryKey")
        Resume Next
StartKey:
        Dim RegKey As String = gAppDisplayName
        If m_Branding2 Is Nothing = False Then RegKey = m_Branding2.GetText("ApplicationDisplayName", RegKey)

        Return "HKEY_CURRENT_USER\Software\" & Replace(RegKey, " ", "")
    End Function
End Class
