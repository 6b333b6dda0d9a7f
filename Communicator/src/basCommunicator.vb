' Runs the tray-icon side of the client. LoadTray builds a menu description as a packet of Item
' entries and hands it to the shared tray menu. The menu's DoAction event arrives in DoAction,
' which splits the action text into a command and a parameter and sends it to a form or a device
' call. ShowPhone brings the shared phone window forward and keeps it on screen. RestoreLocation
' and SaveLocation keep each window's position and size in the application settings, keyed by the
' form's name. gTrayMenu starts as Nothing and has to be assigned elsewhere before LoadTray sets
' its properties.
Option Strict Off
Option Explicit On

Imports System.Drawing.Drawing2D
Imports UCClient.Interfaces
Imports UCClient
Imports UCClientUI


Module basCommunicator
    ''' <summary>
    ''' Delegate with no parameters, used by ShowPhone to post itself onto the splash form's thread
    ''' through BeginInvoke.
    ''' </summary>
    Public Delegate Sub Delegate_ShowPhone()

    ''' <summary>
    ''' One phone window shared by every command, so each show, hide or maximize reuses the same
    ''' instance and its state.
    ''' </summary>
    Public gfrmPhone As New frmPhone()
    ''' <summary>
    ''' Declared WithEvents so that DoAction's Handles clause attaches to whatever menu is assigned
    ''' here.
    ''' </summary>
    Public WithEvents gTrayMenu As UCClientUI.TrayMenu = Nothing
    Public gProductName As String = "Communicator"

    Public Sub LoadTray()
        ' The jump to EH_Continue skips the handler on entry. On a later error, DealError reports
        ' the description with this location, and Resume Next continues after the failing
        ' statement, so one failed step does not stop the rest. The other methods use the same
        ' pattern.
        On Error GoTo EH

        GoTo EH_Continue

EH:
        DealError(Err.Description & "  @  basCommunicator.LoadTray")
        Resume Next
EH_Continue:
        Dim xMenu As dbPacket = New dbPacket
        Dim xItem As dbPacket
        ' Only the Dtmf value of the capabilities is used, at the SupportDtmf line, and it
        ' defaults to "1" when absent.
        xItem = gDevice.GetProperty("Capabilities")
        ' Each entry is an Item packet whose comma-separated Key=Value text gives the entry kind,
        ' a Policy name and, for plain items, the Action string later passed back to DoAction. For
        ' example, "Messages()" comes back as command MESSAGES.
        xMenu.Append(New dbPacket("Item", "Type=Makecall,Policy=Control"))
        xMenu.Append(New dbPacket("Item", "Type=Recent,Policy=Control"))
        xMenu.Append(New dbPacket("Item", "Type=DialDevice,Policy=Control"))
        xMenu.Append(New dbPacket("Item", "Type=Feature,Policy=Forward"))
        xMenu.Append(New dbPacket("Item", "Type=Separator,Policy=Availability"))
        xMenu.Append(New dbPacket("Item", "Type=Profile,Policy=Availability"))
        xMenu.Append(New dbPacket("Item", "Type=Separator,Policy=Control"))
        xMenu.Append(New dbPacket("Item", "Type=Item,Action=Phone(),Text=Show Presence,Picture=Presence16,Policy=Presence"))
        xMenu.Append(New dbPacket("Item", "Type=Softphone,Action=SoftPhone(),Text=Softphone,Picture=Softphone16,Policy=Control"))
        xMenu.Append(New dbPacket("Item", "Type=Item,Action=Messages(),Text=Messaging,Picture=Message16,Policy=Messaging"))
        xMenu.Append(New dbPacket("Item", "Type=Item,Action=Contacts(),Text=Address Book,Picture=AddressBook16,Policy=ViewAb"))
        xMenu.Append(New dbPacket("Item", "Type=Item,Action=CallHistory(),Text=Call History,Picture=CallHistory16,Policy=History"))
        xMenu.Append(New dbPacket("Item", "Type=Item,Action=Settings(),Text=Configuration,Picture=Settings16,Policy=EditOwn"))
        xMenu.Append(New dbPacket("Item", "Type=Help"))
        xMenu.Append(New dbPacket("Item", "Type=Separator"))
        ' The Exit caption is built through QT, with the display name filled into the <1>
        ' placeholder.
        xMenu.Append(New dbPacket("Item", "Type=Item,Action=Quit(),Picture=Exit16,Translated=1,Text=" & QT("Exit <1>", False, gAppDisplayName, "")))
        gTrayMenu.Parent = frmSplash
        gTrayMenu.SupportPackages = True
        gTrayMenu.PreviewCalls = IsTrue(GetSetting("User\Interface\Preview", ""))
        gTrayMenu.SupportDtmf = IsTrue(xItem.Value("Dtmf", "1"))
        ' Called last, after Parent and the feature flags are set, with the assembled item list.
        gTrayMenu.Initialize(gAppDisplayName, xMenu, UCClientUI.UCClientUi.Device)


    End Sub

    ''' <summary>
    ''' Handles the tray menu's DoAction event. A command that no Case matches falls through to Case
    ''' Else and does nothing.
    ''' </summary>
    Public Sub DoAction(sAction As String, xValues As dbPacket) Handles gTrayMenu.DoAction
        On Error GoTo EH
        GoTo EH_Continue
