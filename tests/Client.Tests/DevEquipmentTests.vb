Imports System.Reflection
Imports System.Windows.Forms
Imports UCClient

' devEquipment, loaded through UCClient's loader, on the PBX stand-in (stubs/Equipment, equBroadsoft3),
' the licence stand-in (stubs/Licensing, refuses) and the XSI stand-in (stubs/BroadWorksXsi). Apart from the
' licence refusal itself, the tests begin behind the licence checks (after Load's and READY's).
Public Class DevEquipmentTests
    Implements IDisposable

    ''' <summary>
    ''' IBranding built from a "Name=Value,..." string: GetText and GetInteger look the name up in
    ''' that packet and pass the caller's default to the lookup, while GetImage and GetProperty
    ''' always return Nothing and Id is always "TEST".
    ''' </summary>
    Private Class Branding
        Implements UCClient.Interfaces.IBranding
        Private ReadOnly m_Values As dbPacket
        Public Sub New(sValues As String)
            m_Values = New dbPacket("Branding", sValues)
        End Sub
        Public ReadOnly Property Id As String Implements Interfaces.IBranding.Id
            Get
                Return "TEST"
            End Get
        End Property
        Public Function GetText(sName As String, Optional sDefault As String = "") As String Implements Interfaces.IBranding.GetText
            Return m_Values.Value(sName, sDefault)
        End Function
        Public Function GetInteger(sName As String, Optional iDefault As Integer = 0) As Integer Implements Interfaces.IBranding.GetInteger
            ' CInt converts whatever the lookup returns, stored text included, so a non-numeric
            ' stored value throws InvalidCastException rather than yielding iDefault.
            Return CInt(m_Values.Value(sName, iDefault))
        End Function
        Public Function GetImage(sName As String) As Drawing.Image Implements Interfaces.IBranding.GetImage
            Return Nothing
        End Function
        Public Function GetProperty(sName As String) As Object Implements Interfaces.IBranding.GetProperty
            Return Nothing
        End Function
    End Class

    ''' <summary>
    ''' Private instance members of the device and the driver are reached by reflection with these
    ''' flags, which is how the tests step past the licence checks.
    ''' </summary>
    Private Const F As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance
    ''' <summary>
    ''' Created fresh in the constructor, so each Fact gets its own device, driver, configuration
    ''' and event list.
    ''' </summary>
    Private ReadOnly m_Dev As devEquipment.Device
    Private ReadOnly m_Pbx As New equBroadsoft3.Equipment
    ''' <summary>
    ''' Device and driver are initialized from this one packet; the call-settings test changes its
    ''' Password and initializes the device again with it.
    ''' </summary>
    Private ReadOnly m_Config As New dbPacket("Configuration", "Id=equtest,Equipment=equBroadsoft3,Device=201,User=alice@example.com,XsiActions=http://127.0.0.1:8462,Password=" & Common.EncodeText("secret"))
    ''' <summary>
    ''' Every DeviceEvent and PeerEvent, in the order raised; Ev searches it from the newest entry
    ''' back.
    ''' </summary>
    Private ReadOnly m_Events As New List(Of dbPacket)

    Public Sub New()
        ' Branding and Branding2 are set before Initialize, and the event handlers are attached
        ' after it, so events raised during Initialize are not recorded.
        m_Dev = AccountManagementGlobal.CreateDevice("devEquipment.dll", "devEquipment.Device")
        ' The display name matches the Software\EquTest key that the licence tests write their
        ' serial under.
        m_Dev.SetProperty("Branding", New Branding("ApplicationDisplayName=EquTest,LicensingServer=http://127.0.0.1:8471,Licensing=SERVICECHECK"))
        m_Dev.SetProperty("Branding2", Nothing)
        Assert.True(m_Dev.Initialize(m_Config).Success)
        AddHandler m_Dev.DeviceEvent, Sub(p) m_Events.Add(p.Clone(""))
        AddHandler m_Dev.PeerEvent, Sub(p) m_Events.Add(p.Clone(""))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Only the driver is disconnected here; the device is not unloaded.
        m_Pbx.Disconnect()
    End Sub

    ''' <summary>The last event whose values match "Name=Value,..."; fails when there is none.</summary>
    Private Function Ev(sMatch As String) As dbPacket
        ' Each sub-packet of xMatch is one wanted Name=Value pair; an event matches when every
        ' named value, read as text, equals the wanted text.
        Dim xMatch As New dbPacket("M", sMatch)
        ' Walking backwards returns the latest match, e.g. the newest CONNECTIONUPDATE with
        ' State=HELD for that id. Ev does not wait, so the event must already be in the list.
        For i As Integer = m_Events.Count - 1 To 0 Step -1
            If xMatch.SubPackets.All(Function(v) CStr(m_Events(i).Value(v.XmlElement.Name)) = v.InnerText) Then Return m_Events(i)
        Next
        ' The failure text lists every recorded event's XML, so the mismatch shows in the test
        ' output.
        Throw New Xunit.Sdk.XunitException("No event " & sMatch & " in " & String.Join(" ", m_Events.Select(Function(p) p.OuterXml)))
    End Function

    ''' <summary>Behind the licence checks: the PBX connected, the device on line 201 and told CONNECTED.</summary>
    Private Sub Connected()
        ' The driver is connected before the device is attached, so the device never sees the
        ' driver's own CONNECTED or READY.
        m_Pbx.Initialize(m_Config)
        m_Pbx.Connect() ' its CONNECTED/READY reach no device yet
        Dim t As Type = GetType(devEquipment.Device)
        ' FirstLoad is called directly to open call history and contacts, which the history and
        ' contact tests use.
        t.GetMethod("FirstLoad", F).Invoke(m_Dev, Nothing) ' call history and contacts, as Load opens them
        ' The driver must be in m_Equipment before the handler below runs, since the CONNECTED
        ' update is handled against it.
        t.GetProperty("m_Equipment", F).SetValue(m_Dev, m_Pbx)
        t.GetField("m_Device", F).SetValue(m_Dev, "201")
        t.GetField("m_Ready", F).SetValue(m_Dev, True)
        ' A hand-built EQUIPMENT UPDATE with the nested value Values\State=CONNECTED is fed to the
        ' device's private handler, as if the driver had raised it.
        t.GetMethod("m_Equipment_EquipmentEvent", F).Invoke(m_Dev, {New dbPacket("Packet", "Entity=EQUIPMENT,Event=UPDATE,Values\State=CONNECTED")})
    End Sub

    ''' <summary>Line 201 calls line 202 through the device, and 202 answers; returns 201's connection id.</summary>
    Private Function Answered() As String
        ' MakeCall returns 201's connection id in "Connection"; the far end's id is the same text
        ' with ".201" replaced by ".202".
        Dim r As dbResult = m_Dev.MakeCall("202")
        Assert.True(r.Success, r.ErrorText)
        m_Pbx.ConnectionCommand(New dbPacket("Packet", "Device=202,Command=Answer,Connection=" & Replace(r("Connection"), ".201", ".202")))
        ' Confirms the device reported 201's side as CONNECTED after 202 answered through the
        ' driver.
        Ev("Event=CONNECTIONUPDATE,State=CONNECTED,ConnectionId=" & r("Connection"))
        Return r("Connection")
    End Function

    <Fact>
    Public Sub LoadIsRefusedByTheLicenceServiceWithOrWithoutASerial()
        ' The licence service is started inside the test and stopped in Finally, so no other test
        ' finds it listening.
        Dim oService As New LicenceService
        oService.Start()
        Try
            ' The driver equBroadsoft3 is handed in as Load would create it (beside the program, which a test runner is not).
            GetType(devEquipment.Device).GetProperty("m_Equipment", F).SetValue(m_Dev, m_Pbx)
            ' Both an empty serial and "S-1" are tried; each Load must be refused with
            ' NOPERMISSION.
            For Each sSerial As String In {"", "S-1"}
                Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\EquTest").SetValue("Serial", sSerial)
                Assert.Equal("NOPERMISSION", m_Dev.Load().ErrorCode)
                ' The latest request to the service carries exactly the stored serial, the empty
                ' one included.
                Assert.Equal(sSerial, oService.Requests.Last()("Serial"))
            Next
            ' After the refusals the driver is left disconnected.
            Assert.Equal("Disconnected", m_Pbx.GetProperty("Status"))
        Finally
            oService.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub ReadyIsRefusedByTheLicenceServiceAndOfflineByItsCachedAnswer()
        ' The serial is stored before READY, so the licence request made on READY carries "S-1".
        Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\EquTest").SetValue("Serial", "S-1")
        Connected()
        Dim oReady As New dbPacket("Packet", "Entity=EQUIPMENT,Event=READY,ShortName=201")
        ' The line's number sets the dial plan before the licence is asked: a New York line dials its own area in 7 digits.
        CType(GetType(equBroadsoft3.Equipment).GetField("m_Pbx", F).GetValue(m_Pbx), dbPacket)("LocationNumber") = "+12125550100"
        GetType(devEquipment.Device).GetField("m_DeviceLocation", F).SetValue(m_Dev, True)
        Dim tGlobal As Type = GetType(devEquipment.Device).Assembly.GetType("devEquipment.devEquipmentGlobal") ' Areas.lib beside the plug-in, as beside the program
        ' gCurrPath is the plug-in's own directory with a trailing backslash, where Areas.lib is
        ' found.
        tGlobal.GetField("gCurrPath").SetValue(Nothing, IO.Path.GetDirectoryName(GetType(devEquipment.Device).Assembly.Location) & "\")
        Dim oService As New LicenceService
        oService.Start()
        Try
            ' READY is delivered through the same private handler the driver's events go through,
            ' while the licence service is running.
            GetType(devEquipment.Device).GetMethod("m_Equipment_EquipmentEvent", F).Invoke(m_Dev, {oReady})
            Assert.Equal("S-1", oService.Requests.Last()("Serial"))
            ' From a 212 line, "212 555 1234" comes back as "5551234": the own area code is
            ' dropped and seven digits remain.
            Assert.Equal("5551234", CType(m_Dev, devEquipment.Device).ExternalNo("212 555 1234"))
        Finally
            oService.Stop()
        End Try
        ' The NOLICENSE state was already recorded during READY, so checking it after the service
        ' stopped is enough.
        Ev("Event=STATEUPDATE,State=NOLICENSE")
        Assert.Equal("Disconnected", m_Pbx.GetProperty("Status"))
        ' The service is gone: the answer kept from its last reply refuses as the reply did.
        m_Events.Clear()
        ' The refused licence had disconnected the driver, so it is reconnected before the second
        ' READY.
        m_Pbx.Connect()
        GetType(devEquipment.Device).GetMethod("m_Equipment_EquipmentEvent", F).Invoke(m_Dev, {oReady})
        ' With no service listening, the kept answer still refuses: the ERROR text contains "No"
        ' and the state again becomes NOLICENSE.
        Assert.Contains("No", Ev("Event=ERROR")("Text"))
        Ev("Event=STATEUPDATE,State=NOLICENSE")
        Assert.Equal("Disconnected", m_Pbx.GetProperty("Status"))
    End Sub

    <Fact>
    Public Sub UnloadUnmonitorsAndDisconnects()
        Connected()
        Assert.True(m_Dev.Unload().Success)
        Assert.Equal("Disconnected", m_Pbx.GetProperty("Status"))
        Assert.False(m_Pbx.Unmonitor("201", "").Success) ' already unmonitored by the device
    End Sub

    <Fact>
    Public Sub CallIsMadeHeldAndHungUp()
        Connected()
        Dim sId As String = Answered()
        ' Unhold on a connected call that was never held is refused with NOENTITY.
        Assert.Equal("NOENTITY", m_Dev.Unhold(sId).ErrorCode) ' not held
        Assert.True(m_Dev.Hold(sId).Success)
        Ev("Event=CONNECTIONUPDATE,State=HELD,ConnectionId=" & sId)
        Assert.True(m_Dev.Unhold(sId).Success)
        Assert.True(m_Dev.Hangup(sId).Success)
        ' Hanging up removes the connection and, with no call left, puts the device ONHOOK.
        Ev("Event=CONNECTIONREMOVE,ConnectionId=" & sId)
        Ev("Event=STATEUPDATE,State=ONHOOK")
    End Sub

    <Fact>
    Public Sub IncomingCallIsAnsweredAndSentDigitsThroughItsActionsThenTransferred()
        Connected()
        ' Ring returns the id of the connection at 201; its RINGING event carries the caller's
        ' number under Call\CallerContact\Tel.
        Dim sId As String = m_Pbx.Ring("01632960999", "201")
        Dim xRing As dbPacket = Ev("Event=CONNECTIONUPDATE,State=RINGING,ConnectionId=" & sId)
        Assert.Equal("01632960999", xRing.Value("Call\CallerContact\Tel"))
        ' Hangup on a call that is still ringing is refused with NOENTITY.
        Assert.Equal("NOENTITY", m_Dev.Hangup(sId).ErrorCode) ' ringing, not connected
        ' Actions run as text "Name(,ConnectionId=...)"; the second argument carries extra input,
        ' here none.
        m_Dev.ConnectionCommand("Answer(,ConnectionId=" & sId & ")", "")
        Ev("Event=CONNECTIONUPDATE,State=CONNECTED,ConnectionId=" & sId)
        ' The digits "12#" go in the second argument and come back as the Digits value of a
        ' CONNECTIONUPDATE.
        m_Dev.ConnectionCommand("SendDigits(,ConnectionId=" & sId & ")", "12#")
        Ev("Event=CONNECTIONUPDATE,Digits=12#,ConnectionId=" & sId)
        Assert.True(m_Dev.TransferBlind(sId, "203").Success)
        Ev("Event=CONNECTIONREMOVE,ConnectionId=" & sId)
    End Sub

    <Fact>
    Public Sub RingingCallIsDeflected()
        Connected()
        Dim sId As String = m_Pbx.Ring("01632960999", "201")
        ' Deflecting to 202 removes the call from 201; monitoring 202 afterwards shows the call
        ' ringing there as peer Dev202.
        Assert.True(m_Dev.Deflect(sId, "202").Success)
        Ev("Event=CONNECTIONREMOVE,ConnectionId=" & sId)
        Assert.True(m_Dev.MonitorPeer("202").Success)
        Assert.Equal("RINGING", Ev("Event=PEERUPDATE,Id=Dev202").Value("State"))
    End Sub

    <Fact>
    Public Sub ConsultationIsConferencedThenTransferred()
        Connected()
        Dim sOther As String = m_Pbx.Ring("01632960999", "201")
        Assert.True(m_Dev.Answer(sOther).Success)
        ' SetupTransfer holds the original call and dials 202; the consultation's id is in
        ' r("Connection").
        Dim r As dbResult = m_Dev.SetupTransfer(sOther, "202")
        Assert.True(r.Success, r.ErrorText)
        Ev("Event=CONNECTIONUPDATE,State=HELD,ConnectionId=" & sOther)
        m_Pbx.ConnectionCommand(New dbPacket("Packet", "Device=202,Command=Answer,Connection=" & Replace(r("Connection"), ".201", ".202")))
        ' The Conference action takes the consultation as ConnectionId and the held call as
        ' HeldConnectionId; the consultation is removed and the held call becomes CONNECTED again.
        m_Dev.ConnectionCommand("Conference(,ConnectionId=" & r("Connection") & ",HeldConnectionId=" & sOther & ")", "")
        Ev("Event=CONNECTIONREMOVE,ConnectionId=" & r("Connection"))
        Ev("Event=CONNECTIONUPDATE,State=CONNECTED,ConnectionId=" & sOther)
        Dim r2 As dbResult = m_Dev.SetupTransfer(sOther, "203")
        ' A second consultation, to 203, is completed at once; completing removes the original
        ' call.
        Assert.True(m_Dev.TransferComplete(sOther, r2("Connection")).Success)
        Ev("Event=CONNECTIONREMOVE,ConnectionId=" & sOther)
    End Sub

    <Fact>
    Public Sub PeersFeaturesAndAgentsGoThroughTheEquipment()
        Connected()
        ' The driver offers three peers.
        Assert.Equal(3, m_Dev.GetPeers().Count)
        Assert.True(m_Dev.Feature("DND", "ON").Success)
        Assert.Equal("ON", Ev("Event=ACCOUNTUPDATE").Value("DND"))
        ' A login with "0000" as the third argument is refused with NOPERMISSION; "1234" is
        ' accepted.
        Assert.Equal("NOPERMISSION", m_Dev.AgentLogin("a1", "Sales", "0000").ErrorCode)
        Assert.True(m_Dev.AgentLogin("a1", "Sales", "1234").Success)
        Assert.True(m_Dev.AgentChangeState("a1", "Break").Success)
        ' The agent state "Break" is reported in upper case as BREAK.
        Assert.Equal("BREAK", Ev("Event=ACCOUNTUPDATE").Value("AgentState"))
        Assert.True(m_Dev.AgentLogout("a1", "Sales").Success)
    End Sub

    <Fact>
    Public Sub CallsOfMoreThanTwoSecondsArePagedFromTheHistory()
        Connected()
        ' Call a is held while call b talks; the sleeps keep both calls over two seconds and start
        ' b more than a second after a.
        Dim a As String = m_Pbx.Ring("01632960111", "201")
        m_Dev.Answer(a) : m_Dev.Hold(a)
        Threading.Thread.Sleep(1100)
        Dim b As String = m_Pbx.Ring("01632960222", "201")
        m_Dev.Answer(b)
        Threading.Thread.Sleep(3100)
        m_Dev.Hangup(b) : m_Dev.Unhold(a) : m_Dev.Hangup(a)
        ' Ev does not wait, so CONNECTIONCOMPLETE must already have been raised when the hangups
        ' return.
        Ev("Event=CONNECTIONCOMPLETE")
        ' One entry per page: page 1 holds b, the call that started later though it ended first,
        ' and page 2 holds a.
        Dim p1 As dbResult = m_Dev.GetCalls(New dbPacket("Filter"), 1, 1), p2 As dbResult = m_Dev.GetCalls(New dbPacket("Filter"), 1, 2)
        Assert.Equal("01632960222", p1.FirstEntity.Value("CallHistory\CallerTel"))
        Assert.Equal("01632960111", p2.FirstEntity.Value("CallHistory\CallerTel"))
    End Sub

    <Fact>
    Public Sub ContactsAreSavedFoundAndDeleted()
        Connected()
        ' The GUID keeps the name unique across runs, since contacts persist; the search below
        ' uses only its second word, the GUID.
        Dim sName As String = "Zed " & Guid.NewGuid.ToString("N")
        Dim r As dbResult = m_Dev.Save("Contact", "", New dbPacket("Contact", "Contact=" & sName & ",Telephone\Phone1=0163296055"))
        Assert.True(r.Success)
        Ev("Event=CONTACTUPDATE")
        Dim f As dbResult = m_Dev.Search("Contact", New dbPacket("Filter", "Who=" & sName.Split(" "c)(1)))
        Assert.Equal(sName, f.FirstEntity.Value("DisplayName"))
        Assert.True(m_Dev.Delete("Contact", r.Packet.Value("Id")).Success)
        ' With the contact deleted, the same search reports no success.
        Assert.False(m_Dev.Search("Contact", New dbPacket("Filter", "Who=" & sName.Split(" "c)(1))).Success)
    End Sub

    <Fact>
    Public Sub ReadyMigratesLocalContactsToTheEquipmentAddressBook()
        Connected()
        Dim sName As String = "Mig " & Guid.NewGuid.ToString("N")
        ' The contact is saved while the branding has no DeviceAb, before the migration is
        ' switched on below.
        Dim sId As String = m_Dev.Save("Contact", "", New dbPacket("Contact", "Contact=" & sName)).Packet.Value("Id")
        m_Dev.SetProperty("Branding", New Branding("ApplicationDisplayName=EquTest,LicensingServer=http://127.0.0.1:8471,DeviceAb=1"))
        m_Dev.SetProperty("Branding2", Nothing)
        ' Migration "0" under Software\UC, with DeviceAb=1 in the branding, lets READY migrate;
        ' the flag reads "1" afterwards.
        Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\UC").SetValue("Migration", "0")
        Dim oService As New LicenceService
        oService.Start()
        Try
            GetType(devEquipment.Device).GetMethod("m_Equipment_EquipmentEvent", F).Invoke(m_Dev, {New dbPacket("Packet", "Entity=EQUIPMENT,Event=READY,ShortName=201")})
        Finally
            oService.Stop()
        End Try
        Assert.Equal("1", Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\UC").GetValue("Migration"))
        ' DeviceAb goes back to 0 before the contact is deleted by id through the device.
        m_Dev.SetProperty("Branding", New Branding("DeviceAb=0"))
        m_Dev.SetProperty("Branding2", Nothing)
        m_Dev.Delete("Contact", sId)
        ' The refused licence disconnected the PBX; read its address book without the device.
        GetType(devEquipment.Device).GetProperty("m_Equipment", F).SetValue(m_Dev, Nothing)
        m_Pbx.Connect()
        ' The driver's address book still holds the contact under the same id, found with the
        ' driver's own Search feature.
        Assert.Equal(sName, m_Pbx.FeatureCommand(New dbPacket("Packet", "Feature=Search,Filter\Id=" & sId)).FirstEntity.Value("Contact"))
    End Sub

    <Fact>
    Public Sub ConfigurationScreensRoundTripTheSettings()
        For Each sScreen As String In {"Configuration1", "Configuration2", "Configuration3"}
            ' Late-bound: the screen is an Object, so SetValues and GetValues are resolved at run
            ' time.
            Dim oScreen As Object = m_Dev.GetProperty(sScreen)
            Using frm As New Form
                ' The screen is placed on a shown form before SetValues, so its controls exist
                ' when the values are filled in.
                frm.Controls.Add(oScreen)
                frm.Show()
                oScreen.SetValues(m_Config.Clone(""))
                Dim x As dbPacket = oScreen.GetValues()
                ' Configuration3 returns the Device; the other two return the Password, which must
                ' decode back to "secret".
                If sScreen = "Configuration3" Then Assert.Equal("201", x("Device")) Else Assert.Equal("secret", Common.DecodeText(x("Password")))
            End Using
        Next
    End Sub

    <Fact>
    Public Sub CallSettingsAreSavedToXsiAndReadBack()
        ' The XSI server listens on the address given as XsiActions in m_Config, and is stopped in
        ' Finally.
        Dim oXsi As New XsiServer("http://127.0.0.1:8462/")
        Try
            Connected()
            Settings(Sub(c)
                         c("chkForwardAll").Checked = True : c("txtForwardAll").Text = "0163296001"
                         ' The grid row holds a number, four checkbox cells and a name; the name
                         ' is cell 5, read back below.
                         CType(c("grdAnywhere"), DataGridView).Rows.Add("0163296002", True, False, False, True, "Mobile")
                         c("txtRemote").Text = "0163296003" : c("chkDnd").Checked = True
                         c("txtInAlso").Text = "0163296004" : c("txtOutEmail").Text = "a@example.com"
                         c("txtBusyExclude1").Text = "0163296005" : c("txtUnavailForward").Text = "0163296006"
                         ' The new password is typed twice with "&" in it; the dialog reports
                         ' success through an ERROR event whose Text contains "Password changed".
                         c("txtOldPassword").Text = "secret" : c("txtNewPassword").Text = "s&cret2" : c("txtNewPassword2").Text = "s&cret2"
                         CType(c("OK"), Button).PerformClick()
                     End Sub)
            Assert.Contains("Password changed", Ev("Event=ERROR")("Text"))
            ' The forwarding change is stored on the XSI server under the user's
            ' services/callforwardingalways, with active read in the BroadWorks XSI namespace.
            Assert.Equal("true", oXsi.Stored("alice@example.com", "services/callforwardingalways").DocumentElement("active", "http://schema.broadsoft.com/xsi").InnerText)
            m_Config.Value("Password") = "s&cret2"
            ' The device is initialized again with the changed password before reopening the
            ' dialog.
            m_Dev.Initialize(m_Config)
            Dim s As String = ""
            Settings(Sub(c)
                         s = c("txtForwardAll").Text & CType(c("chkDnd"), CheckBox).Checked & CType(c("grdAnywhere"), DataGridView).Rows(0).Cells(5).Value & c("txtRemote").Text &
                             c("txtInAlso").Text & c("txtOutEmail").Text & c("txtBusyExclude1").Text & c("txtUnavailForward").Text
                         CType(c("Cancel"), Button).PerformClick()
                     End Sub)
            ' Each value comes back in order; the checkbox joins as "True" and the grid's name
            ' cell as "Mobile".
            Assert.Equal("0163296001TrueMobile01632960030163296004a@example.com01632960050163296006", s)
        Finally
            oXsi.Stop()
        End Try
    End Sub

    ''' <summary>Opens the call-settings dialog (Feature CallSettings, modal) and runs f on its controls once it shows.</summary>
    Private Sub Settings(f As Action(Of Func(Of String, Object)))
        ' A Windows Forms timer ticks on the message loop that the modal dialog runs, so it fires
        ' while Feature below is still blocked.
        Dim t As New Timer With {.Interval = 100}
        AddHandler t.Tick, Sub()
                               Dim frm As Form = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(x) x.Name = "frmFeatures" AndAlso x.Visible)
                               If frm Is Nothing Then Return
                               ' The timer stops itself before calling f, so f runs only once.
                               t.Stop()
                               ' The lookup searches every nested control by name; First throws
                               ' when the name is missing.
                               f(Function(n) frm.Controls.Find(n, True).First)
                           End Sub
        t.Start()
        ' Feature returns only once the dialog is closed by f's OK or Cancel; the timer is
        ' disposed afterwards.
        Assert.True(m_Dev.Feature("CallSettings", "").Success)
        t.Dispose()
    End Sub
End Class
