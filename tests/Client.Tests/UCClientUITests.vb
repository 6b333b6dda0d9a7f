Imports System.Reflection
Imports System.Windows.Forms
Imports UCClient
Imports UCClientUI

Public Class UCClientUITests

    ''' <summary>A host device with FakeAccount plug-ins (see UCClientDeviceTests) under these ids.</summary>
    Private Function NewDevice(ParamArray sIds() As String) As UCClient.Device
        ' Builds the same account config as NewHost but does not assert that initialization
        ' succeeded.
        Dim xConfig As New dbPacket("Accounts")
        For Each sId In sIds
            xConfig.Append(New dbPacket("Account", "Dll=" & IO.Path.GetFileName(GetType(FakeAccount).Assembly.Location) & ",Class=Client.Tests.FakeAccount,Id=" & sId))
        Next
        Dim xDevice As New UCClient.Device
        xDevice.Initialize(xConfig)
        Return xDevice
    End Function

    Private Shared Sub Click(ctl As Object)
        ' Calls the protected Control.OnClick through reflection to simulate a user click without
        ' mouse input.
        GetType(Control).GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(ctl, {EventArgs.Empty})
    End Sub

    <Fact>
    Public Sub DialDeviceListsTelephonyAccountsAndWritesTheChoice()
        Using frm As New Form
            Dim cmb As New DialDevice
            frm.Controls.Add(cmb)
            ' The form is shown because a control reports Visible as False while its parent is not
            ' shown.
            frm.Show()
            Dim xDevice = NewDevice("a1", "a2")
            Try
                cmb.Initialize(xDevice)
                Assert.True(cmb.Visible)
                Assert.Equal(ComboBoxStyle.DropDownList, cmb.DropDownStyle)
                ' The items are the account packets, in config order.
                Assert.Equal({"a1", "a2"}, cmb.Items.Cast(Of dbPacket).Select(Function(p) p.Id))
                Assert.Equal(0, cmb.SelectedIndex)
                cmb.SelectedIndex = 1
                ' Choosing an item writes DialDeviceId on the device.
                Assert.Equal("a2", xDevice.GetProperty("DialDeviceId"))
                ' A choice made elsewhere (DIALDEVICE event) selects that account here.
                xDevice.SetProperty("DialDeviceId", "a1")
                ' A change made on the device moves the selection here as well.
                Assert.Equal(0, cmb.SelectedIndex)
            Finally
                xDevice.Unload()
            End Try
            xDevice = NewDevice("a1")
            Try
                cmb.Initialize(xDevice)
                ' With one account, or with no device, there is nothing to choose, so the list
                ' stays hidden.
                Assert.False(cmb.Visible)
                cmb.Initialize(Nothing)
                Assert.False(cmb.Visible)
            Finally
                xDevice.Unload()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub VolumeMutesExpandsAndReportsChanges()
        Using frm As New Form
            Dim vol As New ctlVolume
            frm.Controls.Add(vol)
            frm.Show()
            Dim changes As New List(Of String), expanded As New List(Of Boolean)
            AddHandler vol.VolumeChanged, Sub(m, v) changes.Add(m & v)
            AddHandler vol.ExpandedChanged, Sub(b) expanded.Add(b)
            vol.Initialize("Microphone", 40)
            Assert.Equal(40, vol.Volume)
            ' VolumeLeft toggles mute: the first click drops 40 to 0, the second restores 40.
            Click(vol.Controls("VolumeLeft"))
            Assert.Equal(0, vol.Volume)
            Click(vol.Controls("VolumeLeft"))
            Assert.Equal(40, vol.Volume)
            ' Each change is reported as the short name "MIC" followed by the level, including the
            ' initial 40.
            Assert.Equal({"MIC40", "MIC0", "MIC40"}, changes)
            Click(vol.Controls("VolumeRight"))
            Assert.True(vol.Expanded)
            ' When the control is expanded, the ball inside VolumeLeft is shown.
            Assert.True(vol.Controls("VolumeLeft").Controls("VolumeBall").Visible)
            Click(vol.Controls("VolumeRight"))
            ' Each VolumeRight click flips Expanded and reports the new state.
            Assert.Equal({True, False}, expanded)
        End Using
    End Sub

    <Fact>
    Public Sub TrayMenuShowsItemsByPolicyAndRaisesTheirAction()
        Dim xDevice = NewDevice("a1", "a2")
        ' The session grants ViewAb, denies EditOwn and does not mention Control.
        gSession = New dbSession(New dbPacket("Policies", "ViewAb=1,EditOwn=0"))
        Dim xMenu As New dbPacket
        xMenu.Append(New dbPacket("Item", "Type=Item,Action=Contacts(),Text=Address Book,Picture=AddressBook16,Policy=ViewAb"))
        xMenu.Append(New dbPacket("Item", "Type=Item,Action=Settings(),Text=Configuration,Policy=EditOwn"))
        xMenu.Append(New dbPacket("Item", "Type=DialDevice,Policy=Control"))
        xMenu.Append(New dbPacket("Item", "Type=Separator"))
        xMenu.Append(New dbPacket("Item", "Type=Item,Action=Phone,Text=Open <1>"))
        xMenu.Append(New dbPacket("Item", "Type=Item,Action=Quit(),Translated=1,Text=Exit <1>"))
        Dim tray As New TrayMenu
        Dim actions As New List(Of String)
        AddHandler tray.DoAction, Sub(a, v) actions.Add(a)
        Try
            tray.Initialize("Phone", xMenu, xDevice)
            Dim items = tray.TrayIcon.ContextMenuStrip.Items.Cast(Of ToolStripItem).ToList
            ' Configuration is dropped because EditOwn is 0, and the DialDevice item shows as
            ' "Dial From". "Open <1>" is shown as "Open ", while the Translated=1 item keeps its
            ' text as written.
            Assert.Equal({"Address Book", "Dial From", "", "Open ", "Exit <1>"}, items.Select(Function(i) i.Text))
            Assert.NotNull(items(0).Image)
            items(0).PerformClick()
            ' Index 4 is Exit because the Configuration item is absent.
            items(4).PerformClick()
            ' Double-clicking the tray icon raises DoAction with "DoubleClick"; the protected
            ' OnDoubleClick is called through reflection.
            GetType(NotifyIcon).GetMethod("OnDoubleClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(tray.TrayIcon, {EventArgs.Empty})
            Assert.Equal({"Contacts()", "Quit()", "DoubleClick"}, actions)
            Dim dial = CType(items(1), ToolStripMenuItem)
            Assert.True(dial.Available)
            ' The dial submenu lists both accounts; its second entry selects a2.
            dial.DropDownItems(1).PerformClick()
            Assert.Equal("a2", xDevice.GetProperty("DialDeviceId"))
        Finally
            tray.HideTrayIcon()
            xDevice.Unload()
            ' Clears the global session so that its policies do not affect other tests.
            gSession = Nothing
        End Try
    End Sub

    <Fact>
    Public Sub UiServicesParseActionsAndReachDeviceAndLync()
        ' GetParam reads a named value from inside an action's parentheses.
        Assert.Equal("201", UCClientUi.GetParam("Message(Destination=201,Type=USER)", "Destination"))
        Assert.Equal("USER", UCClientUi.GetParam("Message(Destination=201,Type=USER)", "Type"))
        Dim xDevice = NewDevice("a1")
        Try
            UCClientUi.Device = xDevice
            UCClientUi.SetAvailability("BUSY")
            ' SetAvailability is expected to reach the account, whose Log then contains
            ' "Availability".
            Assert.Contains("Availability", CType(AccountManagementGlobal.GetDevice("a1"), FakeAccount).Log)
        Finally
            xDevice.Unload()
            UCClientUi.Device = Nothing
        End Try
        Dim lync = Microsoft.Lync.Model.LyncClient.GetAutomation()
        UCClientUi.LyncDial("[4420 7946 0000)")
        ' The brackets are stripped and the number is dialled as a tel:+ URI, so "[4420 7946
        ' 0000)" becomes "tel:+4420 7946 0000".
        Assert.Equal("tel:+4420 7946 0000", lync.Conversations.Last.Participants.Single)
        ' The empty call-history database the plug-ins copy on first use, with the table they fill.
        Dim sFile As String = Text.Encoding.ASCII.GetString(UCClientUI.Resources.GetFile("ContactCache"))
        Assert.StartsWith("SQLite format 3", sFile)
        Assert.Contains("CREATE TABLE [Calls] ([Start] DATETIME, [Duration] INTEGER, [CallerTel] VARCHAR(25), [CalledTel] VARCHAR(25), [Direction] VARCHAR(1), [Missed] INTEGER, [Recorded] INTEGER)", sFile)
    End Sub
End Class