EH:
        DealError(Err.Description & "  @  basCommunicator.DoAction")
        Resume Next
EH_Continue:
        Dim sCommand As String
        Dim sParam As String

        ' Appending "(" makes sure InStr finds one. So "Contacts(smith)" gives command CONTACTS
        ' and parameter "smith)", and "Quit" gives QUIT with an empty parameter. The closing
        ' parenthesis stays in the parameter, and some cases strip it.
        sCommand = UCase(Left(sAction, InStr(sAction & "(", "(") - 1))
        sParam = Mid(sAction, InStr(sAction & "(", "(") + 1)
        Select Case sCommand
            Case "LYNCDIAL"

                Call UCClientUI.UCClientUi.LyncDial(sParam)
            Case "SETREAD"

                ' The Id is read from the full action text through GetParam, not from sParam.
                Call gDevice.SetRead("Message", UCClientUI.UCClientUi.GetParam(sAction, "Id"), True)
            Case "MESSAGES"

                frmMsgHistory.Show()
                frmMsgHistory.Focus()
                If frmMsgHistory.WindowState = FormWindowState.Minimized Then
                    frmMsgHistory.WindowState = FormWindowState.Normal
                End If

            Case "MESSAGE"
                ' Each MESSAGE opens a new chat window.
                Dim xForm As frmChat = New frmChat

                ' A missing packet is replaced with an empty one so the reads and writes below
                ' have a target.
                If xValues Is Nothing Then
                    xValues = New dbPacket()

                End If
                Select Case UCase(xValues.Value("Type"))
                    Case "DEVICE"

                    Case "USER"

                End Select
                ' Keeps any existing CreateUser\ShortName, and passes ShortName as the lookup's
                ' fallback argument.
                xValues.Value("CreateUser\ShortName") = xValues.Value("CreateUser\ShortName", xValues.Value("ShortName"))
                xValues.Value("Destination") = UCClientUI.UCClientUi.GetParam(sAction, "Destination")
                ' Setting TopMost and then clearing it around Show raises the new window above
                ' others without leaving it pinned on top.
                xForm.TopMost = True
                xForm.Show()
                xForm.TopMost = False
                xForm.Initialize(xValues)
            ' The packet goes to Initialize as received, without the ShortName and Destination
            ' filling done for MESSAGE.
            Case "NEWMESSAGE"
                Dim xForm As frmChat = New frmChat

                xForm.TopMost = True
                xForm.Show()
                xForm.TopMost = False
                xForm.Initialize(xValues)

            Case "SETPROFILE"
                ' Only the first four characters are passed, so a parameter "ABCD)" gives "ABCD".
                Call UCClientUI.UCClientUi.SetAvailability(Left(sParam, 4))
            Case "PHONE", "DOUBLECLICK", "PRESENCE" 'user double clicked on the icon
                ' The window opens only when the session has the Presence policy.
                If UCClientUI.UCClientUi.gSession.HasPolicy("Presence") Then
                    ShowPhone()
                End If

            Case "CALLHISTORY"

                frmCallHistory.Show()
                If frmCallHistory.WindowState = FormWindowState.Minimized Then
                    frmCallHistory.WindowState = FormWindowState.Normal
                End If
                ' Loads the device's own history. OTHERHISTORY instead builds a filter from the
                ' packet.
                frmCallHistory.Initialize(gDevice)
                frmCallHistory.Focus()
            Case "OTHERHISTORY"
                Dim xFilter As dbFilter

                frmCallHistory.Show()
                If frmCallHistory.WindowState = FormWindowState.Minimized Then
                    frmCallHistory.WindowState = FormWindowState.Normal
                End If

                ' Reads the Filter subpacket from xValues, and the title below appends the
                ' packet's Name.
                xFilter = New dbFilter(xValues.SubPacket("Filter", False))
                frmCallHistory.Initialize(xFilter)
                frmCallHistory.Text = QT("Call History", False, "", "") & ": " & xValues.Value("Name")
                frmCallHistory.Focus()

            Case "CONTACTS"

                If frmAB.WindowState = FormWindowState.Minimized Then
                    frmAB.WindowState = FormWindowState.Normal
                End If

                frmAB.Show()
                frmAB.Focus()

                ' Strips the parenthesis left over from parsing, so "smith)" becomes "smith".
                If Right(sParam, 1) = ")" Then
                    sParam = Left(sParam, Len(sParam) - 1)
                End If
                frmAB.txtWho.Text = sParam

                ' A search runs only for non-empty text. Otherwise the address book is just shown.
                If Len(sParam) > 0 Then
                    frmAB.btnSearch_Click(Nothing, Nothing)
                End If

            Case "MULTIACTION"
                frmAB.Show()
                frmAB.Focus()
                frmAB.BringToFront()
                If frmAB.WindowState = FormWindowState.Minimized Then
                    frmAB.WindowState = FormWindowState.Normal
                End If
                frmAB.TopMost = True
                frmAB.TopMost = False


                ' Fills the search from Tel and DeviceId, expands the advanced panel and searches
                ' at once.
                frmAB.txtWho.Text = Trim(xValues.Value("Tel"))

                frmAB.pnlAdvanced.Expand()
                SetComboId(frmAB.cmbDevice, xValues.Value("DeviceId"))
                frmAB.btnSearch_Click(Nothing, Nothing)

            Case "SHOWCALL", "SOFTPHONE"
                ShowPhone()

            Case "SETTINGS"
                ' Configuration is queued onto the splash form's thread. BeginInvoke returns at
                ' once, so this handler does not wait for it.
                ClientApp.gfrmSplash.BeginInvoke(New ClientApp.Delegate_Async_Configure(AddressOf ClientApp.Async_Configure), xValues)

            Case "HELP"
                ' What the windows' help button does, with page 0 (the page of a window without its own).
                gfrmPhone.btnHelp_Click(New Button With {.Tag = 0}, Nothing)

            ' Shutdown runs in this order: the UI quits, the tray icon is hidden, the device
            ' unloads, the system-event handlers are removed, and End then terminates the process.
            Case "QUIT"
                UCClientUI.UCClientUi.Quit()
                gTrayMenu.HideTrayIcon()
                gDevice.Unload()
                RemoveHandler Microsoft.Win32.SystemEvents.DisplaySettingsChanged, AddressOf DisplaySessionOrPowerChanged
                RemoveHandler Microsoft.Win32.SystemEvents.PowerModeChanged, AddressOf DisplaySessionOrPowerChanged
                RemoveHandler Microsoft.Win32.SystemEvents.SessionSwitch, AddressOf DisplaySessionOrPowerChanged

                End
            ' CLICK is accepted and ignored.
            Case "CLICK"
            Case "DIAL", "DIALUI"
                Dim sCustom As String
                If sCommand = "DIALUI" Then
                    ' DIALUI first brings the splash window to the foreground.
                    Call SetForegroundWindow(ClientApp.gfrmSplash.Handle.ToInt32)
                End If

                ' A leading "[" becomes "+".
                If Left(sParam, 1) = "[" Then
                    sParam = "+" & Mid(sParam, 2)
                End If
                ' Text after the first comma is the custom part, and text before it is the number.
                ' For example, "[4412,custom=abc)" gives the number "+4412" and custom text
                ' "custom=abc)". Without a comma, the custom part is empty.
                sCustom = Mid(sParam, InStr(sParam & ",", ",") + 1)
                sParam = Left(sParam, InStr(sParam & ",", ",") - 1)

                ' The search ignores case. When "custom=" is absent, the appended copy matches at
                ' the end and the result is empty. Otherwise "custom=abc)" becomes "abc)", and the
                ' next line cuts it to "abc".
                sCustom = Mid(sCustom, InStr(sCustom & "custom=", "custom=", CompareMethod.Text) + 7)
                sCustom = Left(sCustom, InStr(sCustom & ")", ")") - 1)
                gDevice.MakeCall(DigitsOnly(sParam, True), sCustom)


            Case "SETDATA"
                Dim sId As String = ""
                Dim xConnection As Connection
                Dim xMods As dbValues

                ' sId starts empty, and the save runs only when it is non-empty after
                ' GetConnection.
                xConnection = gDevice.GetConnection(sId, "Connected,Conferenced,Dialing,Network,Ringback")
                If Len(sId) > 0 Then
                    If Right(sParam, 1) = ")" Then
                        sParam = Left(sParam, Len(sParam) - 1)
                    End If
                    xMods = New dbValues()
                    xMods.Value("Custom") = sParam
                    xMods.Value("Id") = sId
                    gDevice.Save("Connection", xConnection.Value("AccountId"), xMods)
                End If

            Case "RECORDSUSPEND"
                ' The balloon shows for five seconds only when the setting is on. The suspend
                ' itself always runs.
                If IsTrue(xCombinedSettings.Value("User\Recording\UI")) Then
                    gTrayMenu.TrayIcon.ShowBalloonTip(5000, gAppDisplayName, QT("Recording muted", False, "", ""), ToolTipIcon.Info)
                End If

                gDevice.RecordSuspend("*")


            Case "RECORDRESUME"
                If IsTrue(xCombinedSettings.Value("User\Recording\UI")) Then
                    gTrayMenu.TrayIcon.ShowBalloonTip(5000, gAppDisplayName, QT("Recording unmuted", False, "", ""), ToolTipIcon.Info)
                End If

                gDevice.RecordResume("*")

            Case "ANSWER"
                gDevice.Answer("*")

            Case "HANGUP"
                gDevice.Hangup("*")

            Case "HOLD"
                gDevice.Hold("*")

            Case "UNHOLD"
                gDevice.Unhold("*")

            Case "CONTACT"
                ShowPhone()
                ' The full action text is passed, not just the parameter.
                gfrmPhone.Calls.ConnectionCommand(sAction)

            Case "MAKECALL", "FEATURE"

                Dim frm As New frmMakeCall()
                frm.ShowMakeCall(sParam)

            Case "SENDDIGITS"
                ' Keeps the text after the first "=" and removes every ")", so "Digits=12#)"
                ' becomes "12#". Without "=", InStr returns 0 and the whole parameter is kept.
                sParam = Replace(Mid(sParam, InStr(sParam, "=") + 1), ")", "")
                ShowDtmf(sParam, gfrmPhone)

            Case Else
                'Nothing to do
        End Select

    End Sub

    Public Sub ShowPhone()
        On Error GoTo EH
        GoTo EH_Continue
