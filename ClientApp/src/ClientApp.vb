Imports System.IO
Imports Microsoft.Win32

''' <summary>
''' The start and shared services of the tray programs (Communicator, Integrator): the settings
''' file, the splash window that anchors the UI thread and receives WM_COPYDATA verbs, the host
''' device with the configured accounts, the tray menu, and the configuration dialog.
''' </summary>
Module ClientApp
    Public Delegate Sub Delegate_Async_Configure(xValues As dbPacket)

    Public gfrmSplash As frmSplash
    Public WithEvents gDevice As UCClient.Device
    ''' <summary>The settings file: Program\DisplayName, User (the user's settings), Branding, Policies, Accounts (one Account per device, with Dll, Class and Id).</summary>
    Public gSettingsFile As String = ""
    Private m_Translate As UCClient.Translation = Nothing

    Public Sub Main()
        Application.EnableVisualStyles()
        Start(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, gProductName & ".xml"))
        Application.Run()
    End Sub

    ''' <summary>Reads the settings, makes the splash, loads the accounts and puts up the tray menu.</summary>
    Public Sub Start(sSettingsFile As String)
        gSettingsFile = sSettingsFile
        xCombinedSettings = StringToPacket(File.ReadAllText(sSettingsFile))
        xUserSettings = xCombinedSettings.SubPacket("User", True)
        gAppDisplayName = xCombinedSettings.Value("Program\DisplayName", gProductName)
        gBranding = New Branding(xCombinedSettings.SubPacket("Branding", True))

        gfrmSplash = frmSplash
        gfrmSplash.CreateControl()
        Dim hSplash As IntPtr = gfrmSplash.Handle

        gDevice = New UCClient.Device
        gDevice.Initialize(xCombinedSettings.SubPacket("Accounts", True))
        gDevice.SetProperty("Branding", gBranding)
        gDevice.SetProperty("Branding2", gBranding)
        UCClientUI.UCClientUi.Device = gDevice
        UCClientUI.UCClientUi.gSession = New dbSession(xCombinedSettings.SubPacket("Policies", True))
        gDevice.SetProperty("Session", UCClientUI.UCClientUi.gSession)
        gDevice.SetProperty("Audio", xUserSettings.SubPacket("Audio", True))
        Dim xResult As dbResult = gDevice.Load()
        If Not xResult.Success Then DealError(xResult.ErrorText & "  @  ClientApp.Start")

        gTrayMenu = New UCClientUI.TrayMenu
        LoadTray()
        If Not xResult.Success Then gTrayMenu.ShowHint("Error", xResult.ErrorText)
#If INTEGRATOR Then
        InitHttp()
        InitRpcContacts()
#End If
        AddHandler SystemEvents.DisplaySettingsChanged, AddressOf DisplaySessionOrPowerChanged
        AddHandler SystemEvents.PowerModeChanged, AddressOf DisplaySessionOrPowerChanged
        AddHandler SystemEvents.SessionSwitch, AddressOf DisplaySessionOrPowerChanged
    End Sub

    ''' <summary>An account's error event is shown as a balloon on the tray icon (on the splash window's thread).</summary>
    Private Sub gDevice_DeviceEvent(Packet As dbPacket) Handles gDevice.DeviceEvent
        If UCase(Packet.Value("Event")) = "ERROR" Then gfrmSplash.BeginInvoke(New MethodInvoker(Sub() gTrayMenu.ShowHint("Error", Packet.Value("Text"))))
    End Sub

    ''' <summary>After a resume or a return to the session, the accounts connect again.</summary>
    Public Sub DisplaySessionOrPowerChanged(sender As Object, e As EventArgs)
        On Error GoTo EH
        If (TypeOf e Is PowerModeChangedEventArgs AndAlso CType(e, PowerModeChangedEventArgs).Mode = PowerModes.Resume) _
            OrElse (TypeOf e Is SessionSwitchEventArgs AndAlso CType(e, SessionSwitchEventArgs).Reason = SessionSwitchReason.SessionUnlock) Then
            gDevice.Load()
        End If
        Exit Sub
EH:
        DealError(Err.Description & "  @  ClientApp.DisplaySessionOrPowerChanged")
    End Sub

    ''' <summary>Opens the configuration dialog with the dial account's configuration control (xValues: Caption).</summary>
    Public Sub Async_Configure(xValues As dbPacket)
        On Error GoTo EH
        Dim frm As New frmConfig
        If xValues IsNot Nothing Then frm.Text = xValues.Value("Caption", frm.Text)
        frm.Show()
        frm.Activate()
        Exit Sub
EH:
        DealError(Err.Description & "  @  ClientApp.Async_Configure")
    End Sub

    ''' <summary>Stores an account's configuration (xValues with its Id) in the settings file and hands it to the account.</summary>
    Public Sub SaveAccount(xValues As dbPacket)
        Dim sId As String = xValues.Value("Id", gDevice.GetProperty("DialDeviceId"))
        For Each xAccount As dbPacket In xCombinedSettings.SubPacket("Accounts", True).SubPackets
            If xAccount.Value("Id") = sId Then xAccount.Merge(xValues)
        Next
        File.WriteAllText(gSettingsFile, xCombinedSettings.OuterXml)
        gDevice.Configure(xValues)
    End Sub

    ''' <summary>The setting at sPath ("User\Interface\Preview"), or sDefault.</summary>
    Public Function GetSetting(sPath As String, sDefault As String) As String
        Return xCombinedSettings.Value(sPath, sDefault)
    End Function

    Public Function QT(ByVal sText As String, Optional ByVal bAccelerator As Boolean = False, Optional ByVal sP1 As String = "", Optional ByVal sP2 As String = "") As String
        On Error GoTo errHandler
        If m_Translate Is Nothing Then
            QT = Replace(Replace(sText, "<1>", sP1), "<2>", sP2)
        Else
            QT = m_Translate.Translate(sText, bAccelerator, sP1, sP2)
        End If
        Exit Function
errHandler:
        DealError(Err.Description & "  @  ClientApp.QT")
        Resume Next
    End Function

    ''' <summary>Sends sDigits on the active call and leaves the keypad open for more (the open keypad, if there is one).</summary>
    Public Sub ShowDtmf(sDigits As String, frmOwner As Form)
        Dim frm As frmDtmf = Application.OpenForms("frmDtmf")
        If frm Is Nothing Then frm = New frmDtmf
        frm.Show(frmOwner)
        frm.Send(sDigits)
    End Sub

    ''' <summary>The phone's taskbar button (the thumbnail toolbar of the Windows shell is not to be had here).</summary>
    Public Sub ShowThumbs(frm As Form)
        frm.ShowInTaskbar = True
        If gfrmSplash IsNot Nothing Then frm.Icon = gfrmSplash.Icon
    End Sub
End Module
