Imports UCClient
Imports devSip.PortSIP

' devSip, loaded through UCClient's loader as the programs load it, on the PortSIP stand-in
' (stubs/PortSip) and the licence-service stand-in (stubs/Licensing). Apart from the licence
' refusal itself, the tests begin behind the licence check (Device.LoadLine).
<Collection("devSip")>
Public Class DevSipTests
    Implements IDisposable

    ''' <summary>
    ''' Branding answering only two texts: the display name "SipTest" and Country "44,1", which
    ''' gives the configuration screen two countries; other lookups return the caller's default.
    ''' </summary>
    Private Class Branding
        Implements Interfaces.IBranding
        Public ReadOnly Property Id As String Implements Interfaces.IBranding.Id
            Get
                Return "TEST"
            End Get
        End Property
        Public Function GetText(sName As String, Optional sDefault As String = "") As String Implements Interfaces.IBranding.GetText
            Return If(sName = "ApplicationDisplayName", "SipTest", If(sName = "Country", "44,1", sDefault))
        End Function
        Public Function GetInteger(sName As String, Optional iDefault As Integer = 0) As Integer Implements Interfaces.IBranding.GetInteger
            Return iDefault
        End Function
        Public Function GetImage(sName As String) As Drawing.Image Implements Interfaces.IBranding.GetImage
            Return Nothing
        End Function
        Public Function GetProperty(sName As String) As Object Implements Interfaces.IBranding.GetProperty
            Return Nothing
        End Function
    End Class

    ''' <summary>
    ''' The host device loads the SIP account from the configuration built in the constructor.
    ''' </summary>
    Private ReadOnly m_Host As New UCClient.Device
    Private ReadOnly m_Sip As devSip.Device
    Private ReadOnly m_Events As New List(Of dbPacket)

    Public Sub New()
        Dim sDll As String = GetType(devSip.Device).Assembly.Location
        ' The plug-in's directory, with a trailing backslash, is where Areas.lib is read from.
        devSip.devSIPGlobal.gCurrPath = IO.Path.GetDirectoryName(sDll) & "\"
        ' The SIP log is shared by every account and emptied at 10000 characters: each test starts it empty.
        GetType(devSip.devSIPGlobal).GetField("gSipLog", Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic).SetValue(Nothing, "")
        Dim xConfig As New dbPacket("Accounts")
        ' The GUID in the account Id gives each test its own Device-<Id> folder under
        ' ApplicationData, deleted in Dispose.
        xConfig.Append(New dbPacket("Account", "Id=sip" & Guid.NewGuid.ToString("N") & ",Class=devSip.Device,Server=sip.test,Device=201,Username=201,Proxy=127.0.0.1:5060," &
            "TrunkAccess=9,LocationAreaId=4420,LocationArea=020,LocationCountry=44,LocationCountryId=220,MaxExtLength=4,Password=" & Common.EncodeText("pw")))
        ' Dll points the loader at the test's copy of the plug-in.
        xConfig.SubPacket(1).Value("Dll") = sDll
        Assert.True(m_Host.Initialize(xConfig).Success)
        m_Host.SetProperty("Branding", New Branding)
        m_Host.SetProperty("Branding2", New Branding)
        ' The loaded account is found again by its Id to reach its devSip.Device.
        m_Sip = CType(AccountManagementGlobal.GetDevice(xConfig.SubPacket(1).Value("Id")), devSip.Device)
        AddHandler m_Sip.DeviceEvent, Sub(p)
                                          ' Events can arrive on another thread, so both this
                                          ' handler and WaitEvent lock the list.
                                          SyncLock m_Events
                                              m_Events.Add(p.Clone)
                                          End SyncLock
                                      End Sub
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_Host.Unload()
        Try
            ' DirectoryNotFoundException is an IOException, so a folder that is missing, or still
            ' in use, is skipped without failing the test.
            IO.Directory.Delete(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "/Device-" & m_Sip.Id, True)
        Catch ex As IO.IOException
        End Try
    End Sub

    ''' <summary>Waits for the first event (after iFrom) whose values match "Name=Value,..."; returns its index.</summary>
    Private Function WaitEvent(sMatch As String, Optional iFrom As Integer = 0) As Integer
        Dim xMatch As New dbPacket("M", sMatch)
        ' Polls up to 100 times, 50 ms apart, about five seconds in all.
        For iTry As Integer = 1 To 100
            SyncLock m_Events
                ' Scans forward from iFrom; callers pass a found index plus one to require a later
                ' event.
                For i As Integer = iFrom To m_Events.Count - 1
                    Dim xEvent As dbPacket = m_Events(i)
                    If xMatch.SubPackets.All(Function(v) CStr(xEvent.Value(v.XmlElement.Name)) = v.InnerText) Then Return i
                Next
            End SyncLock
            Threading.Thread.Sleep(50)
        Next
        Throw New Xunit.Sdk.XunitException("No event " & sMatch & " in " & String.Join(" ", m_Events.Select(Function(p) p.OuterXml)))
    End Function

    ''' <summary>Waits until the SIP log holds sText (the stand-in sends its messages on its own thread).</summary>
    Private Sub WaitLog(sText As String)
        For iTry As Integer = 1 To 100
            If InStr(CStr(m_Sip.GetProperty("SIPLOG")), sText) > 0 Then Return
            Threading.Thread.Sleep(50)
        Next
        ' After the last try, Assert.Contains fails with the log's full text.
        Assert.Contains(sText, CStr(m_Sip.GetProperty("SIPLOG")))
    End Sub

    Private Function Registered() As devSip.Device
        ' LoadLine starts the line without Load's licence check; registration completes when the
        ' state becomes ONHOOK.
        Assert.True(m_Sip.LoadLine().Success)
        WaitEvent("Event=STATEUPDATE,State=ONHOOK")
        Return m_Sip
    End Function

    ''' <summary>An outgoing call that the far end has answered; returns its connection id.</summary>
    Private Function Answered(sNumber As String) As String
        Dim r As dbResult = m_Sip.MakeCall(sNumber)
        Assert.True(r.Success, r.ErrorText)
        ' Here the match is on Id, not ConnectionId, equal to the returned CallId.
        WaitEvent("Event=CONNECTIONUPDATE,State=CONNECTED,Id=" & r("CallId"))
        Return r("CallId")
    End Function

    <Fact>
    Public Sub LoadReportsTheLicenceRefusal()
        Dim oService As New Client.Tests.LicenceService
        oService.Start()
        Try
            ' Load runs the licence check; the first request carries the line's UserId "201".
            Dim r As dbResult = m_Host.Load()
            Assert.False(r.Success)
            Assert.Contains("No SOFTPHONE licence", r.ErrorText)
            Assert.Equal("201", oService.Requests(0)("UserId"))
            WaitEvent("Event=ERROR")
            WaitEvent("Event=STATEUPDATE,State=FAILED")
        Finally
            oService.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub RegistersAndGoesOnHook()
        Registered()
        Assert.Contains("Registered", m_Sip.GetProperty("LOG").OuterXml)
        Assert.Contains("REGISTER sip:sip.test", CStr(m_Sip.GetProperty("SIPLOG")))
        Assert.Equal("ONHOOK", m_Sip.State)
    End Sub

    <Fact>
    Public Sub AWrongPasswordIsRefusedByTheRegistrar()
        ' The wrong password is written into the CONFIGURATION packet before LoadLine.
        m_Sip.GetProperty("CONFIGURATION").Value("Password") = Common.EncodeText("wrong")
        ' LoadLine still succeeds; the refusal arrives later as a FAILED state and a 401 in the
        ' log.
        Assert.True(m_Sip.LoadLine().Success)
        WaitEvent("Event=STATEUPDATE,State=FAILED")
        Assert.Contains("Registration failed: 401", m_Sip.GetProperty("LOG").OuterXml)
    End Sub

    <Fact>
    Public Sub PlacesACallThroughTheDialPlan()
        Registered()
        Dim r As dbResult = m_Sip.MakeCall("020 7946 0000")
        Assert.True(r.Success)
        Dim sId As String = r("CallId")
        ' London, trunk access 9: the national number goes out with the trunk prefix.
        WaitEvent("Event=CONNECTIONUPDATE,State=DIALING,Direction=O,ConnectionId=" & sId)
        WaitEvent("Event=CONNECTIONUPDATE,State=RINGBACK,ConnectionId=" & sId)
        WaitEvent("Event=CONNECTIONUPDATE,State=CONNECTED,ConnectionId=" & sId)
        WaitEvent("Event=STATEUPDATE,State=OFFHOOK")
        ' "020 7946 0000" goes out as 9 followed by the digits without spaces: 902079460000.
        WaitLog("INVITE sip:902079460000@sip.test")

        ' A busy far end clears the call.
        PortSIPLib.Busy.Add("901614960000")
        sId = m_Sip.MakeCall("0161 496 0000")("CallId")
        WaitEvent("Event=CONNECTIONREMOVE,ConnectionId=" & sId)
    End Sub

    <Fact>
    Public Sub ReceivesAndAnswersACall()
        Registered()
        ' PlaceIncoming returns a numeric session id, whose text is the connection id.
        Dim sId As String = PortSIPLib.Current.PlaceIncoming("sip:300@sip.test", "Carol").ToString
        WaitEvent("Event=CONNECTIONUPDATE,State=RINGING,Direction=I,ConnectionId=" & sId)
        WaitEvent("Event=STATEUPDATE,State=RINGING")
        Assert.Equal("Carol", m_Sip.GetConnection(sId).Value("Call\CallerContact\Name"))
        Assert.True(m_Sip.Answer(sId).Success)
        WaitEvent("Event=CONNECTIONUPDATE,State=CONNECTED,ConnectionId=" & sId)
    End Sub

    <Fact>
    Public Sub DeflectsARingingCall()
        Registered()
        Dim sId As String = PortSIPLib.Current.PlaceIncoming("sip:301@sip.test", "Dan").ToString
        WaitEvent("Event=CONNECTIONUPDATE,State=RINGING,ConnectionId=" & sId)
        Assert.True(m_Sip.Deflect(sId, "205").Success)
        WaitEvent("Event=CONNECTIONREMOVE,ConnectionId=" & sId)
        ' The deflection answers with 302, pointing Contact at 205 on the account's domain.
        WaitLog("302 Moved Temporarily (Contact: sip:205@sip.test)")
    End Sub

    <Fact>
    Public Sub HangsUpAtEitherEnd()
        Registered()
        Dim sId As String = Answered("202")
        Assert.True(m_Sip.Hangup(sId).Success)
        ' A local hangup removes the connection with Reset=1.
        WaitEvent("Event=CONNECTIONREMOVE,Reset=1,ConnectionId=" & sId)
        ' The ONHOOK index is searched from the OFFHOOK event onward, so it belongs to this first
        ' call.
        Dim i As Integer = WaitEvent("Event=STATEUPDATE,State=ONHOOK", WaitEvent("Event=STATEUPDATE,State=OFFHOOK"))
        sId = Answered("203")
        PortSIPLib.Current.RemoteHangup(CInt(sId))
        WaitEvent("Event=CONNECTIONREMOVE,ConnectionId=" & sId)
        ' Starting after i, only an ONHOOK raised by the remote hangup of the second call matches.
        WaitEvent("Event=STATEUPDATE,State=ONHOOK", i + 1)
    End Sub

    <Fact>
    Public Sub HoldsAndUnholds()
        Registered()
        Dim sId As String = Answered("202")
        Assert.True(m_Sip.Hold(sId).Success)
        WaitEvent("Event=CONNECTIONUPDATE,State=HELD,ConnectionId=" & sId)
        WaitEvent("Event=STATEUPDATE,State=HELD")
        ' Taking the held call back holds the call that is connected meanwhile.
        Dim sOther As String = Answered("203")
        Assert.True(m_Sip.Unhold(sId).Success)
        Assert.Equal("CONNECTED", m_Sip.GetConnection(sId).State)
        ' Unholding the first call puts the second on hold.
        Assert.Equal("HELD", m_Sip.GetConnection(sOther).State)
    End Sub

    <Fact>
    Public Sub TransfersBlindAndAfterConsulting()
        Registered()
        ' Blind (managed): the softphone consults the destination and refers the caller to it.
        Dim sId As String = Answered("202")
        ' The blind transfer first shows HELDXFER on the call, then removes it once the REFER with
        ' Replaces is sent.
        Assert.True(m_Sip.TransferBlind(sId, "203").Success)
        WaitEvent("Event=CONNECTIONUPDATE,State=HELDXFER,ConnectionId=" & sId)
        WaitEvent("Event=CONNECTIONREMOVE,ConnectionId=" & sId)
        WaitLog("REFER sip:203@sip.test?Replaces=")
        ' Consult: the held call is completed to the consulted party once it answers.
        sId = Answered("204")
        Dim sConsult As String = m_Sip.SetupTransfer(sId, "205")("CallId")
        WaitEvent("Event=CONNECTIONUPDATE,State=CONNECTED,ConnectionId=" & sConsult)
        ' Completing removes both the held call and the consultation, leaving no connections.
        Assert.True(m_Sip.TransferComplete(sId, sConsult).Success)
        WaitEvent("Event=CONNECTIONREMOVE,ConnectionId=" & sId)
        WaitEvent("Event=CONNECTIONREMOVE,ConnectionId=" & sConsult)
        Assert.Equal(0, m_Sip.ConnectionsCount)
    End Sub

    <Fact>
    Public Sub SetsUpAConference()
        Registered()
        Dim sId As String = Answered("202")
        Dim sConsult As String = m_Sip.SetupConference(sId, "206")("CallId")
        WaitEvent("Event=CONNECTIONUPDATE,State=HELDXFER,ConnectionId=" & sId)
        WaitEvent("Event=CONNECTIONUPDATE,State=CONNECTED,ConnectionId=" & sConsult)
        ' The consultation is set up, but completing the conference is refused with
        ' COMMANDNOTSUPPORTED.
        Assert.Equal("COMMANDNOTSUPPORTED", m_Sip.ConferenceComplete(sId, sConsult).ErrorCode)
    End Sub

    <Fact>
    Public Sub ListsConnectionsAndRunsTheirActions()
        Registered()
        Dim sId As String = Answered("202")
        Assert.Equal(1, m_Sip.ConnectionsCount)
        ' Indices start at 1: the only connection is index 1, fetched below by that index.
        Assert.Equal(1, m_Sip.ConnectionIndex(sId))
        Assert.Equal(sId, m_Sip.ActiveConnectionId)
        Dim xConn As Connection = m_Sip.GetConnection(1)
        ' The first Actions child lists the offered actions as text; the one starting with "Hold"
        ' is run as it stands.
        Dim sHold As String = xConn.SubPackets("Actions")(0).SubPackets.Select(Function(a) CStr(a("Action"))).First(Function(a) a.StartsWith("Hold"))
        ' The command reports Pending, yet the state already reads HELD on the next line.
        Assert.True(m_Sip.ConnectionCommand(sHold, "").Pending)
        Assert.Equal("HELD", m_Sip.GetConnection(sId).State)
        ' "Send digits" is offered on a connected call and sends the tones.
        Assert.True(m_Sip.Unhold(sId).Success)
        Assert.True(m_Sip.ConnectionCommand("SendDigits(,ConnectionId=" & sId & ")", "12#").Pending)
        WaitEvent("Event=STATEUPDATE,State=OFFHOOK")
        ' In DTMF event numbering # is event 11, the last of the digits "12#".
        WaitLog("telephone-event (event=11)")
    End Sub

    <Fact>
    Public Sub ShowsTheVoicemailIndicator()
        ' Mailbox is shared by every test, so it is reset in Finally; its third value 3 shows as
        ' MessageState=3.
        PortSIPLib.Mailbox = {0, 0, 3, 1}
        Try
            Registered()
            WaitEvent("Event=Update,MessageState=3")
        Finally
            PortSIPLib.Mailbox = {0, 0, 0, 0}
        End Try
    End Sub

    <Fact>
    Public Sub ReportsPeersPropertiesAndAudio()
        Registered()
        Assert.Equal("Extension 202", m_Sip.GetPeer("202")("Name"))
        Assert.Equal("Extension", m_Sip.GetProperty("PEERTYPES")("PeerType1\Name"))
        Dim xCaps As dbPacket = m_Sip.GetProperty("CAPABILITIES")
        Assert.Equal("Yes", xCaps("Deflect"))
        Assert.Equal("No", xCaps("Video"))
        Assert.Equal("Softphone", m_Sip.GetProperty("NAME"))
        Assert.NotNull(m_Sip.GetPicture("ICON16", ""))
        m_Sip.SetProperty("SPEAKERVOLUME", 50)
        m_Sip.SetProperty("MICROPHONEVOLUME", 100)
        ' Volumes are percentages scaled to 0-255: 50 gives 127.5, shown as 128, and 100 gives
        ' 255.
        Assert.Equal(128, PortSIPLib.Current.SpeakerVolume)
        Assert.Equal(255, PortSIPLib.Current.MicVolume)
        Assert.Equal(2, m_Sip.GetProperty("AUDIODEVICES").Count)
    End Sub

    ' ---- Dial-plan data, call history, personal contacts and the screens ----

    <Fact>
    Public Sub LocatesNumbersAndAppliesTheDialPlan()
        ' Areas.lib (SQLite): numbers located from London.
        Dim sTel As String = "+1 212 555 1234"
        ' GetLocation rewrites sTel in place: from London, "+1 212 555 1234" becomes
        ' "0012125551234".
        Dim xLoc As dbPacket = devSip.Areas.GetLocation(sTel, 4420, False)
        Assert.Equal("0012125551234", sTel)
        Assert.Equal("New York, United States", xLoc("DisplayName"))
        Assert.Equal("-5", xLoc("TimeZone\Difference"))
        sTel = "020 7946 0000"
        xLoc = devSip.Areas.GetLocation(sTel, 4420, False)
        Assert.Equal("(020) 7946 0000", xLoc("DisplayTel"))
        Assert.Equal("London", xLoc("DisplayName"))
        sTel = "07700 900123"
        xLoc = devSip.Areas.GetLocation(sTel, 4420, False)
        ' A mobile, valid number yields "1" for both Mobile and Valid.
        Assert.Equal("11", xLoc("Mobile") & xLoc("Valid"))
        ' FixInternational drops the "(0)" and the spaces.
        Assert.Equal("+442079460000", devSip.Areas.FixInternational("+44 (0) 20 7946 0000"))
        ' The NANPA dial plan of a New York line (local 7 digits, overlay codes dialled with 1, trunk 9).
        Dim xConfig As dbPacket = m_Sip.GetProperty("CONFIGURATION")
        ' The configuration is changed before Registered, so LoadLine starts the line with the New
        ' York location.
        xConfig("LocationAreaId") = "1212"
        xConfig("LocationArea") = "212"
        xConfig("LocationCountry") = "1"
        Registered()
        ' A 212 number dials 9 and seven digits; other area codes dial 9, 1 and ten digits; abroad
        ' dials 9, 011 and the number.
        Assert.Equal("95551234", m_Sip.ExternalNo("212 555 1234"))
        Assert.Equal("913125551234", m_Sip.ExternalNo("312 555 1234"))
        Assert.Equal("916465551234", m_Sip.ExternalNo("646 555 1234"))
        Assert.Equal("9011442079460000", m_Sip.ExternalNo("+44 20 7946 0000"))
        Assert.Equal(3, m_Sip.GetProperty("COUNTRIES").Count)
        ' Sub-packet 2 of the area list holds the New York area.
        Assert.Equal("1212 - New York", m_Sip.GetProperty("AREAS:221").SubPacket(2)("Name"))
        Assert.Equal("New York", m_Sip.GetProperty("LOCATION")("Area\Name"))
    End Sub

    <Fact>
    Public Sub WritesTheCallHistoryAndPagesIt()
        Registered()
        Dim i As Integer = 0
        For Each sNumber As String In {"202", "203"}
            Dim sId As String = Answered(sNumber)
            ' Each call lasts over three seconds; i makes the second CONNECTIONCOMPLETE count only
            ' after the first.
            Threading.Thread.Sleep(3100)
            m_Sip.Hangup(sId)
            i = WaitEvent("Event=CONNECTIONCOMPLETE,Direction=O", i) + 1
        Next
        Dim r As dbResult = m_Sip.GetCalls(New dbPacket("Filter"), 1, 1)
        ' One entry per page: page 1 is the later call to 203, page 2 the call to 202, and a page
        ' of 50 holds both.
        Assert.Equal("203", Assert.Single(r.Entities)("CallHistory\CalledTel"))
        Assert.Equal("202", Assert.Single(m_Sip.GetCalls(New dbPacket("Filter"), 1, 2).Entities)("CallHistory\CalledTel"))
        Assert.Equal(2, m_Sip.GetCalls(New dbPacket("Filter"), 50, 1).Entities.Count)
    End Sub

    <Fact>
    Public Sub KeepsPersonalContactsAndDialsThem()
        Registered()
        Dim xContact As New dbPacket("Contact", "Contact=Alice Example")
        xContact("Telephone\Work") = "020 7946 0001"
        Dim sId As String = m_Sip.Save("Contact", "", xContact)("Id")
        WaitEvent("Event=CONTACTUPDATE,Id=" & sId)
        ' Contacts are kept in Contacts.xml in the account's own folder.
        Dim sFile As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "/Device-" & m_Sip.Id & "/Contacts.xml"
        Assert.Contains("Alice Example", IO.File.ReadAllText(sFile))
        ' The search digits carry no spaces, yet they match the contact's spaced number.
        Assert.Equal(sId, m_Sip.Search("Contact", New dbFilter("Telephone", "02079460001")).FirstEntity.Id)
        Assert.True(m_Sip.GetContactData("Contact", sId).Success)
        ' Shown in frmContact (Xvfb), which dials the number through the device.
        Assert.True(m_Sip.DoAction("SHOWCONTACT", sId).Success)
        Dim frm As devSip.frmContact = Windows.Forms.Application.OpenForms.OfType(Of devSip.frmContact).Single
        ' DoEvents lets the form finish loading before its fields are read.
        Windows.Forms.Application.DoEvents()
        Assert.Equal("020 7946 0001", frm.txtPhone1.Text)
        frm.btnDial1.PerformClick()
        WaitEvent("Event=CONNECTIONUPDATE,State=DIALING")
        ' The edited number is saved where the form read it.
        frm.txtPhone1.Text = "020 7946 0002"
        frm.btnSave.PerformClick()
        ' The edited number is saved under Telephone\#1.
        Assert.Equal("020 7946 0002", m_Sip.GetContactData("Contact", sId).Packet.Value("Telephone\#1"))
        Assert.True(m_Sip.Delete("Contact", sId).Success)
        WaitEvent("Event=CONTACTREMOVE,Id=" & sId)
        Assert.DoesNotContain("Alice Example", IO.File.ReadAllText(sFile))
        ' A contact file that cannot be written fails the save.
        Dim sKept As String = IO.File.ReadAllText(sFile)
        ' A directory under the file's name makes the file unwritable; Save then returns
        ' UNDERLYING, and Finally puts the file back.
        IO.File.Delete(sFile) : IO.Directory.CreateDirectory(sFile)
        Try
            Assert.Equal("UNDERLYING", m_Sip.Save("Contact", "", xContact).ErrorCode)
        Finally
            IO.Directory.Delete(sFile) : IO.File.WriteAllText(sFile, sKept)
        End Try
    End Sub

    <Fact>
    Public Sub FillsAndReadsTheConfigurationScreen()
        Registered()
        Dim ctl As devSip.ConfigControl = m_Sip.GetProperty("CONFIGURATIONCONTROL")
        Using frm As New Windows.Forms.Form With {.Width = 520, .Height = 420}
            frm.Controls.Add(ctl)
            frm.Show()
            ctl.SetValues(m_Sip.GetProperty("CONFIGURATION"))
            Windows.Forms.Application.DoEvents()
            Assert.Equal("sip.test", ctl.setDomain.Text)
            ' The branding's Country "44,1" gives two entries.
            Assert.Equal(2, ctl.locCountry.Items.Count) ' the branding's two countries
            Dim xValues As dbPacket = ctl.GetValues()
            Assert.Equal("201", xValues("Username"))
            Assert.Equal("4420", xValues("LocationAreaId"))
            Assert.Equal("44", xValues("LocationCountry"))
            Assert.Equal("020", xValues("LocationArea"))
            ' The password round-trips through the screen and decodes to "pw".
            Assert.Equal("pw", Common.DecodeText(xValues("Password")))
        End Using
    End Sub
    ''' <summary>Runs a step that shows modal dialogs, answering each with OK; returns "Type:Title|" of each.</summary>
    Private Function ClickThrough(a As Action, Optional look As Action(Of Windows.Forms.Form) = Nothing) As String
        Dim sSeen As String = ""
        ' The timer ticks on the message loop of the modal dialog that a() is blocked in.
        Dim t As New Windows.Forms.Timer With {.Interval = 100}
        AddHandler t.Tick, Sub()
                               ' ToArray takes a snapshot, since closing a form changes OpenForms.
                               For Each f As Windows.Forms.Form In Windows.Forms.Application.OpenForms.Cast(Of Windows.Forms.Form).ToArray
                                   If Not f.Modal Then Continue For
                                   sSeen &= f.GetType.Name & ":" & f.Text & "|"
                                   If look IsNot Nothing Then look(f)
                                   Dim ok As Windows.Forms.Button = f.Controls.OfType(Of Windows.Forms.Button).FirstOrDefault(Function(x) x.Text = "OK")
                                   ' A dialog without an OK button is closed instead.
                                   If ok IsNot Nothing Then ok.PerformClick() Else f.Close()
                               Next
                           End Sub
        t.Start()
        a()
        ' The timer stops only once a() returns, that is, after the last dialog has closed.
        t.Stop()
        Return sSeen
    End Function

    <Fact>
    Public Sub SelectsDevicesInTheirDialog()
        Dim sSelected As String = Nothing
        ' One untitled frmSelectDevice dialog opens; the blank middle item is dropped, giving "Mic
        ' A; Mic B".
        Assert.Equal("frmSelectDevice:|", ClickThrough(Sub() sSelected = m_Sip.GetProperty("DEVICESELECT:Microphone:Mic A; ;Mic B")))
        Assert.Equal("Mic A; Mic B", sSelected)
    End Sub

    <Fact>
    Public Sub ConfiguresAudioFromTheDevicesOfTheAccount()
        Registered()
        ' RecordingDevices is shared, so the added device is removed in Finally; the dialog lists
        ' it as "USB Headset".
        PortSIPLib.RecordingDevices.Add("1- USB Headset")
        Try
            Dim sMics As String = "", xAudio As dbPacket = Nothing
            ClickThrough(Sub() xAudio = m_Host.GetProperty("AudioConfiguration"),
                         Sub(f)
                             Dim cmb As Windows.Forms.ComboBox = f.Controls.Find("cmbMicrophone", True)(0)
                             sMics = String.Join("|", cmb.Items.Cast(Of Object))
                             cmb.Text = "USB Headset"
                             ' Codec item 4 is checked; after reloading, the line uses that codec
                             ' alone, G723.
                             CType(f.Controls.Find("LstCodecs", True)(0), Windows.Forms.CheckedListBox).SetItemChecked(4, True)
                         End Sub)
            Assert.Equal("(Default device)|USB Headset", sMics)
            Assert.Equal("USB Headset", xAudio("Microphone"))
            m_Sip.Unload()
            ' Unloading and loading the line again applies the saved microphone and codec.
            Assert.True(m_Sip.LoadLine().Success)
            Assert.Equal(AUDIOCODEC_TYPE.AUDIOCODEC_G723, Assert.Single(PortSIPLib.Current.Codecs))
            Assert.Equal(PortSIPLib.RecordingDevices.IndexOf("1- USB Headset"), PortSIPLib.Current.RecordingDevice)
        Finally
            PortSIPLib.RecordingDevices.Remove("1- USB Headset")
        End Try
    End Sub

    <Fact>
    Public Sub RegistersTheSerialOnlyWithTheLicenceService()
        Registered()
        ' The serial under the account's registry key is cleared first.
        My.Computer.Registry.SetValue(m_Sip.RegistryKey, "Serial", "")
        Dim ctl As devSip.ConfigControl = m_Sip.GetProperty("CONFIGURATIONCONTROL")
        Dim oService As New Client.Tests.LicenceService
        oService.Start()
        Try
            Using frm As New Windows.Forms.Form
                frm.Controls.Add(ctl)
                frm.Show()
                ctl.SetValues(m_Sip.GetProperty("CONFIGURATION"))
                ctl.licSerial.Text = "ABCDEFG1"
                ' Clicking the button sends the typed serial; the refusal shows as a last dialog
                ' titled "Error".
                Assert.EndsWith(":Error|", ClickThrough(AddressOf ctl.licSetRelease.PerformClick))
                Assert.Equal("ABCDEFG1", oService.Requests.Last()("Serial"))
                ' After the refusal the button's Tag is still "REGISTER".
                Assert.Equal("REGISTER", ctl.licSetRelease.Tag)
            End Using
        Finally
            oService.Stop()
        End Try
    End Sub
End Class
