Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports UCClient
Imports UCClient.Interfaces
Imports Communicator

''' <summary>A FakeAccount that also logs the custom data of a call, offers a configuration control and finds a contact with two numbers.</summary>
Public Class CommAccount
    Inherits FakeAccount
    Implements IDevice, UCClientUI.IList

    ''' <summary>
    ''' Logs the number and the custom data joined by "|", the form the verb tests compare against,
    ''' and always reports success.
    ''' </summary>
    Public Function MakeCallC(n As String, Optional c As String = "") As dbResult Implements IDevice.MakeCall
        Log.Add("MakeCall " & n & "|" & c) : Return New dbResult("SUCCESS")
    End Function
    ''' <summary>
    ''' Answers the three configuration names itself and passes any other name to FakeAccount's
    ''' GetProperty.
    ''' </summary>
    Public Function GetPropertyC(s As String) As Object Implements IComponent.GetProperty
        If s = "ConfigurationControl" Then Return New CommConfigControl
        If s = "Configuration" Then Return New dbPacket("Configuration", "Server=old")
        If s = "AudioConfiguration" Then Return New dbPacket("Audio", "CodecPCMA=1")
        Return GetProperty(s)
    End Function
    ''' <summary>
    ''' Logs the search type and returns the same single contact whatever the filter holds.
    ''' </summary>
    Public Function SearchC(t As String, f As dbPacket) As dbResult Implements UCClientUI.IList.Search
        Log.Add(t)
        Dim x As New dbPacket("Packet")
        x("Entities\Contact\DisplayName") = "Ann"
        ' Two numbers on one contact; the address book joins them with ", " in one column.
        x("Entities\Contact\Telephone\Work") = "+1 212 555 0100" : x("Entities\Contact\Telephone\Mobile") = "0777 123456"
        Return New dbResult("SUCCESS", x)
    End Function
End Class

