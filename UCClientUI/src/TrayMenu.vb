''' <summary>
''' The program's tray icon and its menu, built from a packet of "Item" packets: Type
''' (Item, Separator, Makecall, Recent, DialDevice, Feature, Profile, Softphone, Help), Action,
''' Text (translated unless Translated=1), Picture (a resource name) and Policy (the item is left
''' out unless the session has that policy). Choosing an item raises DoAction with its action.
''' </summary>
Public Class TrayMenu
    ''' <summary>
    ''' sAction is the chosen item's Tag, or "Click" or "DoubleClick" from the icon itself. xValues
    ''' is always Nothing here.
    ''' </summary>
    Public Event DoAction(sAction As String, xValues As UCClient.dbPacket)

    Public Parent As Form
    Public SupportPackages As Boolean
    Public PreviewCalls As Boolean
    Public SupportDtmf As Boolean
    ''' <summary>
    ''' Public so a host can open TrayIcon.ContextMenuStrip from its own button on screens without a
    ''' tray.
    ''' </summary>
    Public WithEvents TrayIcon As New NotifyIcon

    Private m_Device As UCClient.Device
    Private m_AppName As String = ""
    ''' <summary>
    ''' These two are set only when the menu packet has a Recent or DialDevice item; otherwise
    ''' RefreshLists leaves their part alone.
    ''' </summary>
    Private m_Recent As ToolStripMenuItem
    Private m_DialDevice As ToolStripMenuItem
    Private WithEvents m_Menu As New ContextMenuStrip

    Public Sub Initialize(sAppName As String, xMenu As UCClient.dbPacket, Device As UCClient.Device)
        m_AppName = sAppName
        m_Device = Device
        ' gfrmDial is filled from Parent only when it is still Nothing.
        If gfrmDial Is Nothing Then gfrmDial = Parent
        m_Menu.Items.Clear()
        For Each xItem As UCClient.dbPacket In xMenu.SubPackets("Item")
            Dim sPolicy As String = xItem.Value("Policy")
            ' An item without a Policy is always shown. With one, gSession must already exist to
            ' be asked.
            If Len(sPolicy) > 0 AndAlso Not gSession.HasPolicy(sPolicy) Then Continue For
            Dim sText As String = xItem.Value("Text")
            If Not IsTrue(xItem.Value("Translated")) Then sText = QT(sText, False, "", "")
            Select Case UCase(xItem.Value("Type"))
                Case "SEPARATOR"
                    m_Menu.Items.Add(New ToolStripSeparator)
                Case "MAKECALL"
                    ' The built-in types use fixed texts, actions and pictures, ignoring the
                    ' packet's Text, Action and Picture.
                    m_Menu.Items.Add(NewItem(QT("Make Call..."), "MakeCall()", "Makecall16"))
                Case "FEATURE"
                    m_Menu.Items.Add(NewItem(QT("Call Forwarding..."), "Feature(Forward)", ""))
                Case "HELP"
                    m_Menu.Items.Add(NewItem(QT("Help"), "Help()", "Help16_0"))
                Case "RECENT"
                    m_Recent = NewItem(QT("Recent Calls"), "", "CallHistory16")
                    m_Menu.Items.Add(m_Recent)
                Case "DIALDEVICE"
                    m_DialDevice = NewItem(QT("Dial From"), "", "")
                    m_Menu.Items.Add(m_DialDevice)
                Case "PROFILE"
                    Dim xProfiles As ToolStripMenuItem = NewItem(QT("Availability"), "", "Presence16")
                    ' Each entry is a four-letter code, a space and a label. "AWAY Away" gives the
                    ' label Mid from 6, "Away", and the action "SetProfile(AWAY)".
                    For Each sProfile As String In {"AVAI Available", "BUSY Busy", "AWAY Away", "OFFL Appear Offline"}
                        xProfiles.DropDownItems.Add(NewItem(QT(Mid(sProfile, 6)), "SetProfile(" & Left(sProfile, 4) & ")", ""))
                    Next
                    m_Menu.Items.Add(xProfiles)
                Case Else
                    m_Menu.Items.Add(NewItem(sText, xItem.Value("Action"), xItem.Value("Picture")))
            End Select
        Next
        ' The submenus are filled once here, and again each time the menu opens.
        RefreshLists()
        TrayIcon.ContextMenuStrip = m_Menu
        ' Cut to 63 characters to stay within NotifyIcon's tooltip length limit.
        TrayIcon.Text = Left(sAppName, 63)
        If Parent IsNot Nothing Then TrayIcon.Icon = Parent.Icon
        TrayIcon.Visible = True
    End Sub

    Public Sub HideTrayIcon()
        TrayIcon.Visible = False
    End Sub

    ''' <summary>A balloon on the tray icon; sKey names the hint (e.g. "NoDial").</summary>
    Public Sub ShowHint(sKey As String, sText As String)
        ' The balloon is titled with the application name and asks for a 5000 ms timeout.
        TrayIcon.ShowBalloonTip(5000, m_AppName, sText, ToolTipIcon.Info)
    End Sub

    ''' <summary>
    ''' The action is kept in Tag. Only items with an action get Item_Click, so submenu parents such
    ''' as Recent Calls and Availability raise nothing.
    ''' </summary>
    Private Function NewItem(sText As String, sAction As String, sPicture As String) As ToolStripMenuItem
        Dim xItem As New ToolStripMenuItem(sText)
        xItem.Tag = sAction
        If Len(sPicture) > 0 Then xItem.Image = GetResource(sPicture)
        If Len(sAction) > 0 Then AddHandler xItem.Click, AddressOf Item_Click
        Return xItem
    End Function

    Private Sub Item_Click(sender As Object, e As EventArgs)
        RaiseEvent DoAction(CType(sender, ToolStripItem).Tag, Nothing)
    End Sub

    ''' <summary>Fills the recent calls (newest first) and the telephony accounts to dial from.</summary>
    Private Sub RefreshLists()
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  TrayMenu.RefreshLists")
        Resume Next
L1:
        If m_Recent IsNot Nothing Then
            m_Recent.DropDownItems.Clear()
            Dim xResult As UCClient.dbResult = m_Device.GetCalls(New UCClient.dbPacket("Filter"), 10, 1)
            If xResult.Success Then
                For Each xCall As UCClient.dbPacket In xResult.Entities
                    ' Direction "I" reads the Caller fields, anything else the Called ones. With
                    ' no contact name, Trim turns " 555" into "555".
                    Dim sWho As String = IIf(xCall.Value("Direction") = "I", "Caller", "Called")
                    Dim sTel As String = xCall.Value("CallHistory\" & sWho & "Tel")
                    ' Calls without a number get no menu entry.
                    If Len(sTel) = 0 Then Continue For
                    m_Recent.DropDownItems.Add(NewItem(Trim(xCall.Value(sWho & "Contact\Name") & " " & sTel), "Dial(" & sTel & ")", ""))
                Next
            End If
            ' The Recent submenu is disabled when no call produced an entry.
            m_Recent.Enabled = m_Recent.DropDownItems.Count > 0
        End If
        If m_DialDevice IsNot Nothing Then
            m_DialDevice.DropDownItems.Clear()
            Dim sId As String = m_Device.GetProperty("DialDeviceId")
            For Each C As UCClient.Interfaces.IDeviceTelephony In New UCClient.AccountManagement("IDeviceTelephony")
                Dim xItem As ToolStripMenuItem = NewItem(C.GetProperty("DisplayName"), "", "")
                ' Tag is overwritten with the account Id, since NewItem got an empty action and
                ' added no click handler. The current DialDeviceId is shown checked.
                xItem.Tag = C.Id
                xItem.Checked = C.Id = sId
                AddHandler xItem.Click, AddressOf DialDevice_Click
                m_DialDevice.DropDownItems.Add(xItem)
            Next
            ' As in the DialDevice combo, there is nothing to choose with fewer than two accounts.
            m_DialDevice.Visible = m_DialDevice.DropDownItems.Count >= 2
        End If
    End Sub

    Private Sub DialDevice_Click(sender As Object, e As EventArgs)
        ' Choosing an account only sets DialDeviceId on the device; no DoAction is raised.
        m_Device.SetProperty("DialDeviceId", CType(sender, ToolStripItem).Tag)
    End Sub

    Private Sub m_Menu_Opening(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles m_Menu.Opening
        ' Refreshing on every opening makes calls made since the last opening appear.
        RefreshLists()
    End Sub

    Private Sub TrayIcon_MouseClick(sender As Object, e As MouseEventArgs) Handles TrayIcon.MouseClick
        ' Only a left click raises DoAction; the context menu is left to NotifyIcon.
        If e.Button = MouseButtons.Left Then RaiseEvent DoAction("Click", Nothing)
    End Sub

    Private Sub TrayIcon_DoubleClick(sender As Object, e As EventArgs) Handles TrayIcon.DoubleClick
        RaiseEvent DoAction("DoubleClick", Nothing)
    End Sub
End Class