EH:
        DealError(Err.Description & "  @  basCommunicator.ShowPhone")
        Resume Next
EH_Continue:
        ' When called off the splash form's thread, the method reposts itself there and returns,
        ' and the rest of it runs on that thread.
        If ClientApp.gfrmSplash.InvokeRequired Then
            ClientApp.gfrmSplash.BeginInvoke(New Delegate_ShowPhone(AddressOf ShowPhone))
            Exit Sub
        End If
        Dim recArea As System.Drawing.Rectangle
        If gfrmPhone.Visible = False Then
            ' With branding AERO or NONE the window is shown plainly. Otherwise it opens as a
            ' branded slider. If it was maximized, it is shown, pending messages are processed,
            ' the flag is cleared, the window is maximized, and the method returns before any
            ' repositioning.
            Select Case xUserSettings.Value("Interface\Branding")
                Case "AERO", "NONE"
                    gfrmPhone.Show()
                Case Else

                    UCClientUi.ShowBrandedForm(gfrmPhone, "Slider", True)

                    If gfrmPhone.m_Maximized Then
                        gfrmPhone.Show()
                        Application.DoEvents()
                        gfrmPhone.m_Maximized = False
                        gfrmPhone.WindowState = FormWindowState.Maximized
                        Exit Sub
                    End If
            End Select

        End If

        ' The working area comes from the screen containing the window's current location.
        recArea = Screen.GetWorkingArea(gfrmPhone.Location)
        gfrmPhone.Show()
        ShowThumbs(gfrmPhone)
        gfrmPhone.TopMost = True
        ' TopMost is cleared again unless the command line contains "-topmost" (case ignored), and
        ' the owner is cleared too.
        If InStr(Command(), "-topmost", CompareMethod.Text) = 0 Then
            gfrmPhone.TopMost = False
            If Not gfrmPhone.Owner Is Nothing Then
                gfrmPhone.Owner.TopMost = False
            End If
        End If

        gfrmPhone.BringToFront()

        If gfrmPhone.WindowState = FormWindowState.Minimized Then
            gfrmPhone.WindowState = FormWindowState.Normal
        End If

        'make sure it's visible on the screen
        If gfrmPhone.Left < recArea.Left Then
            gfrmPhone.Left = recArea.Left
        End If
        If gfrmPhone.Top < recArea.Top Then
            gfrmPhone.Top = recArea.Top
        End If
        ' The window may hang off the right or bottom until fewer than 100 pixels of it remain
        ' inside. For example, with the area's right edge at 1920, Left 1850 gives 1950 > 1920, so
        ' Left becomes 1920 minus Width.
        If gfrmPhone.Left + 100 > recArea.Right Then
            gfrmPhone.Left = recArea.Right - gfrmPhone.Width
        End If
        If gfrmPhone.Top + 100 > recArea.Bottom Then
            gfrmPhone.Top = recArea.Bottom - gfrmPhone.Height
        End If
        ' The owner frame is moved to the same spot, and its location handler is run so it follows
        ' the window.
        If Not gfrmPhone.Owner Is Nothing Then

            gfrmPhone.Owner.Location = gfrmPhone.Location

            DirectCast(gfrmPhone.Owner, frmOuter).ChildForm_LocationChanged(Nothing, Nothing)
        End If

    End Sub

    Public Sub RestoreLocation(ByVal frm As Form)
        On Error GoTo EH
        GoTo EH_Continue