''' <summary>A configuration control as the accounts write them: it reaches cmbmode and ShowAudio through ParentForm.</summary>
Public Class CommConfigControl
    Inherits UserControl
    Public Sub SetValues(x As dbPacket)
        ' As the accounts' controls fill their lists: asynchronously, on the control's handle.
        BeginInvoke(New MethodInvoker(Sub() CObj(ParentForm).cmbmode.Items.Add(x.Value("Server"))))
        ' Runs at once, unlike the list fill above, which waits until the form's message queue is
        ' pumped.
        CObj(ParentForm).ShowAudio(True)
    End Sub
    Public Function GetValues() As dbPacket
        ' A fixed result, whose Server value the settings test later finds in the saved settings
        ' file.
        Return New dbPacket("Configuration", "Id=F1,Server=new")
    End Function
End Class

''' <summary>
''' xUnit never runs tests of one collection in parallel; these tests share the program's global
''' forms and device, so they run one at a time.
''' </summary>
<Collection("Communicator")>
Public Class CommunicatorTests
    Implements IDisposable

    Private ReadOnly m_File As String = IO.Path.GetTempFileName()
    Private ReadOnly m_Account As CommAccount

    ''' <summary>Starts the program as Sub Main does, from a settings file naming a CommAccount.</summary>
    Public Sub New()
        ' The Dll element names this test assembly and the Class element CommAccount, so the
        ' program loads the test account, Id F1, as its only account.
        IO.File.WriteAllText(m_File, "<Settings><Program><DisplayName>Communicator</DisplayName></Program>" &
            "<User><Interface><Branding>NONE</Branding></Interface><Recording><UI>1</UI></Recording></User><Policies/>" &
            "<Accounts><Account><Dll>" & IO.Path.GetFileName(GetType(CommAccount).Assembly.Location) &
            "</Dll><Class>Client.Tests.CommAccount</Class><Id>F1</Id></Account></Accounts></Settings>")
        ClientApp.Start(m_File)
        m_Account = AccountManagementGlobal.GetDevice("F1")
        ' One connected and one ringing call: actions on the active call reach c1, while Answer
        ' reaches c2.
        m_Account.Conns("c1") = "Connected"
        m_Account.Conns("c2") = "Ringing"
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' ToList copies the collection first, since disposing a form removes it from OpenForms
        ' during the walk.
        For Each frm As Form In Application.OpenForms.Cast(Of Form).ToList
            ' The splash and phone forms are held in ClientApp's globals, so they are left alive
            ' and only the others are disposed.
            If frm IsNot ClientApp.gfrmSplash AndAlso frm IsNot gfrmPhone Then frm.Dispose()
        Next
        gfrmPhone.Hide()
        basCommunicator.gTrayMenu.HideTrayIcon()
        ClientApp.gDevice.Unload()
        ' SystemEvents events are static, so handlers left attached would outlive the test.
        RemoveHandler Microsoft.Win32.SystemEvents.DisplaySettingsChanged, AddressOf ClientApp.DisplaySessionOrPowerChanged
        RemoveHandler Microsoft.Win32.SystemEvents.PowerModeChanged, AddressOf ClientApp.DisplaySessionOrPowerChanged
        RemoveHandler Microsoft.Win32.SystemEvents.SessionSwitch, AddressOf ClientApp.DisplaySessionOrPowerChanged
        IO.File.Delete(m_File)
    End Sub

    Private Sub Act(sAction As String, Optional xValues As dbPacket = Nothing)
        ' Clearing first means each assertion sees only what this one action logged.
        m_Account.Log.Clear()
        basCommunicator.DoAction(sAction, xValues)
    End Sub

    Private Shared Function Open(Of T As Form)() As T
        ' OpenForms lists forms in the order they opened, so Last is the newest of that type.
        Return Application.OpenForms.OfType(Of T).Last
    End Function

    Private Shared Sub Invoke(o As Object, sMethod As String, ParamArray args() As Object)
        ' Only non-public instance methods are searched, for protected handlers such as WndProc
        ' and OnMouseEnter; for a public name GetMethod returns Nothing and the call fails.
        o.GetType.GetMethod(sMethod, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(o, args)
    End Sub

    <Fact>
    Public Sub StartLoadsTheAccountAndPutsUpTheTrayMenu()
        Assert.Equal("Phone Splash Screen", ClientApp.gfrmSplash.Text)
        Assert.True(ClientApp.gfrmSplash.IsHandleCreated)
        ' The first six log entries fix the order in which Start calls into the account.
        Assert.Equal({"Init", "Branding", "Branding2", "Session", "Audio", ""}, m_Account.Log.Take(6))
        Assert.Same(ClientApp.gDevice, UCClientUI.UCClientUi.Device)
        Dim oItems = basCommunicator.gTrayMenu.TrayIcon.ContextMenuStrip.Items.Cast(Of ToolStripItem)
        Assert.Equal("Exit Communicator", oItems.Last.Text)
        ' The Softphone item (action SoftPhone()) shows the phone.
        oItems.First(Function(i) i.Text = "Softphone").PerformClick()
        Assert.True(gfrmPhone.Visible)
        ' Help shows its page in a message box, as the windows' help button does.
        Dim sBox As String = ""
        ' A WinForms timer ticks on the UI thread even while a modal box runs its own message
        ' loop, so it can close the box that PerformClick below waits on.
        Dim t As New Timer With {.Interval = 100}
        AddHandler t.Tick, Sub()
                               For Each f In Application.OpenForms.Cast(Of Form).Where(Function(x) x.Modal).ToArray
                                   sBox &= f.GetType.Name : f.Close()
                               Next
                           End Sub
        t.Start()
        oItems.First(Function(i) i.Text = "Help").PerformClick()
        ' Reached only after PerformClick returns, that is after the timer closed the box.
        t.Dispose()
        Assert.Equal("MessageBoxForm", sBox)
    End Sub

    <Fact>
    Public Sub AnAccountsErrorIsShownAsABalloon()
        m_Account.Fire(New dbPacket("Device", "Event=ERROR,Text=No licence"))
        ' Lets queued window messages run so the balloon exists before it is looked for.
        Application.DoEvents()
        Assert.Equal("No licence", Application.OpenForms.Cast(Of Form).Single(Function(f) f.GetType.Name = "BalloonWindow").Text)
    End Sub

    <Fact>
    Public Sub SplashTakesDialByCopyData()
        Dim sText As String = "Dial(201)"
        Dim pText As IntPtr = Marshal.StringToHGlobalUni(sText)
        ' Three pointer-sized slots hold a WM_COPYDATA structure: a data word, the byte count and
        ' the text pointer; on 64-bit the Int32 count sits in the padded middle slot.
        Dim pData As IntPtr = Marshal.AllocHGlobal(IntPtr.Size * 3)
        Try
            Marshal.WriteIntPtr(pData, 0, New IntPtr(Process.GetCurrentProcess.Id))
            ' The count is in bytes of UTF-16 text, 2 per character: "Dial(201)" has 9 characters,
            ' so 18.
            Marshal.WriteInt32(pData, IntPtr.Size, sText.Length * 2)
            Marshal.WriteIntPtr(pData, IntPtr.Size * 2, pText)
            m_Account.Log.Clear()
            ' 0x4A is WM_COPYDATA; WndProc is called directly, so the message is handled before
            ' Finally frees the buffers.
            Invoke(ClientApp.gfrmSplash, "WndProc", Message.Create(ClientApp.gfrmSplash.Handle, &H4A, New IntPtr(Process.GetCurrentProcess.Id), pData))
        Finally
            Marshal.FreeHGlobal(pText)
            Marshal.FreeHGlobal(pData)
        End Try
        Assert.Equal({"MakeCall 201|"}, m_Account.Log)
    End Sub

    <Fact>
    Public Sub VerbsAreParsedAsTheCallersWriteThem()
        ' Worked cases: "[" becomes "+", dashes drop out, the verb and the Custom key match in any
        ' case, spaces are kept, and an unnamed second argument is not taken as custom data.
        For Each c In {({"Dial([44 20 7946,custom=abc)", "MakeCall +44 20 7946|abc"}), ({"dialui(0-800)", "MakeCall 0800|"}),
                       ({"Dial(123,abc)", "MakeCall 123|"}), ({"DIAL(12 34,Custom=x y)", "MakeCall 12 34|x y"})}
            Act(c(0))
            Assert.Equal(c(1), m_Account.Log.Single)
        Next
        Act("SendDigits(456)")
        ' Digits go to c1, the connected call, not to the ringing c2.
        Assert.Equal("c1 456", m_Account.Log.Single)
        Act("Contacts(smith)")
        Assert.Equal("smith", Open(Of frmAB).txtWho.Text)
        Act("NoSuchVerb(1)")
        Act("Click")
        ' An unknown verb and a bare Click reach no account call.
        Assert.Empty(m_Account.Log)
    End Sub

    <Fact>
    Public Sub CallControlAndRecordingReachTheCallsAccount()
        ' With a held call as well, each action goes to the connection in the matching state:
        ' Answer to the ringing c2, Unhold to the held c3, the rest to the connected c1.
        m_Account.Conns("c3") = "Held"
        For Each c In {({"Answer()", "c2"}), ({"Hangup()", "c1"}), ({"Hold()", "c1"}), ({"Unhold()", "c3"}),
                       ({"RecordSuspend()", "c1"}), ({"RecordResume()", "c1"}), ({"SetData(order 42)", "Connection F1 order 42"})}
            Act(c(0))
            Assert.Equal(c(1), m_Account.Log.Single)
        Next
        Act("SendDigits(digits=123)")
        Assert.Equal("c1 123", m_Account.Log.Single)
        Assert.Equal("123", Open(Of frmDtmf).txtDigits.Text)
        Act("SendDigits(4)")
        ' A second send adds to the open DTMF window: "123" then "4" gives "1234", and Single
        ' fails if another window opened.
        Assert.Equal("1234", Application.OpenForms.OfType(Of frmDtmf).Single.txtDigits.Text)
    End Sub

    <Fact>
    Public Sub PhoneVerbsShowThePhoneWherePolicyAllows()
        UCClientUI.UCClientUi.gSession = New dbSession(New dbPacket("Policies", "Presence=0"))
        ' With Presence=0 these three verbs leave the phone hidden, while ShowCall and Contact
        ' below still show it.
        For Each sVerb In {"Phone()", "DoubleClick", "Presence()"}
            Act(sVerb)
            Assert.False(gfrmPhone.Visible)
        Next
        Act("ShowCall()")
        Assert.True(gfrmPhone.Visible)
        gfrmPhone.Hide()
        Act("Contact(ConnectionId=c1,Destination=201)")
        Assert.True(gfrmPhone.Visible)
        ' The account receives the whole verb text followed by its Destination value.
        Assert.Equal("Contact(ConnectionId=c1,Destination=201) 201", m_Account.Log.Single)
        Assert.True(gfrmPhone.ShowInTaskbar)
    End Sub

    <Fact>
    Public Sub MakeCallAndFeatureDialogsReachTheAccount()
        Act("MakeCall()")
        Dim frm = Open(Of frmMakeCall)()
        Assert.Equal("Make Call", frm.Text)
        ' The dash is stripped before dialling, so "020-7946" is sent as "0207946".
        frm.txtNumber.Text = "020-7946"
        frm.btnOK.PerformClick()
        Assert.Equal("MakeCall 0207946|", m_Account.Log.Single)
        ' Forwarding reuses the Make Call dialog under another caption, and OK sends the number to
        ' the account's Forward feature.
        Act("Feature(Forward)")
        frm = Open(Of frmMakeCall)()
        Assert.Equal("Call Forwarding", frm.Text)
        frm.txtNumber.Text = "201"
        frm.btnOK.PerformClick()
        Assert.Equal("Forward 201", m_Account.Log.Single)
    End Sub

    <Fact>
    Public Sub AddressBookSearchesAndRemembersItsPlace()
        Act("Contacts()")
        Dim frm = Open(Of frmAB)()
        Assert.Empty(m_Account.Log)
        ' Tel carries spaces, which the search box loses ("201"), and DeviceId picks the account
        ' in the device list.
        Dim xValues As New dbPacket("Values", "Tel= 201 ,DeviceId=F1")
        Act("MultiAction()", xValues)
        Assert.Equal("201", frm.txtWho.Text)
        Assert.True(frm.pnlAdvanced.Visible)
        Assert.Equal("F1", CType(frm.cmbDevice.SelectedItem, dbPacket).Id)
        Assert.Equal("Contact", m_Account.Log.Single)
        Assert.Equal("+1 212 555 0100, 0777 123456", frm.ABResults.Items(0).SubItems(1).Text)
        frm.SetBounds(40, 50, 400, 300)
        frm.Close()
        ' Reopening, even with a new term, puts the window back at the bounds it had when closed.
        Act("Contacts(x)")
        Assert.Equal(New Drawing.Rectangle(40, 50, 400, 300), Open(Of frmAB).Bounds)
    End Sub

    <Fact>
    Public Sub HistoriesListTheCalls()
        Act("CallHistory()")
        Assert.Equal("List", m_Account.Log.Single)
        Dim xValues As New dbPacket("Values", "Name=Bob")
        xValues.Value("Filter\Telephone") = "201"
        Act("OtherHistory()", xValues)
        Assert.Equal("Call History: Bob", Open(Of frmCallHistory).Text)
        Assert.Equal("List", m_Account.Log.Single)
    End Sub

    <Fact>
    Public Sub MessagingVerbsOpenWindowsAndMarkRead()
        Act("Messages()")
        Assert.True(Open(Of frmMsgHistory).Visible)
        Assert.Equal("List", m_Account.Log.Single)
        ' The Values of the Message action fill the chat history as "ShortName: Text".
        Act("Message(Destination=201)", New dbPacket("Values", "ShortName=bob,Text=hi"))
        Assert.Equal("Chat: 201", Open(Of frmChat).Text)
        Assert.Contains("bob: hi", Open(Of frmChat).txtHistory.Text)
        Act("NewMessage()", New dbPacket("Values", "Destination=202"))
        Assert.Equal("Chat: 202", Open(Of frmChat).Text)
        Act("SetRead(Id=7)")
        Assert.Equal("7", m_Account.Log.Single)
    End Sub

    <Fact>
    Public Sub ProfileAndLyncDial()
        Act("SetProfile(BUSY)")
        Assert.Equal("Availability", m_Account.Log.Single)
        ' "[" becomes "+", and the number reaches the Lync client as a tel: URI on the newest
        ' conversation.
        Act("LyncDial([4420)")
        Assert.Equal("tel:+4420", Microsoft.Lync.Model.LyncClient.GetAutomation().Conversations.Last.Participants.Single)
    End Sub

    <Fact>
    Public Sub SettingsOpenTheAccountsControlAndSaveIt()
        Act("Settings()", New dbPacket("Values", "Caption=Setup"))
        ' Runs the list fill that CommConfigControl queued with BeginInvoke; without it cmbmode
        ' would still be empty.
        Application.DoEvents()
        Dim frm = Open(Of frmConfig)()
        Assert.Equal("Setup", frm.Text)
        Assert.Equal("old", frm.cmbmode.Items(0))
        Assert.True(frm.pnlAudio.Visible)
        frm.btnAudio.PerformClick()
        ' OK re-initialises the account, so Init is the last log entry, and writes the control's
        ' and the audio values into the settings file.
        frm.btnOK.PerformClick()
        Assert.Equal("Init", m_Account.Log.Last)
        Assert.Contains("<Server>new</Server>", IO.File.ReadAllText(m_File))
        Assert.Contains("<Audio><CodecPCMA>1</CodecPCMA></Audio>", IO.File.ReadAllText(m_File))
    End Sub

    <Fact>
    Public Sub RolloverShowsTheBrandedPictureOfEachState()
        ' The two images differ in width, 3 and 5, so Image.Width tells which picture the control
        ' shows.
        Dim sEnabled As String = IO.Path.GetTempFileName(), sHover As String = IO.Path.GetTempFileName()
        Try
            Using b1 As New Drawing.Bitmap(3, 3), b2 As New Drawing.Bitmap(5, 5)
                b1.Save(sEnabled, Drawing.Imaging.ImageFormat.Png) : b2.Save(sHover, Drawing.Imaging.ImageFormat.Png)
            End Using
            ' Pictures are looked up as the RolloverImage value plus the state, so "btn" picks
            ' btnEnabled and btnHover.
            libBranding.gBranding = New Branding(New dbPacket("Branding", "btnEnabled=" & sEnabled & ",btnHover=" & sHover))
            Using ctl As New ctlRollover
                ctl.RolloverImage = "btn"
                Assert.Equal(3, ctl.Image.Width)
                Invoke(ctl, "OnMouseEnter", EventArgs.Empty)
                Assert.Equal(5, ctl.Image.Width)
                ' No Click picture: the Hover one.
                Invoke(ctl, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0))
                Assert.Equal(5, ctl.Image.Width)
                Invoke(ctl, "OnMouseLeave", EventArgs.Empty)
                Assert.Equal(3, ctl.Image.Width)
            End Using
        Finally
            ' Puts back an empty global branding so later tests don't see these pictures.
            libBranding.gBranding = New Branding(New dbPacket("Branding"))
        End Try
    End Sub
End Class
