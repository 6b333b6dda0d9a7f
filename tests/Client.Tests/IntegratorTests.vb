Imports System.IO
Imports System.Net
Imports System.Reflection
Imports System.Windows.Forms
Imports UCClient
Imports UCClient.Interfaces
Imports Integrator
Imports Microsoft.Lync.Model

''' <summary>A FakeAccount with contacts (by Who/Telephone/Email/any field), TEXT messages, pictures and call data.</summary>
Public Class IntAccount
    Inherits FakeAccount
    Implements IDevice, UCClientUI.IList, IDeviceAll
    ''' <summary>
    ''' Set by DoActionI: True when the action ran on the splash form's thread.
    ''' </summary>
    Public ActionOnUiThread As Boolean

    ''' <summary>
    ''' Fixed contact lists chosen by account id: I1 has two contacts and any other id has one. Each
    ''' contact's numbers sit in a Telephone subpacket, one number apiece.
    ''' </summary>
    Private Function Contacts() As List(Of dbPacket)
        Dim l As New List(Of dbPacket)
        If Id = "I1" Then
            l.Add(New dbPacket("Contact", "Id=c1,DisplayName=Ann Smith,Contact=Ann Smith,Company=Acme,Email=ann@acme.test,Web=acme.test,Photo=p1"))
            l.Last.SubPacket("Telephone", True).Value("Work") = "0201"
            l.Add(New dbPacket("Contact", "Id=c2,DisplayName=Bob Jones,Contact=Bob Jones,Email=bob@jones.test"))
            l.Last.SubPacket("Telephone", True).Value("Mobile") = "0777"
        Else
            l.Add(New dbPacket("Contact", "Id=c3,DisplayName=Cat Smith,Contact=Cat Smith,Email=cat@b.test"))
            l.Last.SubPacket("Telephone", True).Value("Work") = "0300"
        End If
        Return l
    End Function

    ''' <summary>
    ''' Wraps the matches as clones under Entities in a Packet; no matches give FAILURE with NODATA.
    ''' </summary>
    Private Shared Function Found(l As IEnumerable(Of dbPacket)) As dbResult
        If Not l.Any Then Return New dbResult("FAILURE", "NODATA")
        Dim x As New dbPacket("Packet")
        For Each e In l
            x.SubPacket("Entities", True).Append(e.Clone(""))
        Next
        Return New dbResult("SUCCESS", x)
    End Function

    ''' <summary>
    ''' Every filter element must match. MaxRows is ignored, Who is a case-insensitive part of
    ''' Contact, Telephone compares the text of the whole Telephone subpacket (the one number each
    ''' contact has), and any other element must equal the contact's field. Telephone 0201 finds
    ''' only I1's first contact, while Who Smith finds one contact in each account. The filter is
    ''' logged first.
    ''' </summary>
    Public Function SearchI(t As String, f As dbPacket) As dbResult Implements UCClientUI.IList.Search
        Log.Add("Search " & f.OuterXml)
        Return Found(Contacts.Where(Function(c) f.SubPackets.All(Function(v)
                                                                     Select Case v.XmlElement.Name
                                                                         Case "MaxRows" : Return True
                                                                         Case "Who" : Return InStr(c.Value("Contact"), v.InnerText, CompareMethod.Text) > 0
                                                                         Case "Telephone" : Return c.SubPacket("Telephone").InnerText = v.InnerText
                                                                         Case Else : Return c.Value(v.XmlElement.Name) = v.InnerText
                                                                     End Select
                                                                 End Function)))
    End Function

    ''' <summary>
    ''' One fixed TEXT message, returned only when the filter's From and Type both equal its own;
    ''' the page size and page number are ignored.
    ''' </summary>
    Public Function GetMessagesI(f As dbPacket, m As Integer, p As Integer) As dbResult Implements IDeviceAll.GetMessages
        Dim x As New dbPacket("Message", "Id=m1,Type=TEXT,From=ann@acme.test,Subject=Quote,Body=Please send the quote,Sent=2026-12-01 10:00,Url=http://crm.test/m1")
        Return Found({x}.Where(Function(e) e.Value("From") = f.Value("From") AndAlso e.Value("Type") = f.Value("Type")))
    End Function

    Public Function DoActionI(a As String, i As String, v As dbPacket) As dbResult Implements IDeviceAll.DoAction
        ' InvokeRequired is False on the thread that owns the splash form.
        ActionOnUiThread = Not ClientApp.gfrmSplash.InvokeRequired
        Log.Add(a & " " & i) : Return New dbResult("SUCCESS", New dbPacket("Done", "Action=" & a))
    End Function

    ''' <summary>
    ''' Logs the number and the custom value joined by a bar; the tray verb Dial([4420
    ''' 1234,custom=x) arrives here as "+4420 1234" and "x".
    ''' </summary>
    Public Function MakeCallI(n As String, Optional c As String = "") As dbResult Implements IDevice.MakeCall
        Log.Add("MakeCall " & n & "|" & c) : Return New dbResult("SUCCESS")
    End Function

    Public Function GetConnectionI(ByRef c As String, ByRef s As String) As Connection Implements IDevice.GetConnection
        ' Asks the base class first; if it has the connection, a new Connection is built from the
        ' id and state that call leaves in c and s, tagged with this account's Id.
        Dim x As Connection = GetConnection(c, s)
        If x Is Nothing Then Return Nothing
        Return New Connection(New dbPacket("Connection", "Id=" & c & ",State=" & s & ",AccountId=" & Id))
    End Function

    Public Function SaveI(t As String, i As String, v As dbPacket) As dbResult Implements UCClientUI.IEdit.Save
        ' Logs the type and the packet's Id and Custom values, not the i argument.
        Log.Add(t & " " & v.Value("Id") & " " & v.Value("Custom")) : Return New dbResult("SUCCESS")
    End Function

    ''' <summary>
    ''' Returns a 2x3 bitmap for photo id p1 or for this account's own Id, and Nothing otherwise;
    ''' the image tests tell this size apart from the 16x16 image served for any other name.
    ''' </summary>
    Public Overloads Function GetPicture(s As String, sId As String) As Drawing.Image
        If sId = "p1" OrElse sId = Id Then Return New Drawing.Bitmap(2, 3)
        Return Nothing
    End Function
End Class

''' <summary>
''' Tests in the Communicator collection run one at a time, and IClassFixture gives every test of
''' this class the same Program, started once before the first.
''' </summary>
<Collection("Communicator")>
Public Class IntegratorTests
    Implements IClassFixture(Of IntegratorTests.Program)

    ''' <summary>The program started once (its HTTP server holds port 21058) from a settings file naming two IntAccounts.</summary>
    Public Class Program
        Implements IDisposable
        ''' <summary>
        ''' Temporary settings file, written in the constructor and deleted in Dispose.
        ''' </summary>
        Public ReadOnly File As String = Path.GetTempFileName()
        Public ReadOnly Crm As New CrmServer(FreePort())

        ''' <summary>
        ''' Binding to port 0 lets the system choose a free port; the listener is stopped again so
        ''' CrmServer can bind that port.
        ''' </summary>
        Private Shared Function FreePort() As Integer
            Dim l As New Sockets.TcpListener(IPAddress.Loopback, 0)
            l.Start()
            FreePort = CType(l.LocalEndpoint, IPEndPoint).Port
            l.Stop()
        End Function

        Public Sub New()
            Dim sDll As String = Path.GetFileName(GetType(IntAccount).Assembly.Location)
            ' The settings name two accounts of this test assembly's IntAccount, I1 then I2, point
            ' the Integrator at the local CrmServer and set three policies to 1; ClientApp.Start
            ' reads this file.
            IO.File.WriteAllText(File, "<Settings><Program><DisplayName>Integrator</DisplayName></Program><User/>" &
                "<Branding><Device>SIP</Device></Branding><Integrator><HttpsHost>127.0.0.1</HttpsHost><CrmUrl>" & Crm.Url & "</CrmUrl></Integrator>" &
                "<Policies><Control>1</Control><ViewAb>1</ViewAb><EditOwn>1</EditOwn></Policies><Accounts>" &
                "<Account><Dll>" & sDll & "</Dll><Class>Client.Tests.IntAccount</Class><Id>I1</Id></Account>" &
                "<Account><Dll>" & sDll & "</Dll><Class>Client.Tests.IntAccount</Class><Id>I2</Id></Account></Accounts></Settings>")
            ClientApp.Start(File)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Forms of the Integrator assembly are disposed, except the splash form; the list is
            ' copied first because disposing a form removes it from OpenForms.
            For Each frm As Form In Application.OpenForms.Cast(Of Form).ToList
                If frm.GetType.Assembly Is GetType(Contacts).Assembly AndAlso frm IsNot ClientApp.gfrmSplash Then frm.Dispose()
            Next
            basIntegrator.gTrayMenu.HideTrayIcon()
            ClientApp.gDevice.Unload()
            ' SystemEvents are static, so ClientApp's handlers stay attached until they are
            ' removed here.
            RemoveHandler Microsoft.Win32.SystemEvents.DisplaySettingsChanged, AddressOf ClientApp.DisplaySessionOrPowerChanged
            RemoveHandler Microsoft.Win32.SystemEvents.PowerModeChanged, AddressOf ClientApp.DisplaySessionOrPowerChanged
            RemoveHandler Microsoft.Win32.SystemEvents.SessionSwitch, AddressOf ClientApp.DisplaySessionOrPowerChanged
            Crm.Dispose()
            IO.File.Delete(File)
        End Sub
    End Class

    ''' <summary>
    ''' Account I1 as the program loaded it; each test gets a fresh test object but the same
    ''' account.
    ''' </summary>
    Private ReadOnly m_Account As IntAccount = AccountManagementGlobal.GetDevice("I1")

    Public Sub New(p As Program)
        ' Every test starts with c1 Connected, c2 Ringing, c3 Held and an empty log; the tray
        ' verbs pick their connection by these states.
        m_Account.Conns("c1") = "Connected"
        m_Account.Conns("c2") = "Ringing"
        m_Account.Conns("c3") = "Held"
        m_Account.Log.Clear()
    End Sub

    Private Sub Act(sAction As String, Optional xValues As dbPacket = Nothing)
        ' A missing packet becomes an empty Values packet, and DoEvents lets the UI work the verb
        ' started finish before the asserts.
        basIntegrator.DoAction(sAction, If(xValues, New dbPacket("Values")))
        Application.DoEvents()
    End Sub

    Private Shared Function Open(Of T As Form)() As T
        Application.DoEvents()
        ' The newest open form of type T; Last throws if none is open.
        Return Application.OpenForms.OfType(Of T).Last
    End Function

    Private Shared Function Items(lv As ListView) As String()
        Return lv.Items.Cast(Of ListViewItem).Select(Function(i) i.Text).ToArray
    End Function

    ''' <summary>An IPC Contacts object as the host gets it; bLicensed: the test begins behind its licence check.</summary>
    Private Shared Function NewContacts(bLicensed As Boolean) As Contacts
        Dim o As New Contacts
        ' Sets the private m_Licensed by reflection, which puts the object past its licence check;
        ' if the field were renamed, GetField would return Nothing and SetValue would throw.
        If bLicensed Then GetType(Contacts).GetField("m_Licensed", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(o, True)
        Return o
    End Function

    ''' <summary>A request to the program's HTTP server; the answer's status, headers and body (read, and the connection given back).</summary>
    Private Shared Function Http(sMethod As String, sPath As String, Optional sBody As String = Nothing, Optional sOrigin As String = Nothing) As Tuple(Of HttpStatusCode, WebHeaderCollection, Byte())
        ' Redirects are not followed, so a 302 and its Location can be read; an error status
        ' arrives as a WebException, whose Response is used the same way.
        Dim r As HttpWebRequest = WebRequest.Create("http://localhost:21058" & sPath)
        r.Method = sMethod
        r.AllowAutoRedirect = False
        If sOrigin IsNot Nothing Then r.Headers("Origin") = sOrigin
        If sBody IsNot Nothing Then
            r.ContentType = "application/json"
            Using w As New StreamWriter(r.GetRequestStream) : w.Write(sBody) : End Using
        End If
        Dim a As HttpWebResponse
        Try
            a = r.GetResponse()
        Catch ex As WebException
            a = ex.Response
        End Try
        Using m As New MemoryStream
            ' The body is copied before Close, which gives the connection back; the status and
            ' headers stay readable afterwards.
            a.GetResponseStream.CopyTo(m)
            a.Close()
            Return Tuple.Create(a.StatusCode, a.Headers, m.ToArray)
        End Using
    End Function

    Private Shared Function Body(r As Tuple(Of HttpStatusCode, WebHeaderCollection, Byte())) As String
        Return Text.Encoding.UTF8.GetString(r.Item3)
    End Function

    <Fact>
    Public Sub TrayMenuInBothBrandings()
        ' Texts of the tray menu's items in order; separators show as empty strings.
        Dim Menu = Function() basIntegrator.gTrayMenu.TrayIcon.ContextMenuStrip.Items.Cast(Of ToolStripItem).Select(Function(i) i.Text).ToArray
        Assert.Equal({"Make Call...", "Recent Calls", "", "Open Lync", "Address Book", "Call History", "Configuration", "", "Exit Integrator"}, Menu())
        ' The global branding is swapped for one naming fenveVan and restored in Finally, with the
        ' tray rebuilt each time, so later tests see the default menu.
        Dim xSaved = libBranding.gBranding
        Try
            libBranding.gBranding = New Branding(New dbPacket("Branding", "Device=fenveVan"))
            basIntegrator.LoadTray()
            Assert.Equal({"Make Call...", "", "Address Book", "Configuration", "", "Exit Integrator"}, Menu())
            ' Only this branding tells the host program that the configuration changed (event 4).
            Act("ConfigurationChanged")
            Assert.Contains("<Event>4</Event>", NewContacts(False).GetEvent())
        Finally
            libBranding.gBranding = xSaved
            basIntegrator.LoadTray()
        End Try
        Act("ConfigurationChanged")
        ' Back on the default branding, ConfigurationChanged queues nothing, so the host's next
        ' GetEvent answers NODATA.
        Assert.Contains("NODATA", NewContacts(False).GetEvent())
    End Sub

    <Fact>
    Public Sub BuildPutsTheFenveVanAccountBesideTheProgram()
        ' With branding Device=FENVEVAN the program loads fenveVan.dll from its own folder (the build's, not the tests').
        Dim sDir As String = Replace(Path.GetDirectoryName(GetType(Contacts).Assembly.Location), Path.Combine("tests", "Client.Tests"), Path.Combine("Integrator", "src"))
        Assert.True(File.Exists(Path.Combine(sDir, "Integrator.exe")))
        Assert.True(File.Exists(Path.Combine(sDir, "fenveVan.dll")))
    End Sub

    <Fact>
    Public Sub TrayVerbsReachTheAccount()
        Act("Phone") : Act("DoubleClick")
        Act("Dial([4420 1234,custom=x)") : Act("MakeCall(201)")
        Act("Answer()") : Act("Hangup()") : Act("Hold()") : Act("Unhold()") : Act("RecordSuspend()") : Act("RecordResume()")
        Act("SetData(abc)") : Act("SetProfile(BUSY)")
        ' The log joins entries with bars, and some entries hold a bar themselves. Phone and
        ' DoubleClick each log ShowPhone with an empty id, and MakeCall logs number|custom. Answer
        ' then takes the ringing c2, Hangup, Hold and both Record verbs take the connected c1, and
        ' Unhold takes the held c3.
        Assert.Equal("ShowPhone |ShowPhone |MakeCall +4420 1234|x|MakeCall 201||c2|c1|c1|c3|c1|c1|Connection c1 abc|Availability", String.Join("|", m_Account.Log))
        Act("LyncDial(201)")
        ' LyncDial starts a Lync conversation whose one participant is the number with a tel:
        ' prefix.
        Assert.Equal("tel:201", LyncClient.GetAutomation().Conversations.Last.Participants.Single)
        Act("Settings()", New dbPacket("Values", "Caption=Setup"))
        Assert.Equal("Setup", Open(Of frmConfig).Text)
    End Sub

    <Fact>
    Public Sub TrayMakeCallAsksForTheNumber()
        Act("MakeCall()")
        Dim frm As frmMakeCall = Open(Of frmMakeCall)()
        ' Without a number the verb only opens the dialog; nothing reaches the account until OK is
        ' pressed, and then it arrives with an empty custom value.
        Assert.Empty(m_Account.Log)
        frm.txtNumber.Text = "0201"
        frm.btnOK.PerformClick()
        Assert.Equal({"MakeCall 0201|"}, m_Account.Log)
    End Sub

    <Fact>
    Public Sub AddressBookAndHistoryVerbs()
        Act("Contacts(Smith)", New dbPacket("Values", "Caption=Find"))
        Dim frm As frmAB = Open(Of frmAB)()
        Assert.Equal("Find", frm.Text)
        ' The search runs over both accounts, and one match comes from each.
        Assert.Equal({"Ann Smith", "Cat Smith"}, Items(frm.ABResults))
        ' MultiAction limits the search to I1 and shows the advanced panel.
        Act("MultiAction", New dbPacket("Values", "Tel=Jones,DeviceId=I1"))
        Assert.True(frm.pnlAdvanced.Visible)
        Assert.Equal({"Bob Jones"}, Items(frm.ABResults))
        ' The window's place is kept when it closes and given back when it opens again.
        frm.Location = New Drawing.Point(90, 70)
        frm.Close()
        ' A filter in the Values packet narrows the list to one contact of I2.
        Act("Contacts()", New dbPacket("Values", "Filter\Email=cat@b.test"))
        Assert.Equal(New Drawing.Point(90, 70), Open(Of frmAB).Location)
        Assert.Equal({"Cat Smith"}, Items(Open(Of frmAB).ABResults))
        Act("CallHistory()")
        Assert.True(Open(Of frmCallHistory).Visible)
        ' The history window asks the account for its list, which logs List.
        Assert.Contains("List", m_Account.Log)
    End Sub

    <Fact>
    Public Sub DeviceEventsGoToTheHostProgram()
        ' A PRIVATE MAKECALL event becomes event 5 with its number, queued for the host program;
        ' each GetEvent takes one queued event, and the next one answers NODATA.
        m_Account.Fire(New dbPacket("Event", "Event=PRIVATE,PrivateEvent=MAKECALL,Number=201"))
        Dim c As Contacts = NewContacts(False)
        Assert.Equal("<Result Result=""SUCCESS""><Event><Number>201</Number><Event>5</Event></Event></Result>", c.GetEvent())
        Assert.Contains("NODATA", c.GetEvent())
        m_Account.Fire(New dbPacket("Event", "Event=CONNECTIONUPDATE,Id=c1"))
        ' A CONNECTIONUPDATE makes the program update that connection on the account.
        Assert.Equal("UpdateConnection c1", m_Account.Log.Last)
    End Sub

    <Fact>
    Public Sub HttpRedirectOAuthAndCallback()
        Dim r = Http("GET", "/")
        Assert.Equal(HttpStatusCode.Found, r.Item1)
        ' The root path is redirected, with a 302, to the mobile page on the HTTPS host from the
        ' settings.
        Assert.Equal("https://127.0.0.1:21059/mobile/", r.Item2("Location"))
        Assert.Equal(HttpStatusCode.OK, Http("GET", "/zoho/oauth/").Item1)
        Dim xEvent As dbPacket = Nothing
        ' Catches the HTTPCALLBACK event the request should raise; the handler is removed in
        ' Finally because gDevice outlives the test.
        Dim h As IDevice.DeviceEventEventHandler = Sub(p) If p.Value("Event") = "HTTPCALLBACK" Then xEvent = p
        AddHandler ClientApp.gDevice.DeviceEvent, h
        Try
            Assert.Equal(HttpStatusCode.OK, Http("POST", "/zoho/oauth/c2c?n=1", "{""to"":""201""}").Item1)
        Finally
            RemoveHandler ClientApp.gDevice.DeviceEvent, h
        End Try
        ' The event carries the request's method, its body unchanged, and a Uri ending in the path
        ' with its query.
        Assert.Equal("POST", xEvent.Value("Method"))
        Assert.Equal("{""to"":""201""}", xEvent.Value("Body"))
        Assert.EndsWith("/zoho/oauth/c2c?n=1", xEvent.Value("Uri"))
    End Sub

    <Fact>
    Public Sub HttpProxiesOtherPathsToTheCrm()
        ' Paths the program does not serve itself go to the CRM. A POSTed note comes back under
        ' its path on GET, with the path echoed in X-Crm-Note, and an unknown note is a 404 with a
        ' text body.
        Dim r = Http("POST", "/notes/7", "call back at 10")
        Assert.Equal("/notes/7", r.Item2("X-Crm-Note"))
        Assert.Equal("call back at 10", Body(Http("GET", "/notes/7")))
        r = Http("GET", "/notes/8")
        Assert.Equal(HttpStatusCode.NotFound, r.Item1)
        Assert.Equal("No note at /notes/8", Body(r))
    End Sub

    <Fact>
    Public Sub HttpSearchPageAndSearches()
        Assert.Contains("<title>Search</title>", Body(Http("GET", "/v1/sugarCRM/")))
        ' Smith finds a contact in each account, and both of their numbers appear in the page; the
        ' other contact's mobile number does not.
        Dim s As String = Body(Http("GET", "/v1/sugarCRM/?Text=smith"))
        Assert.Contains("number: '0201'", s)
        Assert.Contains("number: '0300'", s)
        Assert.DoesNotContain("0777", s)
        ' An empty text lists every book's contacts with their messages.
        s = Body(Http("GET", "/v1/sugarCRM/?Text="))
        Assert.Contains("Contact_c3", s)
        ' The message subject appears because the message's From is the email of I1's first
        ' contact.
        Assert.Contains(">Quote</a>", s)
    End Sub

    <Fact>
    Public Sub HttpPagesNameContactsAsTheAccountsDo()
        ' The accounts set Company and Contact: "Company, Contact".
        Assert.Contains(">Acme, Ann Smith</a>", Body(Http("GET", "/v1/sugarCRM/?Text=smith")))
        Assert.Contains("<b>Acme, Ann Smith</b>", Body(Http("POST", "/v1/sugarCRM/Contacts/timeline", "{""context"":{""phoneNumbers"":""0201""}}")))
    End Sub

    <Fact>
    Public Sub HttpImages()
        ' Decodes the response body as a bitmap and gives its size.
        Dim Png = Function(sPath As String) New Drawing.Bitmap(New MemoryStream(Http("GET", sPath).Item3)).Size
        ' images/I1 is the account's own picture; any other name, whether a prefix or unknown,
        ' gets a 16x16 image, and photos/p1 is the contact photo.
        Assert.Equal(New Drawing.Size(2, 3), Png("/v1/sugarCRM/images/I1"))
        Assert.Equal(New Drawing.Size(16, 16), Png("/v1/sugarCRM/images/Ac"))
        Assert.Equal(New Drawing.Size(16, 16), Png("/v1/sugarCRM/images/nobody"))
        Assert.Equal(New Drawing.Size(2, 3), Png("/photos/p1"))
    End Sub

    <Fact>
    Public Sub HttpTimelineAndContext()
        Dim s As String = Body(Http("POST", "/v1/sugarCRM/Contacts/timeline", "{""context"":{""phoneNumbers"":""0201"",""emails"":""ann@acme.test""}}"))
        Dim j = Newtonsoft.Json.Linq.JObject.Parse(s)
        ' The timeline lists the contact's action item first, then its message; the first item's
        ' url is the contact's Web value with an http scheme added.
        Assert.Equal({"DoAction/c1", "m1"}, j("items").Select(Function(i) CStr(i("id"))))
        Assert.Equal("http://acme.test", CStr(j("items")(0)("url")))
        s = Body(Http("POST", "/v1/sugarCRM/Contacts/context", "{""context"":{""emails"":""bob@jones.test""}}"))
        ' The context answer gives the matched emails and names as arrays.
        Assert.Equal("{ ""emails"":[ ""bob@jones.test"" ],""names"":[ ""Bob Jones"" ]}", s)
    End Sub

    <Fact>
    Public Sub ShowContactRunsOnTheUiThread()
        ' The account builds the contact form: the HTTP listener queues it for the splash form's thread, and an IPC call
        ' (on a thread of its own) waits there for the account's answer.
        Http("POST", "/v1/sugarCRM/DoAction/c2/ShowContact", "{}")
        ' The HTTP request returns before the action runs: the action waits in the UI thread's
        ' queue until DoEvents.
        Assert.Empty(m_Account.Log)
        Application.DoEvents()
        ' The IPC call runs on a pool thread and waits for the UI thread. The loop pumps messages
        ' meanwhile, since a plain Wait here would block the very thread the action needs.
        Dim t = Threading.Tasks.Task.Run(Function() NewContacts(True).DoAction("ShowContact", "c1", "<Values/>"))
        While Not t.Wait(10) : Application.DoEvents() : End While
        Assert.Equal("<Result Result=""SUCCESS""><Done><Action>ShowContact</Action></Done></Result>", t.Result)
        Assert.Equal({"ShowContact c2", "ShowContact c1"}, m_Account.Log)
        Assert.True(m_Account.ActionOnUiThread)
    End Sub

    <Fact>
    Public Sub HttpCorsPreflight()
        ' The CRM's pages may read the answers; a page from any other site gets no origin back.
        Dim sCrm As String = New Uri(ClientApp.GetSetting("Integrator\CrmUrl", "")).GetLeftPart(UriPartial.Authority)
        Dim r = Http("OPTIONS", "/v1/sugarCRM/Contacts/context", Nothing, sCrm)
        Assert.Equal(sCrm, r.Item2("Access-Control-Allow-Origin"))
        Assert.Contains("POST", r.Item2("Access-Control-Allow-Methods"))
        Assert.True(String.IsNullOrEmpty(Http("OPTIONS", "/v1/sugarCRM/Contacts/context", Nothing, "https://crm.test").Item2("Access-Control-Allow-Origin")))
    End Sub

    <Fact>
    Public Sub IpcLicensedCallsAreRefusedWhenTheAccountHasNoLicence()
        Dim c As Contacts = NewContacts(False)
        ' Without the licence, each of these six calls answers FAILURE with -4 and an empty
        ' packet.
        For Each s In {c.AddressBook("T", "<Filter/>"), c.GetAddressBooks(), c.Search("", "<Filter/>"), c.GetActions("c1"), c.DoAction("ShowContact", "c1", "<Values/>"), c.SetState(1, 0, 0)}
            Assert.Equal("<Result Result=""FAILURE"" ErrorCode=""-4""><Packet /></Result>", s)
        Next
    End Sub

    <Fact>
    Public Sub IpcAddressBookAndConfigure()
        Dim c As Contacts = NewContacts(True)
        ' AddressBook opens the address book with the host's caption and uses the telephone filter
        ' as its search text.
        Assert.Contains("SUCCESS", c.AddressBook("Host AB", "<Filter><Telephone>0201</Telephone></Filter>"))
        Dim frm As frmAB = Open(Of frmAB)()
        Assert.Equal("Host AB", frm.Text)
        Assert.Equal("0201", frm.txtWho.Text)
        Assert.Equal({"Ann Smith"}, Items(frm.ABResults))
        Assert.Contains("SUCCESS", c.Configure("Host Setup"))
        Assert.Equal("Host Setup", Open(Of frmConfig).Text)
    End Sub

    <Fact>
    Public Sub IpcBooksSearchPicturesActions()
        Dim c As Contacts = NewContacts(True)
        ' Books are listed in settings order, I1 then I2.
        Assert.Equal("<Result Result=""SUCCESS""><Packet><AddressBooks><AddressBook><Id>I1</Id><Name>Name</Name></AddressBook><AddressBook><Id>I2</Id><Name>Name</Name></AddressBook></AddressBooks></Packet></Result>", c.GetAddressBooks())
        Assert.Contains("<Contact>Cat Smith</Contact>", c.Search("I2", "<Filter><Who>Smith</Who></Filter>"))
        Assert.Contains("<Contact>Bob Jones</Contact>", c.Search("", "<Filter><Who>Jones</Who></Filter>"))
        ' An empty book id searches every account; an unknown one answers NOTAVAILABLE.
        Assert.Contains("NOTAVAILABLE", c.Search("X9", "<Filter/>"))
        ' Pictures come back as base64 image data; an unknown id gives an empty string.
        Assert.Equal(New Drawing.Size(2, 3), New Drawing.Bitmap(New MemoryStream(Convert.FromBase64String(c.GetPicture(3, "p1")))).Size)
        Assert.Equal("", c.GetPicture(1, "zz"))
        Assert.Contains("<Action><Id>ShowContact</Id><Text>Show Contact</Text></Action>", c.GetActions("c1"))
        Assert.Equal("<Result Result=""SUCCESS""><Done><Action>Dial</Action></Done></Result>", c.DoAction("Dial", "c2", "<Values/>"))
        Assert.Equal("Dial c2", m_Account.Log.Last)
    End Sub

    <Fact>
    Public Sub IpcSetStateDrivesLyncAndTheBusyLamp()
        ' The driver is pointed at a new empty folder, and the reports it writes go into an empty
        ' file with a device-style name there, so they can be read back.
        BusyLightDriver.DeviceManagement.DeviceFolder = Path.Combine(Path.GetTempPath(), "hid-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(BusyLightDriver.DeviceManagement.DeviceFolder)
        Dim f As String = Path.Combine(BusyLightDriver.DeviceManagement.DeviceFolder, "vid_27bb&pid_3bca")
        File.WriteAllBytes(f, New Byte() {})
        Dim c As Contacts = NewContacts(True)
        Dim Presence = Function() LyncClient.GetClient().Self.Contact.GetContactInformation(ContactInformationType.Availability)
        Dim Rgb = Function()
                      Dim b() As Byte
                      ' The file is read with FileShare.ReadWrite since the driver may still hold
                      ' it open. The colour is the three bytes at offset 3 of the last 65 bytes,
                      ' e.g. bytes 68 to 70 of a 130-byte file.
                      Using s As New FileStream(f, FileMode.Open, FileAccess.Read, FileShare.ReadWrite) : b = New Byte(CInt(s.Length) - 1) {} : s.Read(b, 0, b.Length) : End Using
                      Return String.Join(",", b.Skip(b.Length - 65 + 3).Take(3))
                  End Function
        c.SetState(1, 1, 0)
        Assert.Equal(ContactAvailability.Busy, Presence())
        Assert.Equal("255,0,0", Rgb())
        c.SetState(0, 1, 0)
        Assert.Equal(ContactAvailability.DoNotDisturb, Presence())
        Assert.Equal("255,0,255", Rgb())
        c.SetState(0, 0, 0)
        Assert.Equal(ContactAvailability.Free, Presence())
        Assert.Equal("0,255,0", Rgb())
    End Sub

    ''' <summary>The host program stand-in running the Integrator with -id (see stubs/IntegratorHost), fed lines.</summary>
    Private Shared Function RunHost(ParamArray sLines() As String) As String()
        Dim sDir As String = Path.GetDirectoryName(GetType(IntegratorTests).Assembly.Location)
        ' IntegratorHost.exe is run under mono with an id built from this process's id, so each
        ' test run gets its own IPC address.
        Dim psi As New ProcessStartInfo("mono", Path.Combine(sDir, "IntegratorHost.exe") & " -id=t" & Process.GetCurrentProcess.Id) With {
            .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True, .WorkingDirectory = sDir}
        Using p As Process = Process.Start(psi)
            Dim lOut As New List(Of String)
            ' Output lines arrive on another thread, so the list is locked while a line is added.
            AddHandler p.OutputDataReceived, Sub(s, e) If e.Data IsNot Nothing Then SyncLock lOut : lOut.Add(e.Data) : End SyncLock
            p.BeginOutputReadLine()
            For Each s In sLines
                p.StandardInput.WriteLine(s)
            Next
            ' After the timed wait, the parameterless WaitForExit also waits until the redirected
            ' output has been read to its end, so the list is complete.
            Assert.True(p.WaitForExit(60000), "The Integrator did not quit")
            p.WaitForExit()
            Return lOut.ToArray
        End Using
    End Function

    <Fact>
    Public Sub IpcStartWithIdAnswersAndQuits()
        Dim s() As String = RunHost("GetEvent", "GetAddressBooks", "Quit")
        ' Only the connect line and the answer lines are compared: without the licence
        ' GetAddressBooks answers -4, and the empty event queue answers NODATA.
        Assert.Equal({"Connected to ipc://C-t" & Process.GetCurrentProcess.Id,
                      "GetEvent: <Result Result=""FAILURE"" ErrorCode=""NODATA""><Packet /></Result>",
                      "GetAddressBooks: <Result Result=""FAILURE"" ErrorCode=""-4""><Packet /></Result>",
                      "Quit: <Result Result=""SUCCESS""><Packet /></Result>"}, s.Where(Function(l) InStr(l, "Connected") = 1 OrElse InStr(l, ": <") > 0))
    End Sub

    <Fact>
    Public Sub IpcQuitsWhenTheHostsKeepAliveHandleGoes()
        ' The host closes its keep-alive handle after one picture request; RunHost's exit
        ' assertion shows that the program then quits.
        Dim s() As String = RunHost("GetPicture 1|x", "Close")
        Assert.Contains(s, Function(l) l.StartsWith("GetPicture: iVBOR"))
    End Sub
End Class