EH:
        DealError(Err.Description & "  @  basInterface.RestoreLocation")
        Resume Next
EH_Continue:
        Dim sName As String
        Dim ptLoc As Point
        ' The -1 values mean nothing is saved. Form names not listed below exit with no change.
        ptLoc = New Point(-1, -1)
        Dim sizeFrom As Size = New Size(-1, -1)
        sName = UCase(frm.Name)
        Select Case sName
            Case "FRMPHONE"
                ptLoc = My.Settings.LocationPhone
                sizeFrom = My.Settings.SizePhone
            Case "FRMAB"
                ptLoc = My.Settings.LocationAB
                sizeFrom = My.Settings.SizeAB
            Case "FRMCALLHISTORY"
                ptLoc = My.Settings.LocationHistory
                sizeFrom = My.Settings.SizeHistory
            Case "FRMPRESENCE"
                ptLoc = My.Settings.LocationPresence
                sizeFrom = My.Settings.SizePresence
            Case Else
                Exit Sub
        End Select

        ' The saved location is applied only when Y is not negative, so the -1 default leaves the
        ' position alone.
        If ptLoc.Y >= 0 Then
            frm.Location = ptLoc
        End If

        ' A height of -1 falls back to the branding width and height. The size is applied only
        ' when the height is over 100, so a branding value of -1 changes nothing.
        If sizeFrom.Height = -1 Then
            sizeFrom = New Size(libBranding.GetBrandingInteger("CommunicatorW", -1), libBranding.GetBrandingInteger("CommunicatorH", -1))
        End If
        If sizeFrom.Height > 100 Then
            frm.Size = sizeFrom
        End If

        'Now, make sure the entire form is visible
        If frm.Bottom > Screen.PrimaryScreen.WorkingArea.Bottom Then
            ' These checks use the primary screen only. Bottom and right are clamped first, then
            ' top and left to 0, so a form bigger than the area ends up at the top-left.
            frm.Top = Screen.PrimaryScreen.WorkingArea.Bottom - frm.Height
        End If
        If frm.Right > Screen.PrimaryScreen.WorkingArea.Right Then
            frm.Left = Screen.PrimaryScreen.WorkingArea.Right - frm.Width
        End If
        If frm.Top < 0 Then
            frm.Top = 0
        End If
        If frm.Left < 0 Then
            frm.Left = 0
        End If

    End Sub

    Public Sub SaveLocation(ByVal frm As Form)
        On Error GoTo EH
        GoTo EH_Continue
EH:
        DealError(Err.Description & "  @  basInterface.SaveLocation")
        Resume Next
EH_Continue:
        ' Other form names store nothing, but Save still runs.
        Select Case UCase(frm.Name)
            Case "FRMPHONE"
                My.Settings.LocationPhone = frm.Location
                My.Settings.SizePhone = frm.Size
            Case "FRMAB"
                My.Settings.LocationAB = frm.Location
                My.Settings.SizeAB = frm.Size
            Case "FRMCALLHISTORY"
                My.Settings.LocationHistory = frm.Location
                My.Settings.SizeHistory = frm.Size
            Case "FRMPRESENCE"
                My.Settings.LocationPresence = frm.Location
                My.Settings.SizePresence = frm.Size
            Case Else

        End Select
        My.Settings.Save()

    End Sub


    Public Sub SettingsChange()


    End Sub
End Module
