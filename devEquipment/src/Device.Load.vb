Imports System.Threading
Imports Microsoft.Win32.Registry
Imports UCClient
Imports UCClient.Interfaces

Partial Public Class Device
    Implements IDeviceAll
    Implements IDevice


    ''' <summary>
    ''' Returns SUCCESS at once when already loaded and the configuration is unchanged. Otherwise it
    ''' unloads, builds the configuration, creates or reuses the equipment, checks the license,
    ''' initializes and connects the equipment, then returns PENDING. Because of the error handler
    ''' at the end, a failing statement is logged and execution goes on at the next one, so Load
    ''' does not throw.
    ''' </summary>
    Public Function Load() As dbResult Implements IDeviceAll.Load
        On Error GoTo eh
        Dim sDevice As String
        Dim sLicensing As String
        Dim pReply As dbPacket
        Dim sError As String
        Dim sFile As String

        load = New dbResult("SUCCESS")
        If Not m_ConfigChanged And m_Ready Then
            Exit Function
        End If
        ' A reload unloads the previous session before the state is reset, so the old session is
        ' not left running.
        If m_Ready Then
            Unload()
        End If
        m_Ready = False
        m_Device = ""
        m_Error = ""
        m_ConfigChanged = False

        m_Log = New dbPacket("Log")
        ' When DirectoryResync is not configured, the current value stays. DirTimer_Tick later
        ' reads it as the tick count between directory refreshes.
        m_DirectoryResync = m_Config.Value("DirectoryResync", m_DirectoryResync)
        AppendLog("Loading", "")
        FirstLoad()
        If m_Config Is Nothing Then m_Config = New dbPacket
        sDevice = m_Config.Value("Equipment", Nothing)
        ' The T-suffixed equipment name is loaded as its base equipment, with Tls forced to "1".
        If UCase(sDevice) = "EQUBROADSOFT2T" Then
            sDevice = "EQUBROADSOFT2"
            m_Config.Value("Tls", Nothing) = "1"
        End If
        sFile = sDevice
        ' These command-line switches replace both the equipment name and the file to load,
        ' whatever the configuration says.
        If InStr(Command(), "-xsicti", CompareMethod.Text) > 0 Then sFile = "equBroadsoft2" : sDevice = sFile
        If InStr(Command(), "-xsihttp", CompareMethod.Text) > 0 Then sFile = "equBroadsoft3" : sDevice = sFile
        ' For these three equipment names, a user and password stored in gAdUser settings take the
        ' place of the configured ones.
        If UCase(sFile) = "EQUBROADSOFT" Or UCase(sFile) = "EQUBROADSOFT2" Or UCase(sFile) = "EQUBROADSOFT3" Then
            If gAdUser.HasValue("Settings\Machine.Devices.MainDevice.User") Then
                m_Config.Value("User", Nothing) = gAdUser.Value("Settings\Machine.Devices.MainDevice.User", Nothing)
            End If
            If gAdUser.HasValue("Settings\Machine.Devices.MainDevice.Password") Then
                m_Config.Value("Password", Nothing) = gAdUser.Value("Settings\Machine.Devices.MainDevice.Password", Nothing)
            End If
        End If
        ' With -devicesource, up to three fixed paths are tried in turn. Mid(sDevice, 4) drops the
        ' first three characters, so "equAbc" gives "equAbc" and "equTapiAbc" folder names.
        If InStr(Command(), "-devicesource", CompareMethod.Text) Then
            sFile = "c:\source\suite.25\Equipments\" & sFile & "\bin\" & sFile & ".dll"
            If Not Common.Exist(sFile) Then
                sFile = "c:\source\suite.25\Equipments\TapiPBXs\equ" & Mid(sDevice, 4) & "\bin\" & sDevice & ".dll"
            End If
            If Not Common.Exist(sFile) Then
                sFile = "c:\source\suite.25\Equipments\TapiPBXs\equTapi" & Mid(sDevice, 4) & "\bin\" & sDevice & ".dll"
            End If
        Else
            ' A bare name resolves to a DLL beside the application, so "equAbc" becomes "<app
            ' dir>\equAbc.dll". A name that contains a backslash is used as given.
            If InStr(sFile, "\") = 0 Then
                sFile = My.Application.Info.DirectoryPath & "\" & sFile & ".dll"
            End If
        End If

        ' An equipment object from an earlier load is reused, and only a missing one is created.
        If m_Equipment Is Nothing Then
            m_Equipment = CreateNetObjectFrom(sFile, sDevice & ".Equipment")
        End If
        If m_Equipment Is Nothing Then
            PostEventError("Could not create equipment: " & sDevice)
            Load = New dbResult("FAILURE", "NOSESSION")
            Exit Function
        End If
        m_Config.Value("FirstParty", Nothing) = "1"
        ' Branding values overwrite the configuration. Only Tls keeps its current value as the
        ' default; the other text values default to "".
        If Not (m_Branding2 Is Nothing) Then
            m_Config.Value("Ssl", Nothing) = m_Branding2.GetText("Ssl", "")
            m_Config.Value("Tls", Nothing) = m_Branding2.GetText("Tls", m_Config.Value("Tls", Nothing))
            m_Config.Value("Acd", Nothing) = m_Branding2.GetText("Acd", "")
            m_Config.Value("PbxDomain", Nothing) = m_Branding2.GetText("PbxDomain", "")
            m_Config.Value("PbxLicenseDial", Nothing) = m_Branding2.GetText("PbxLicenseDial", "")
            m_Config.Value("PbxLicenseClient", Nothing) = m_Branding2.GetText("PbxLicenseClient", "")
            m_Config.Value("PbxLicenseCRM", Nothing) = m_Branding2.GetText("PbxLicenseCRM", "")
            m_Config.Value("PbxLicensePresence", Nothing) = m_Branding2.GetText("PbxLicensePresence", "")
            m_Config.Value("PbxLicenseOperator", Nothing) = m_Branding2.GetText("PbxLicenseOperator", "")
            m_Config.Value("PbxType", Nothing) = m_Branding2.GetText("PbxType", "")
            m_Config.Value("HasAvailability", Nothing) = m_Branding2.GetInteger("HasAvailability", 2)
            m_Config.Value("XsiActions", Nothing) = m_Branding2.GetText("XsiActions", "")
            m_Config.Value("XsiEvents", Nothing) = m_Branding2.GetText("XsiEvents", "")
            m_Config.Value("PartnerId", Nothing) = m_Branding2.GetText("PartnerId", "")
            m_Config.Value("SimpleMonitor", Nothing) = m_Branding2.GetText("SimpleMonitor", "")
            m_Config.Value("HideColumns", Nothing) = m_Branding2.GetText("HideColumns", "")
            m_Config.Value("Minimal", Nothing) = m_Branding2.GetText("Minimal", "")
            m_Config.Value("SuppressDndRinging", Nothing) = m_Branding2.GetInteger("SuppressDndRinging", 0)
            m_Config.Value("ValidateCertificate", True) = m_Branding2.GetText("ValidateCertificate", "*")
        End If
        ' Mode is cleared here and is written again at the validation step only when a license
        ' comes back.
        My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\Classes\Evtavan", "Mode", "")

        sLicensing = ""
        ' Without branding, sLicensing stays "". In that case the license checks below are skipped
        ' and m_License is not changed.
        If Not m_Branding2 Is Nothing Then
            sLicensing = m_Branding2.GetText("Licensing", "SERVICECHECK")
            m_License = m_Branding2.GetText("ClientLicenses", "CLIENT,CRM")
        End If
        ' A single license, such as "CLIENT", is stored as LicenseRequired. A list such as
        ' "CLIENT,CRM" is replaced by any configured LicenseRequired, and otherwise kept.
        If sLicensing = "SERVICECHECK" Or sLicensing = "WEBSERVICE" Then
            If InStr(m_License, ",") = 0 Then
                m_Config.Value("LicenseRequired", Nothing) = m_License
            End If
            m_License = m_Config.Value("LicenseRequired", m_License)
        End If
        m_Equipment.SetProperty("LICENSING", sLicensing)
        m_Equipment.SetProperty("EWS", m_Branding2.GetText("EWS", ""))
        m_Equipment.SetProperty("LICENSE", m_License)

        ' The demo equipment skips every license check.
        If UCase(sDevice) = "EQUDEMO" Then
        ElseIf Not m_Branding2 Is Nothing Then
            If Len(sLicensing) > 0 Then
                sError = ""
                ' BRANDING licensing sends "License:user|password" to the branding. No reply gives
                ' UNDERLYING, and a License of NONE gives NOPERMISSION. On success, the reply's
                ' license, subscriber and SIP password replace the configured ones before
                ' Initialize sees them.
                If sLicensing = "BRANDING" Then
                    pReply = m_Branding2.GetProperty("License:" & m_Config.Value("User", Nothing) & "|" & m_Config.Value("Password", Nothing))
                    If pReply Is Nothing Then
                        sError = "Could not contact the licensing server."
                        AppendLog(sError, "")
                        Return New dbResult("FAILURE", "UNDERLYING", sError)
                    Else
                        If UCase(pReply.Value("License", Nothing)) = "NONE" Then
                            sError = "The user '<1>' does not have a license for '<2>'"
                            sError = QT(sError, False, m_Config.Value("User", Nothing), m_Branding2.GetText("ApplicationDisplayName", ""))
                            AppendLog(sError, "")
                            Return New dbResult("FAILURE", "NOPERMISSION", sError)
                        End If
                    End If
                    m_License = pReply.Value("License", Nothing)
                    m_Config.Value("User", Nothing) = pReply.Value("Subscriber", Nothing)
                    m_Config.Value("Password", Nothing) = pReply.Value("SipPassword", Nothing)
                    m_Equipment.SetProperty("LICENSE", m_License)
                ElseIf sLicensing = "SERVICECHECK" Then
                ElseIf Not WebLicenseCheck(sLicensing, sError) Then
                    If Len(sError) = 0 Then
                        sError = "The user '<1>' does not have a license for '<2>'"
                    End If
                    ' In the message, <1> is filled with the user and <2> with the application
                    ' display name.
                    sError = QT(sError, False, m_Config.Value("User", Nothing), m_Branding2.GetText("ApplicationDisplayName", ""))
                    AppendLog(sError, "")
                    Return New dbResult("FAILURE", "NOPERMISSION", sError)
                End If
            End If
        End If

        If m_Equipment Is Nothing Then
            Return New dbResult("SUCCESS")
        End If
        ' Initialize must come after the branding and license values are merged, because it
        ' receives m_Config as built so far.
        m_Equipment.Initialize(m_Config)

        ' A missing validation reply counts as an empty packet. Only an explicit NONE license
        ' blocks loading.
        pReply = WebValidate()
        If pReply Is Nothing Then pReply = New dbPacket
        If UCase(pReply.Value("License", Nothing)) = "NONE" Then
            Return New dbResult("FAILURE", "NOPERMISSION")
        End If

        If Len(pReply.Value("License", Nothing)) > 0 Then
            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\Classes\Evtavan", "Mode", pReply.Value("License", Nothing))
        End If
        If Len(pReply.Value("AddinInclude", Nothing)) > 0 Then
            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\Classes\Evtavan", "Include", pReply.Value("AddinInclude", Nothing))
        End If


        m_Data = New dbPacket
        m_State = "MISSING"
        ' This equipment uses "%" as its device. For "%", no ShortName is written into m_Data
        ' further down.
        If UCase(sDevice) = "EQUBROADSOFT" Then
            m_Device = "%"
        Else
            m_Device = m_Config.Value("Device", Nothing)
        End If
        ' Location data is read only when the branding DeviceLocation setting is false, or when
        ' -configurelocation is on the command line.
        m_DeviceLocation = IsTrue(m_Branding2.GetText("DeviceLocation", "0")) And (InStr(Command(), "-configurelocation", CompareMethod.Text) = 0)
        If Not m_DeviceLocation Then
            ' LocationAreaId is used, with Area as the fallback. Val turns a missing or
            ' non-numeric value into 0.
            m_LocationId = Val(m_Config.Value("LocationAreaId", m_Config.Value("Area", Nothing)))
            AppendLog("Loading areas", "")
            Areas.AddLocation(m_LocationId)
            m_TrunkAccess = m_Config.Value("TrunkAccess", Nothing)
            m_CountryCode = m_Config.Value("LocationCountry", Nothing)
            m_AreaCode = m_Config.Value("LocationArea", Nothing)

            Dim loc As dbPacket
            ' The location packet is keyed by Id, so Id 12 reads "Loc12". It is read after
            ' Areas.AddLocation has run for the same Id.
            loc = Areas.gLocations.SubPacket("Loc" & m_LocationId, False)
            m_Location = loc.Clone("Location")
            m_InternationalAccess = loc.Value("Country\InternationalAccess", "")
            m_StdAccess = loc.Value("Country\StdAccess", "")
            m_DialingRule = loc.Value("Area\DialingRule", "")
            m_OverlayCode = loc.Value("Area\OverlayCode", "")
            m_LocalAreas = loc.Value("Area\LocalAreas", "")
        End If


        If m_Device <> "%" Then
            m_Data.Value("ShortName", Nothing) = m_Device
        End If
        ' The device is marked disconnected before Connect is started. Load then returns PENDING
        ' rather than SUCCESS.
        SetEquipConnected(False)
        AppendLog("Connecting", "")
        m_Equipment.Connect()
        ' The first tick and the period are both 60000 ms, so DirTimer_Tick runs once a minute.
        m_DirTimer = New Threading.Timer(AddressOf DirTimer_Tick, Nothing, 60000, 60000)
        Load = New dbResult("PENDING")
        Exit Function
' The error text is kept in m_Error and posted before execution resumes.
eh:
        m_Error = Err.Description
        PostEventError("Error: " & m_Error)
        Resume Next
    End Function

    ''' <summary>
    ''' Spaces are removed from the display name, so "My App" gives
    ''' "HKEY_CURRENT_USER\Software\MyApp". The branding name takes precedence over gAppDisplayName.
    ''' </summary>
    Public Function RegistryKey() As String
        On Error GoTo eh
        Dim sKey As String

        sKey = gAppDisplayName
        If Not m_Branding2 Is Nothing Then
            sKey = m_Branding2.GetText("ApplicationDisplayName", sKey)
        End If
        RegistryKey = "HKEY_CURRENT_USER\Software\" & Replace(sKey, " ", "")
        Exit Function
eh:
        DealError(Err.Description & " @ devEquipment.RegistryKey")
        Resume Next
    End Function

    ''' <summary>
    ''' The Static count is kept across ticks. With DirectoryResync set to 5, the directory is
    ''' fetched on every fifth tick, about every five minutes. A value of 0 or less never fetches
    ''' it.
    ''' </summary>
    Public Sub DirTimer_Tick(state As Object)
        On Error GoTo eh
        Static count As Integer = 0

        ' The timer is stopped while the directory is fetched, so a slow fetch cannot overlap the
        ' next tick. It is restarted at the end of the method, and Resume Next reaches that
        ' restart even after an error.
        m_DirTimer.Change(-1, -1)

        count = count + 1
        If count >= m_DirectoryResync And m_DirectoryResync > 0 Then
            count = 0
            Dim dir As dbResult = m_Equipment.GetDirectory()
            If dir.Success Then AddDirectory(dir.Packet.SubPacket("Extensions"))
        End If
        m_DirTimer.Change(60000, 60000)
        Exit Sub
eh:
        DealError(Err.Description & " @ devEquipment.DirTimer")
        Resume Next
    End Sub
End Class
