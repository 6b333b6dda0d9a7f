Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Xml
Imports UCClient

''' <summary>
''' Connects the shared ClientApp.gDevice to a tray menu, to device events, to a local HTTP and
''' WebSocket listener and to an IPC remoting channel. LoadTray builds the tray's item packet and
''' assigns gCDevice, and the tray's clicks come back through DoAction, which dispatches on the verb
''' before the first parenthesis. InitHttp starts the listener, and its callback re-arms itself and
''' passes each request to ProcessHttpRequest. That method routes by path: to a proxy for the CRM
''' URL, to HTML search fragments, to JSON timeline or context answers built from device searches,
''' or to a device event. JSON is turned into dbPacket and back through XML with the Newtonsoft
''' converter.
''' </summary>
Module basIntegrator

    ''' <summary>
    ''' The same object as ClientApp.gDevice, held WithEvents so that gCDevice_DeviceEvent receives
    ''' its DeviceEvent. It stays Nothing, and that handler stays silent, until LoadTray assigns it.
    ''' </summary>
    Public WithEvents gCDevice As UCClient.Device = Nothing
    ''' <summary>
    ''' LoadTray sets properties on this menu but never creates it, so it must be assigned before
    ''' LoadTray runs. Its DoAction event drives the DoAction method below.
    ''' </summary>
    Public WithEvents gTrayMenu As UCClientUI.TrayMenu = Nothing

    Public gProductName As String = "Integrator"
    Public gVisualStyle As String = ""

    ''' <summary>
    ''' Created and registered only by InitRpcContacts, and only when the command line carries a
    ''' non-empty -id= value.
    ''' </summary>
    Private gSrvChannel As System.Runtime.Remoting.Channels.Ipc.IpcServerChannel
    ''' <summary>
    ''' A named, manual-reset handle created unsignaled as "S-" plus the contacts id. Code in this
    ''' module only creates it, and the Friend scope lets other code in the assembly wait on it or
    ''' signal it.
    ''' </summary>
    Friend gwhEvent As System.Threading.EventWaitHandle
    ''' <summary>
    ''' Set by InitHttp. HttpCallback works on the listener passed as AsyncState, which is this same
    ''' object.
    ''' </summary>
    Private lHttp As System.Net.HttpListener

    ''' <summary>
    ''' Describes each tray entry as an "Item" child packet whose comma-separated attributes give
    ''' type, action, text, picture and policy. Each Action string later returns to DoAction, so
    ''' "Contacts()" arrives with the verb CONTACTS and empty text.
    ''' </summary>
    Sub LoadTray()
        On Error GoTo ehError

        Dim xPacket As New dbPacket
        ' Read once here, but only the non-branded branch uses it, for the Dtmf flag.
        Dim xCapabilities As dbPacket = ClientApp.gDevice.GetProperty("Capabilities")
        ' When the branding device text matches this value, the menu is reduced: no recent calls,
        ' phone, call history, call preview or DTMF.
        Dim bFenvevan As Boolean = UCase(libBranding.GetBrandingText("Device", "")) = "FENVEVAN"

        ' This assignment attaches gCDevice_DeviceEvent to the device. Before it runs, device
        ' events are not handled in this module.
        gCDevice = ClientApp.gDevice

        If bFenvevan Then
            xPacket.Append(New dbPacket("Item", "Type=Makecall,Policy=Control"))
            xPacket.Append(New dbPacket("Item", "Type=Separator"))
            xPacket.Append(New dbPacket("Item", "Type=Item,Action=Contacts(),Text=Address Book,Picture=AddressBook16,Policy=ViewAb"))
            xPacket.Append(New dbPacket("Item", "Type=Item,Action=Settings(),Text=Configuration,Picture=Settings16,Policy=EditOwn"))
            xPacket.Append(New dbPacket("Item", "Type=Separator"))
            ' QT fills the "<1>" placeholder with the application display name, so the exit entry
            ' names the running application.
            xPacket.Append(New dbPacket("Item", "Type=Item,Action=Quit(),Picture=Exit16,Translated=1,Text=" & QT("Exit <1>", False, gAppDisplayName, "")))

            gTrayMenu.Parent = frmSplash
            gTrayMenu.PreviewCalls = False
            gTrayMenu.SupportDtmf = False
        Else
            xPacket.Append(New dbPacket("Item", "Type=Makecall,Policy=Control"))
            xPacket.Append(New dbPacket("Item", "Type=Recent,Policy=Control"))
            xPacket.Append(New dbPacket("Item", "Type=Separator,Policy=Control"))
            ' This action has no parentheses. DoAction's parse appends "(" before searching for
            ' one, so the whole string "Phone" becomes the verb PHONE.
            xPacket.Append(New dbPacket("Item", "Type=Item,Action=Phone,Text=" & QT("Open <1>", False, "Lync", "")))
            xPacket.Append(New dbPacket("Item", "Type=Item,Action=Contacts(),Text=Address Book,Picture=AddressBook16,Policy=ViewAb"))
            xPacket.Append(New dbPacket("Item", "Type=Item,Action=CallHistory(),Text=Call History,Picture=CallHistory16"))
            xPacket.Append(New dbPacket("Item", "Type=Item,Action=Settings(),Text=Configuration,Picture=Settings16,Policy=EditOwn"))
            xPacket.Append(New dbPacket("Item", "Type=Separator"))
            xPacket.Append(New dbPacket("Item", "Type=Item,Action=Quit(),Picture=Exit16,Translated=1,Text=" & QT("Exit <1>", False, gAppDisplayName, "")))

            gTrayMenu.Parent = frmSplash
            ' Call preview comes from a user setting, and DTMF support comes from the device
            ' capabilities, defaulting to "1" when the capability is absent.
            gTrayMenu.PreviewCalls = IsTrue(GetSetting("User\Interface\Preview", ""))
            gTrayMenu.SupportDtmf = IsTrue(xCapabilities.Value("Dtmf", "1"))

        End If

        ' Applies to both branches. It is set before Initialize, like the other flags, so that the
        ' menu is built with them.
        gTrayMenu.SupportPackages = True

        ' Called last, once Parent and every flag are set, with the item packet assembled above.
        gTrayMenu.Initialize(gAppDisplayName, xPacket, UCClientUI.UCClientUi.Device)
        Exit Sub

' Resume Next continues with the statement after the failing one, so a single failed Append or
' property still lets the later lines, Initialize included, run.
ehError:
        DealError(Err.Description & "  @  basIntegrator.LoadTray")
        Resume Next

    End Sub
    ''' <summary>
    ''' Splits the action at its first "(": the upper-cased text before it is the verb, and
    ''' everything after it is sText, a closing ")" included. Each case below strips that ")" where
    ''' it needs to.
    ''' </summary>
    Sub DoAction(sAction As String, xValues As dbPacket) Handles gTrayMenu.DoAction

        On Error GoTo ehError

        ' Example: "Contacts(Smith)" gives verb CONTACTS and sText "Smith)". With no "(", InStr
        ' finds the "(" appended here, one past the end, so the verb is the whole string and sText
        ' is empty.
        Dim sVerb As String = UCase(Left(sAction, InStr(sAction & "(", "(") - 1))
        Dim sText As String = Mid(sAction, InStr(sAction & "(", "(") + 1)
        Dim xPacket As dbPacket
        Dim xFilter As dbFilter
        Dim xResult As dbResult
        Dim sCustom As String
        Dim xConnection As UCClient.Connection
        Dim sCid As String
        Dim xValuesOut As dbValues

        Select Case sVerb
            Case "LYNCDIAL"
                UCClientUI.UCClientUi.LyncDial(sText)
            Case "CONFIGURATIONCHANGED"
                ' The configuration change reaches Contacts only for the branded device; otherwise
                ' the verb does nothing.
                If UCase(libBranding.GetBrandingText("Device", "")) = "FENVEVAN" Then
                    xPacket = New dbPacket("Event")
                    Contacts.PostEvent(Contacts.EventType.ConfigurationChanged, xPacket)
                End If

            Case "SETPROFILE"
                ' Only the first four characters are sent, which also drops the trailing ")".
                ' Example: "SetProfile(Away)" gives sText "Away)" and sets "Away".
                ClientApp.gDevice.SetProperty("Availability", Left(sText, 4))
            Case "DOUBLECLICK", "PHONE"
                ClientApp.gDevice.DoAction("ShowPhone", "", Nothing)
            Case "CALLHISTORY"
                ' A minimized window is restored before Show so that it reappears at normal size.
                ' Initialize runs after the form is shown.
                If frmCallHistory.WindowState = FormWindowState.Minimized Then frmCallHistory.WindowState = FormWindowState.Normal
                frmCallHistory.Show()
                frmCallHistory.Initialize(ClientApp.gDevice)
                frmCallHistory.Focus()

            Case "CONTACTS"
                If frmAB.WindowState = FormWindowState.Minimized Then frmAB.WindowState = FormWindowState.Normal
                ' Uses a Caption value from xValues when one is present and keeps the current
                ' title otherwise.
                frmAB.Text = xValues.Value("Caption", frmAB.Text)
                frmAB.Show()
                frmAB.Focus()
                ' Example: "Contacts(Smith)" leaves "Smith", which is typed into the search box
                ' and searched at once. "Contacts()" leaves an empty string, and the results are
                ' instead initialized from the Filter subpacket of xValues.
                If Right(sText, 1) = ")" Then sText = Left(sText, Len(sText) - 1)
                frmAB.txtWho.Text = sText
                If Len(sText) > 0 Then
                    frmAB.btnSearch_Click(Nothing, Nothing)
                Else
                    xFilter = New dbFilter(xValues.SubPacket("Filter", True))
                    frmAB.ABResults.Initialize(Nothing, xFilter)
                End If

            Case "MULTIACTION"
                If frmAB.WindowState = FormWindowState.Minimized Then frmAB.WindowState = FormWindowState.Normal
                frmAB.Show()
                frmAB.Focus()
                frmAB.BringToFront()
                ' Setting TopMost and then clearing it lifts the window above the others without
                ' leaving it always on top.
                frmAB.TopMost = True
                frmAB.TopMost = False
                frmAB.txtWho.Text = Trim(xValues.Value("Tel"))
                frmAB.pnlAdvanced.Expand()
                ' The device combo is selected from DeviceId before the search button is
                ' triggered, so the search runs with that selection in place.
                SetComboId(frmAB.cmbDevice, xValues.Value("DeviceId"))
                frmAB.btnSearch_Click(Nothing, Nothing)

            Case "SETTINGS"
                ' BeginInvoke queues Async_Configure on the splash form's UI thread and returns at
                ' once, passing xValues as its only argument.
                ClientApp.gfrmSplash.BeginInvoke(New ClientApp.Delegate_Async_Configure(AddressOf ClientApp.Async_Configure), New Object() {xValues})

            Case "QUIT"
                ' The shutdown order is UI quit, tray icon hidden, device unloaded, system-event
                ' handlers detached, and then End, which stops the process. No code after End in
                ' this method runs.
                UCClientUI.UCClientUi.Quit()
                If gTrayMenu IsNot Nothing Then gTrayMenu.HideTrayIcon()
                If ClientApp.gDevice IsNot Nothing Then ClientApp.gDevice.Unload()

                RemoveHandler Microsoft.Win32.SystemEvents.DisplaySettingsChanged, AddressOf ClientApp.DisplaySessionOrPowerChanged
                RemoveHandler Microsoft.Win32.SystemEvents.PowerModeChanged, AddressOf ClientApp.DisplaySessionOrPowerChanged
                RemoveHandler Microsoft.Win32.SystemEvents.SessionSwitch, AddressOf ClientApp.DisplaySessionOrPowerChanged

                End

            ' Matched so that a single click does nothing.
            Case "CLICK"
            Case "DIAL", "DIALUI", "MAKECALL"
                ' The tray's "Make Call..." (no number) asks for the number, as the Communicator does.
                If sVerb = "MAKECALL" And sText = ")" Then Call New frmMakeCall().ShowMakeCall(sText) : Exit Sub
                ' Only DIALUI brings the splash window to the foreground before dialling.
                If sVerb = "DIALUI" Then Win32.SetForegroundWindow(ClientApp.gfrmSplash.Handle)
                ' A leading "[" stands for "+", so "[4412" becomes "+4412".
                If Left(sText, 1) = "[" Then sText = "+" & Mid(sText, 2)
                ' The text has the form "number,custom=value)". Example: "123,custom=abc)" gives
                ' sCustom "custom=abc)" here and sText "123" on the next line.
                sCustom = Mid(sText, InStr(sText & ",", ",") + 1)
                sText = Left(sText, InStr(sText & ",", ",") - 1)
                ' "custom=" is matched case-insensitively and skipped by its 7 characters, leaving
                ' "abc)" and then "abc". With no comma, or no "custom=" after it, the search finds
                ' the copy appended here at the end, so sCustom becomes empty.
                sCustom = Mid(sCustom, InStr(sCustom & "custom=", "custom=", vbTextCompare) + 7)
                sCustom = Left(sCustom, InStr(sCustom & ")", ")") - 1)
                xResult = ClientApp.gDevice.MakeCall(DigitsOnly(sText, True), sCustom)
                ' On failure the device's error text is translated and shown as a tray hint keyed
                ' "NoDial".
                If Not xResult.Success Then gTrayMenu.ShowHint("NoDial", QT(xResult.ErrorText, False, "", ""))
            Case "SETDATA"
                If Right(sText, 1) = ")" Then sText = Left(sText, Len(sText) - 1)
                sCid = ""
                ' sCid is cleared first and tested afterwards, so this call is relied on to fill
                ' it with the id of a connection in one of the listed states. If it stays empty,
                ' nothing is saved.
                xConnection = ClientApp.gDevice.GetConnection(sCid, "Connected,Conferenced,Dialing,Network,Ringback")
                If Len(sCid) > 0 Then
                    xValuesOut = New dbValues
                    xValuesOut.Value("Custom") = sText
                    xValuesOut.Value("Id") = sCid
                    ' Writes the text as the Custom value of that connection, under the
                    ' connection's AccountId.
                    ClientApp.gDevice.Save("Connection", xConnection.Value("AccountId"), xValuesOut)
                End If

            Case "RECORDSUSPEND"
                ' The five-second balloon appears only when the recording UI setting is true. The
                ' suspension itself happens either way.
                If IsTrue(Common.xCombinedSettings.Value("User\Recording\UI")) Then
                    gTrayMenu.TrayIcon.ShowBalloonTip(5000, gAppDisplayName, QT("Recording muted", False, "", ""), ToolTipIcon.Info)
                End If
                ClientApp.gDevice.RecordSuspend("*")
            Case "RECORDRESUME"
                If IsTrue(Common.xCombinedSettings.Value("User\Recording\UI")) Then
                    gTrayMenu.TrayIcon.ShowBalloonTip(5000, gAppDisplayName, QT("Recording unmuted", False, "", ""), ToolTipIcon.Info)
                End If
                ClientApp.gDevice.RecordResume("*")
            Case "ANSWER"
                ClientApp.gDevice.Answer("*")
            Case "HANGUP"
                ClientApp.gDevice.Hangup("*")
            Case "HOLD"
                ClientApp.gDevice.Hold("*")
            Case "UNHOLD"
                ClientApp.gDevice.Unhold("*")
        End Select
        Exit Sub

ehError:
        ' Resume Next carries on after the failing statement, so an error inside one case does not
        ' stop the method.
        DealError(Err.Description & "  @  basIntegrator.DoAction") : Resume Next

    End Sub

    ''' <summary>
    ''' Works only for the address book and call history forms; any other form returns untouched. A
    ''' stored location is applied when its Y is non-negative, and a stored size when its height is
    ''' over 100. The form is then kept inside the primary screen's working area.
    ''' </summary>
    Public Sub RestoreLocation(frm As Form)

        On Error GoTo ehError

        Dim sName As String
        Dim pt As New Point(-1, -1)
        Dim sz As New Size(-1, -1)

        sName = UCase(frm.Name)

        Select Case sName
            Case "FRMAB"
                pt = My.Settings.LocationAB
                sz = My.Settings.SizeAB
            Case "FRMCALLHISTORY"
                pt = My.Settings.LocationHistory
                sz = My.Settings.SizeHistory
            Case Else
                Exit Sub
        End Select

        If pt.Y >= 0 Then frm.Location = pt
        If sz.Height > 100 Then frm.Size = sz

        ' Example: working area bottom 1040, form height 600, restored top 700. The bottom would
        ' be 1300, so the top moves to 440. The right edge is treated the same way.
        If frm.Bottom > Screen.PrimaryScreen.WorkingArea.Bottom Then frm.Top = Screen.PrimaryScreen.WorkingArea.Bottom - frm.Height
        If frm.Right > Screen.PrimaryScreen.WorkingArea.Right Then frm.Left = Screen.PrimaryScreen.WorkingArea.Right - frm.Width

        ' These run after the bottom and right clamps, so a form taller or wider than the working
        ' area ends up pinned at 0 instead of off-screen above or to the left.
        If frm.Top < 0 Then frm.Top = 0
        If frm.Left < 0 Then frm.Left = 0

        Exit Sub

ehError:
        DealError(Err.Description & "  @  basInterface.RestoreLocation") : Resume Next

    End Sub
    ''' <summary>
    ''' Stores location and size for the same two forms that RestoreLocation reads. The Case Else
    ''' branch changes nothing, but Save still runs for every form.
    ''' </summary>
    Public Sub SaveLocation(frm As Form)

        On Error GoTo ehError

        Select Case UCase(frm.Name)
            Case "FRMAB"
                My.Settings.LocationAB = frm.Location
                My.Settings.SizeAB = frm.Size
            Case "FRMCALLHISTORY"
                My.Settings.LocationHistory = frm.Location
                My.Settings.SizeHistory = frm.Size
            Case Else
                frm = frm
        End Select

        My.Settings.Save()
        Exit Sub

ehError:
        DealError(Err.Description & "  @  basInterface.SaveLocation") : Resume Next

    End Sub
    ''' <summary>
    ''' Makes the same device call as DoAction's PHONE and DOUBLECLICK verbs.
    ''' </summary>
    Public Sub ShowPhone()

        On Error GoTo ehError

        ClientApp.gDevice.DoAction("ShowPhone", "", Nothing)
        Exit Sub

ehError:
        DealError(Err.Description & " @ basInterface.ShowPhone")
        Resume Next

    End Sub

    ''' <summary>
    ''' CONNECTIONUPDATE is handed straight back to the device's UpdateConnection action along with
    ''' the packet's id. A private MAKECALL becomes an event carrying the number passed through
    ''' DigitsOnly; that event is posted to Contacts and then pushed to WebSocket clients through
    ''' wsEvent.
    ''' </summary>
    Private Sub gCDevice_DeviceEvent(Packet As UCClient.dbPacket) Handles gCDevice.DeviceEvent
        On Error GoTo ehError

        Select Case UCase(Packet.Value("Event"))

            Case "CONNECTIONUPDATE"
                ClientApp.gDevice.DoAction("UpdateConnection", Packet.Id, Packet)

            Case "PRIVATE"
                Select Case UCase(Packet.Value("PrivateEvent"))
                    Case "MAKECALL"
                        Dim xEvent As New dbPacket("Event")
                        xEvent.Value("Number") = DigitsOnly(Packet.Value("Number"), True)
                        Contacts.PostEvent(Contacts.EventType.MakeCall, xEvent)
                        ' Set only after PostEvent, so Contacts receives the event without this
                        ' field, and the WebSocket copy carries the numeric event type as a
                        ' string.
                        xEvent.Value("Event") = CInt(Contacts.EventType.MakeCall) & ""
                        wsEvent(xEvent)
                End Select
        End Select

        Exit Sub

ehError:
        DealError(Err.Description & " @ basInterface.gDevice_DeviceEvent") : Resume Next

    End Sub

    Sub SettingsChange()
    End Sub
    ''' <summary>
    ''' Reads the id after "-id=" (matched case-insensitively) up to the first space. Example:
    ''' "-ID=42 /x" gives "42". Without the switch, InStr finds the appended "-id=" past the end,
    ''' the id is empty, and nothing is created.
    ''' </summary>
    Friend Sub InitRpcContacts()

        Dim sId As String

        On Error GoTo ehError

        sId = Mid(Command(), InStr(Command() & "-id=", "-id=", vbTextCompare) + 4)
        Integrator.Contacts.Id = Trim(Left(sId, InStr(sId & " ", " ") - 1))
        If Len(Contacts.Id) = 0 Then Exit Sub

        ' The handle and the channel both derive their names from the id ("S-" and "C-"), so a
        ' peer that knows the id can find both of them.
        gwhEvent = New Threading.EventWaitHandle(False, Threading.EventResetMode.ManualReset, "S-" & Contacts.Id)
        gSrvChannel = New System.Runtime.Remoting.Channels.Ipc.IpcServerChannel("C-" & Contacts.Id)
        ' Mono's IPC channel (a unix socket) cannot be secured, and refuses ensureSecurity.
        Runtime.Remoting.Channels.ChannelServices.RegisterChannel(gSrvChannel, Type.GetType("Mono.Runtime") Is Nothing)
        ' Registers Contacts as a client-activated type on the registered channel.
        Runtime.Remoting.RemotingConfiguration.RegisterActivatedServiceType(GetType(Contacts))

        ' KeepAlive runs on a thread-pool thread, so this method returns without waiting for it.
        Threading.ThreadPool.QueueUserWorkItem(AddressOf Integrator.Contacts.KeepAlive)
        Exit Sub

ehError:
        DealError(Err.Description & " @ ClientApp.InitRpcContacts") : Resume Next

    End Sub

    ''' <summary>
    ''' Listens on two prefixes: plain HTTP on localhost, and HTTPS on the host named by the
    ''' Integrator\HttpsHost setting. Only one BeginGetContext is issued here; HttpCallback
    ''' re-issues it for each later request.
    ''' </summary>
    Sub InitHttp()

        On Error GoTo eh

        lHttp = New HttpListener()
        lHttp.Prefixes.Add("http://localhost:21058/")
        lHttp.Prefixes.Add("https://" & GetSetting("Integrator\HttpsHost", "loopback.phonelink.example") & ":21059/")
        lHttp.Start()
        lHttp.BeginGetContext(New AsyncCallback(AddressOf HttpCallback), lHttp)

        Exit Sub

eh:     DealError(Err.Description & " @ ClientApp.InitHttp") : Resume Next
    End Sub

    ''' <summary>
    ''' The next BeginGetContext is issued before the current request is processed, so a new request
    ''' can be accepted while this one is handled. Without that call the listener would accept no
    ''' further requests.
    ''' </summary>
    Sub HttpCallback(Result As System.IAsyncResult)

        On Error GoTo ehError

        Dim lHttp As HttpListener = Result.AsyncState
        Dim Context As HttpListenerContext = lHttp.EndGetContext(Result)

        lHttp.BeginGetContext(New AsyncCallback(AddressOf HttpCallback), lHttp)
        ProcessHttpRequest(Context)

        Exit Sub

ehError:
        DealError(Err.Description & "  @  HttpCallback") : Resume Next

    End Sub

    ''' <summary>
    ''' The branches are tested in order and the first match wins. That is why the proxy branch,
    ''' which takes every path without the v1 CRM segment, must come before the POST, OPTIONS and
    ''' GET handling that serves that segment.
    ''' </summary>
    Sub ProcessHttpRequest(Context As System.Net.HttpListenerContext)

        On Error GoTo ehError

        Dim resp() As Byte
        Dim slink As String
        Dim oStream As Stream

        Dim Request As System.Net.HttpListenerRequest = Context.Request
        Dim Response As System.Net.HttpListenerResponse = Context.Response

        ' A one-byte body, so branches that only set a status or redirect still write that single
        ' byte, with a matching content length.
        ReDim resp(0)
        slink = Request.Url.LocalPath
        ' Rewrites the alternative path form to the v1 CRM path, case-insensitively, so both forms
        ' reach the same branches below.
        slink = Replace(slink, "GoIntegrator/v1/GoIntegrator", "v1/SugarCRM", , , vbTextCompare)

        ' The WebSocket takes over the connection: no headers or body are written here.
        If Request.IsWebSocketRequest Then
            wsAccept(Context)
            Exit Sub

        ElseIf slink = "/" Or slink = "/sugarCRM" Then

            Response.Redirect("https://" & GetSetting("Integrator\HttpsHost", "loopback.phonelink.example") & ":21059/mobile/")

        ElseIf slink = "/zoho/oauth/" Then
            Response.StatusCode = "200"

        ElseIf slink = "/zoho/oauth/c2c" Then
            ' The request becomes a device event, and its answer is 200 or 404 depending on
            ' RouteResponseToDevice.
            If RouteResponseToDevice(Request) Then
                Response.StatusCode = "200"
            Else
                Response.StatusCode = "404"
            End If

            ' disable caching
        ElseIf InStr(slink, "/cache.manifest", vbTextCompare) > 0 Then
            ' The match is case-insensitive, so any path containing this name gets 404.
            Response.StatusCode = "404"

        ElseIf InStr(slink, "/gointegrator/", vbTextCompare) > 0 Or
               InStr(slink, "/Photos/", vbTextCompare) > 0 Then

            ' Served locally by ProcessHttpGet, the case-insensitive "photos/" path included.
            resp = ProcessHttpGet(slink, Request)

        ElseIf InStr(slink, "v1/sugarCRM", vbTextCompare) = 0 Then

            ' Everything else without the v1 CRM segment is proxied to the CRM URL with the same
            ' path and query, for example "/mobile/index.html".
            resp = ProcessHttpRequest2(slink, Request, Response)

        ElseIf slink = "/cache.manifest" Then

            Response.StatusCode = "404"

            ' process actions
        ElseIf Request.HasEntityBody Then
            Console.WriteLine("Post: " + slink)
            ' A request with a body on the v1 CRM path is handled as a POST, whatever its method.
            resp = ProcessHttpPost(slink, Request)

        Else
            ' A body-less preflight gets the CORS headers, including the allowed methods, and the
            ' one-byte body, then returns before the shared headers below are added.
            If Request.HttpMethod = "OPTIONS" Then
                Console.WriteLine("Options: " + slink)

                Response.AppendHeader("Access-Control-Allow-Origin", AllowedOrigin(Request))
                Response.AppendHeader("Access-Control-Allow-Headers", "content-type, x-access-token, x-refresh-token, x-domain")
                Response.AppendHeader("Access-Control-Allow-Methods", "GET, POST, PUT, DELETE, OPTIONS, HEAD")
                Response.AppendHeader("Access-Control-Allow-Credentials", "true")

                oStream = Response.OutputStream
                oStream.Write(resp, 0, resp.Length)
                oStream.Close()

                Exit Sub
            End If

            ' A body-less DoAction path still goes through ProcessHttpPost, which then reads an
            ' empty body.
            If InStr(slink, "/DoAction", vbTextCompare) > 0 Then
                Console.WriteLine("DoAction: " + slink)
                resp = ProcessHttpPost(slink, Request)
            Else
                resp = ProcessHttpGet(slink, Request)
                Console.WriteLine("Get: " + slink)
            End If
        End If

        ' Shared by every branch that reaches here. The allowed origin is echoed only when
        ' AllowedOrigin finds a match, and is Nothing otherwise.
        Response.AddHeader("Access-Control-Allow-Origin", AllowedOrigin(Request))
        Response.AddHeader("Access-Control-Allow-Headers", "content-type, x-access-token, x-refresh-token, x-domain")
        Response.AddHeader("Access-Control-Allow-Credentials", "true")

        Response.ContentLength64 = resp.Length

        oStream = Response.OutputStream

        oStream.Write(resp, 0, resp.Length)
        oStream.Close()
        Exit Sub

ehError:
        DealError(Err.Description & "  @  ProcessHttpRequest") : Resume Next

    End Sub

    ''' <summary>The page origin that may read the answers: the CRM's (Integrator\CrmUrl) or the listener's own; any other gets none.</summary>
    Function AllowedOrigin(Request As System.Net.HttpListenerRequest) As String
        Dim sOrigin As String = Request.Headers.Item("Origin")
        For Each sUrl As String In {GetSetting("Integrator\CrmUrl", "https://crmhost.example"), Request.Url.ToString}
            If String.Equals(sOrigin, New Uri(sUrl).GetLeftPart(UriPartial.Authority), StringComparison.OrdinalIgnoreCase) Then Return sOrigin
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Forwards the method, the headers (except Content-Length) and any body to the CRM URL plus
    ''' the original path and query, then copies the answer's headers and bytes back. A WebException
    ''' that carries a response passes that status, its headers and its body through. Any other
    ''' failure leaves no stream and returns Nothing.
    ''' </summary>
    Function ProcessHttpRequest2(sReq As String, Request As System.Net.HttpListenerRequest, Response As System.Net.HttpListenerResponse) As Byte()

        Dim httpReq As HttpWebRequest = System.Net.WebRequest.Create(GetSetting("Integrator\CrmUrl", "https://crmhost.example") & Request.Url.PathAndQuery)
        Dim httpRes As HttpWebResponse = Nothing
        Dim rStream As System.IO.Stream = Nothing

        Dim rawBytes As Byte() = Nothing

        Try
            ' copy in headers
            httpReq.Method = Request.HttpMethod

            For Each Header As String In Request.Headers.AllKeys

                If Header = "Content-Length" Then Continue For

                Try
                    ' The web request refuses restricted headers such as Host through Headers.Add
                    ' and throws ArgumentException. The empty Catch drops those headers and keeps
                    ' copying the rest.
                    httpReq.Headers.Add(Header, Request.Headers(Header))
                Catch

                End Try

            Next

            ' copy body if any
            If Request.HasEntityBody Then
                Dim Reader As Stream = Request.InputStream
                Dim Writer As Stream = httpReq.GetRequestStream()

                ' The body must be written before GetResponse, which sends the request.
                Reader.CopyTo(Writer)
            End If

            httpRes = httpReq.GetResponse()

            ' copy in response header
            For Each Header As String In httpRes.Headers.AllKeys

                If Header = "Content-Length" Then Continue For

                Try
                    ' Headers the listener response will not take are skipped the same way;
                    ' Content-Length is left out because ContentLength64 is set from the bytes
                    ' actually returned.
                    Response.Headers.Add(Header, httpRes.Headers(Header))
                Catch ex As ArgumentException

                Catch

                End Try

            Next

            rStream = httpRes.GetResponseStream
        Catch ex As System.Net.WebException

            httpRes = TryCast(ex.Response, System.Net.HttpWebResponse)

            If httpRes IsNot Nothing Then

                For Each Header As String In httpRes.Headers.AllKeys

                    If Header = "Content-Length" Then Continue For

                    Try
                        Response.Headers.Add(Header, httpRes.Headers(Header))
                    Catch ex2 As ArgumentException

                    Catch

                    End Try

                Next

                ' The error status from the CRM is passed on unchanged, for example a 401.
                Response.StatusCode = httpRes.StatusCode

                rStream = httpRes.GetResponseStream
            End If
        Catch ex As Exception
            ex = ex
        End Try


        Try

            If rStream Is Nothing Then
                Return Nothing
            End If

            Dim xEncoding As Encoding = Encoding.GetEncoding(0)
            Dim rdr As New BinaryReader(rStream)
            ' Reads at most 10,000,000 bytes; a longer body is cut at that length.
            rawBytes = rdr.ReadBytes(10000000)
            rdr.Close()
            rStream.Close()
            httpRes.Close()

        Catch ex As Exception
            ex = ex

        End Try


        Return rawBytes

    End Function

    ''' <summary>
    ''' Packs the request into an "http" packet with Event HTTPCALLBACK, the method, URI and
    ''' version. Each header becomes a "header" child whose name attribute holds the key and whose
    ''' text holds the value, and the body is read as text. The packet is raised as a device event
    ''' and the function returns True.
    ''' </summary>
    Private Function RouteResponseToDevice(Request As System.Net.HttpListenerRequest) As Boolean

        On Error GoTo eh

        Dim xPacket As New dbPacket("http")
        Dim xHeaders As dbPacket
        Dim xHeader As dbPacket

        xPacket.Value("Event") = "HTTPCALLBACK"
        xPacket.Value("Method") = Request.HttpMethod
        xPacket.Value("Uri") = Request.Url
        xPacket.Value("Version") = Request.ProtocolVersion
        xHeaders = xPacket.SubPacket("Headers", True)

        For Each sKey As String In Request.Headers.AllKeys
            xHeader = New dbPacket("header")
            xHeader.Attribute("name") = sKey
            xHeader.InnerText = Request.Headers(sKey)
            xHeaders.Append(xHeader)
        Next

        If Request.HasEntityBody Then
            Using Reader As System.IO.StreamReader = New IO.StreamReader(Request.InputStream)
                xPacket.Value("Body") = Reader.ReadToEnd
            End Using
        End If

        ClientApp.gDevice.RaiseDeviceEvent(xPacket)

        Return True

eh:     DealError(Err.Description & "  @  RouteResponseToDevice") : Resume Next

    End Function

    ''' <summary>
    ''' Image paths are answered with image bytes. Other paths starting with "/" get the Search page
    ''' resource, unless a Text query parameter is present, in which case the page is replaced by an
    ''' HTML fragment of per-account results. The fragment is encoded with the request's content
    ''' encoding.
    ''' </summary>
    Function ProcessHttpGet(sReq As String, Request As System.Net.HttpListenerRequest) As Byte()

        Dim sAction As String
        Dim szResult As String = ""
        Dim oConverter As New ImageConverter
        Dim oEncoding As System.Text.Encoding

        On Error GoTo ehError

        oEncoding = Request.ContentEncoding
        sAction = Mid(sReq, 2, InStr(2, sReq & "/", "/") - 2)

        If InStr(sReq, "v1/sugarCRM/images/", vbTextCompare) > 0 Then
            ' "/v1/sugarCRM/images/" is 20 characters long, so Mid from 21 leaves the image name.
            ' Example: ".../images/Ac" gives "Ac".
            sReq = Mid(sReq, 21)

            Dim xi As Image = My.Resources.ResourceManager.GetObject(sReq)
            ' Looked up first among the resources, then as a device icon, and finally replaced by
            ' the Contact16 resource, so an image is returned even for an unknown name.
            If xi Is Nothing Then xi = ClientApp.gDevice.GetPicture("Icon", sReq)
            If xi Is Nothing Then xi = My.Resources.Contact16

            Return CType(oConverter.ConvertTo(xi, GetType(Byte())), Byte())

        ElseIf InStr(sReq, "photos/", vbTextCompare) > 0 Then
            ' "/photos/" is 8 characters long, so Mid from 9 leaves the photo key, for example
            ' "abc.png". An unknown key falls back to Contact16.
            sReq = Mid(sReq, 9)

            Dim xi As Image = ClientApp.gDevice.GetPicture("Photo", sReq)
            If xi Is Nothing Then xi = My.Resources.Contact16
            Return CType(oConverter.ConvertTo(xi, GetType(Byte())), Byte())
        Else
            If Left(sReq, 1) = "/" Then
                szResult = My.Resources.Search
            End If
        End If

        If Request.QueryString("Text") IsNot Nothing Then

            szResult = ""

            ' An empty Text parameter lists each matching contact with an Open link, followed by
            ' TEXT messages from that contact's email address. A non-empty Text lists each
            ' contact's telephone numbers as call links, grouped by account.
            If Len(Request.QueryString("Text")) = 0 Then
                ' search whole world
                Dim iMatches As Integer
                Dim xFilter As dbFilter
                Dim xResult As dbResult

                xFilter = New dbFilter("Who", Request.QueryString("Text"))
                xResult = Nothing

                For Each xContact As UCClient.Interfaces.IDeviceContacts In New UCClient.AccountManagement("IDeviceContacts")

                    If xContact IsNot Nothing And xFilter.Count > 0 Then
                        xFilter.Value("MaxRows") = 5
                        ' Each account is searched with the same filter, capped at 5 rows.
                        xResult = xContact.Search("Contact", xFilter)
                    End If

                    iMatches = 0

                    If xResult.Success Then

                        For Each xPacket As UCClient.dbPacket In xResult.Entities

                            szResult += "<div class='result-block open'>" +
                                "<div class='result-header'>" +
                                    "<img class='result-arrow-down' src='data:image/png;base64,iVBORw0KGgoAAAANSUhEUgAAAAgAAAAGCAIAAABxZ0isAAAAAXNSR0IArs4c6QAAAARnQU1BAACxjwv8YQUAAAAJcEhZcwAADsMAAA7DAcdvqGQAAAB3SURBVBhXY/iPAzAUNPeWdkws75wER2UdE9OqWhjWbNvTMHFmy9S5bdPmAVHLlDkNE2Zu2H2Q4fPXb6u372maNBsoBERAxuY9h0FGAfHnL99Wb9vdOHFW8+TZW/cdAVvxn+Hfv39A6uPnL+t37t9x8DiE++/fPwBAOm1JTZ6KiwAAAABJRU5ErkJggg=='>" +
                                    "<img class='result-arrow-right' src ='data:image/png;base64,iVBORw0KGgoAAAANSUhEUgAAAAYAAAAICAYAAADaxo44AAAAAXNSR0IArs4c6QAAAARnQU1BAACxjwv8YQUAAAAJcEhZcwAADsIAAA7CARUoSoAAAACSSURBVBhXY/gPBGlVLf837D4IYoLBv3///jMxAIEAHy/Dhas3GLbsPQLiMjAyMjKAJUAMFhZmhvPXbjBs238UZApEAgSYmJiAmJHh3NXrDLsOn0RIwADQeIbvP34gJP4BtYMEtVQVGZysTCESIME/f/4waAIFPeysGfh4uCESv3//YdBRVQYKWjHwcHMCLf/PAADL30J5aZQPyQAAAABJRU5ErkJggg=='>" +
                                    "<img src='https://loopback.phonelink.example:21059/v1/sugarCRM/images/" & xContact.Id & "'/> " &
                                        DisplayName(xPacket) & " <a href='#' onclick='showContact(" & Chr(34) & xContact.Id & ":" & xPacket.Id & Chr(34) & ")'>Open</a>" +
                                "</div>" +
                                "<div class='contact-list' id='Contact_" & xPacket.Id & "'>"

                            szResult += "<div class='hr'></div>"
                            Dim xMsgFilter As New dbFilter
                            xMsgFilter.Value("Type") = "TEXT"
                            ' Messages are matched on the contact's Email value. The per-contact
                            ' match count is reset just below, so "No matches found" reflects
                            ' messages, not contacts.
                            xMsgFilter.Value("From") = xPacket.Value("Email")

                            iMatches = 0

                            xResult = ClientApp.gDevice.GetMessages(xMsgFilter, 25)

                            If xResult IsNot Nothing AndAlso xResult.Success Then

                                For Each xItem As UCClient.dbPacket In xResult.Entities

                                    szResult += "<div class='contact'>"

                                    szResult += "<div class='ellipsis mb-3'>" +
                                                    "<div class='contact-name'><a href='#' onclick='showContact(" & Chr(34) & xContact.Id & ":" & xPacket.Id & Chr(34) & ")'>" & SafeText(xItem.Value("Subject")) & "</a></div>" +
                                                    "<i>" & Format(CDate(xItem.Value("Sent")), "d") & "</i>" +
                                                "</div>"

                                    szResult += "<div class='ellipsis'>" +
                                                        "<div class='contact-other'>" & SafeText(Microsoft.VisualBasic.Left(xItem.Value("Body"), 250)) & "</div>" +
                                                    "</div>"

                                    szResult += "</div>"
                                    iMatches += 1

                                Next

                            End If

                            If iMatches = 0 Then
                                szResult += "<div class='no-matches'>" + "No matches found" + "</div>"
                            End If

                            ' Closes the contact-list div and the result-block div opened in the
                            ' contact header.
                            szResult += "</div></div>"

                        Next

                    End If

                Next

            Else

                Dim iMatches As Integer
                Dim xFilter As dbFilter
                Dim xResult As dbResult

                xFilter = New dbFilter("Who", Request.QueryString("Text"))
                xResult = Nothing

                For Each xContact As UCClient.Interfaces.IDeviceContacts In New UCClient.AccountManagement("IDeviceContacts")

                    szResult += "<div class='result-block open'>" +
                                "<div class='result-header'>" +
                                    "<img class='result-arrow-down' src='data:image/png;base64,iVBORw0KGgoAAAANSUhEUgAAAAgAAAAGCAIAAABxZ0isAAAAAXNSR0IArs4c6QAAAARnQU1BAACxjwv8YQUAAAAJcEhZcwAADsMAAA7DAcdvqGQAAAB3SURBVBhXY/iPAzAUNPeWdkws75wER2UdE9OqWhjWbNvTMHFmy9S5bdPmAVHLlDkNE2Zu2H2Q4fPXb6u372maNBsoBERAxuY9h0FGAfHnL99Wb9vdOHFW8+TZW/cdAVvxn+Hfv39A6uPnL+t37t9x8DiE++/fPwBAOm1JTZ6KiwAAAABJRU5ErkJggg=='>" +
                                    "<img class='result-arrow-right' src ='data:image/png;base64,iVBORw0KGgoAAAANSUhEUgAAAAYAAAAICAYAAADaxo44AAAAAXNSR0IArs4c6QAAAARnQU1BAACxjwv8YQUAAAAJcEhZcwAADsIAAA7CARUoSoAAAACSSURBVBhXY/gPBGlVLf837D4IYoLBv3///jMxAIEAHy/Dhas3GLbsPQLiMjAyMjKAJUAMFhZmhvPXbjBs238UZApEAgSYmJiAmJHh3NXrDLsOn0RIwADQeIbvP34gJP4BtYMEtVQVGZysTCESIME/f/4waAIFPeysGfh4uCESv3//YdBRVQYKWjHwcHMCLf/PAADL30J5aZQPyQAAAABJRU5ErkJggg=='>"
                    ' The account header carries the account's image from the images route above
                    ' and its Name property.
                    szResult &= "<img src='https://loopback.phonelink.example:21059/v1/sugarCRM/images/" & xContact.Id & "'/> " & xContact.GetProperty("Name") &
                                "</div>"
                    szResult += "<div class='hr'></div>"
                    szResult += "<div class='contact-list'>"

                    If xContact IsNot Nothing And xFilter.Count > 0 Then
                        xFilter.Value("MaxRows") = 5
                        xResult = xContact.Search("Contact", xFilter)
                    End If

                    iMatches = 0

                    If xResult.Success Then

                        For Each xMatch As UCClient.dbPacket In xResult.Entities

                            ' Each Telephone child is its own row and counts as one match, so a
                            ' contact with three numbers adds three rows, and a contact with none
                            ' adds nothing.
                            For Each xPhone As UCClient.dbPacket In xMatch.SubPacket("Telephone", False).SubPackets

                                szResult += "<div class='contact'>"

                                szResult += "<div class='ellipsis mb-3'>" +
                                                 "<div class='contact-name'><a href='#' onclick='showContact(" & Chr(34) & xContact.Id & ":" & xMatch.Id & Chr(34) & ")'>" & DisplayName(xMatch) & "</a></div>" +
                                             "</div>"

                                szResult += "<div class='ellipsis'>" +
                                                    "<div class='contact-number'><a href='#' onclick=""window.parent.postMessage({ api: { type: 'call', number: '" & SafeText(xPhone.InnerText) & "', isVideo: false } }, '*');"">" & SafeText(xPhone.InnerText) & "</a></div>" +
                                                "</div>"

                                szResult += "</div>"
                                iMatches += 1
                            Next

                        Next


                    End If

                    If iMatches = 0 Then
                        szResult += "<div class='no-matches'>" + "No matches found" + "</div>"
                    End If

                    szResult += "</div></div>"

                Next

            End If

        End If

        Return oEncoding.GetBytes(szResult)

ehError:
        DealError(Err.Description & "  @  ProcessHttpGet") : Resume Next

    End Function
    ''' <summary>
    ''' Takes the first path segment as sAction, or the second one when the first is "v1". JSON
    ''' bodies, and any DoAction path, are answered by sub-path: notifications get an empty answer,
    ''' DoAction opens a contact, timeline returns item JSON, and context returns emails and names.
    ''' Other bodies get an empty answer.
    ''' </summary>
    Function ProcessHttpPost(sReq As String, Request As System.Net.HttpListenerRequest) As Byte()

        On Error GoTo ehError

        Dim sInput = Request.InputStream
        Dim oEncoding = Request.ContentEncoding
        Dim reader = New System.IO.StreamReader(sInput, oEncoding)
        Dim sAction As String
        Dim xJson As dbPacket = New dbPacket
        Dim szResult As String = ""

        ' Example: "/v1/crm/timeline" finds "v1" here and then "crm" on the next line, which is
        ' used in the popup titles of the timeline items.
        sAction = Mid(sReq, 2, InStr(2, sReq, "/") - 2)
        If sAction = "v1" Then sAction = Mid(sReq, 5, InStr(5, sReq, "/") - 5)

        If InStr(Request.ContentType, "APPLICATION/JSON", vbTextCompare) > 0 Or
           InStr(sReq, "/DoAction", vbTextCompare) > 0 Then

            Dim sJson As String = reader.ReadToEnd
            ' Nested JSON objects become sub-packets, which is what lets paths such as
            ' "context\phoneNumbers" below read them.
            xJson = JsonToPacket(sJson)

            If InStr(sReq, "/notifications", vbTextCompare) > 0 Then

            ElseIf InStr(sReq, "/DoAction", vbTextCompare) > 0 Then
                ' Skips the 10 characters of "/DoAction/". Example:
                ' ".../DoAction/acc:12/ShowContact" gives "acc:12" once "/ShowContact" is removed.
                ' Timeline ids are built as "DoAction/" plus the item id, so clicks return in this
                ' form.
                sAction = Mid(sReq, InStr(sReq, "/DoAction", vbTextCompare) + 10)
                sAction = Replace(sAction, "/ShowContact", "", , , vbTextCompare)
                ' The account builds the contact form: on the UI thread, as Configure.
                ClientApp.gfrmSplash.BeginInvoke(New Func(Of String, String, dbResult)(AddressOf ClientApp.gDevice.DoAction), "ShowContact", sAction)

            ElseIf InStr(sReq, "/timeline", vbTextCompare) > 0 Then

                Dim xFilter As New dbFilter
                Dim xResult As dbResult = Nothing
                Dim sAddr As String

                ' A phone number takes precedence over an email. Whichever is used is echoed as
                ' "Found:" in each snippet.
                sAddr = CType(xJson.Value("context\phoneNumbers"), String)
                If Len(sAddr) > 0 Then
                    xFilter.Value("Telephone") = sAddr
                Else
                    sAddr = CType(xJson.Value("context\emails"), String)
                    If Len(sAddr) > 0 Then xFilter.Value("Email") = sAddr
                End If

                If xFilter.Count > 0 Then
                    xFilter.Value("MaxRows") = 5
                    xResult = ClientApp.gDevice.Search("Contact", xFilter)
                End If

                ' Every item appended below ends with ", ". The cut of two characters at the end
                ' removes the last one, or, when there are no items, the two spaces here, giving
                ' {"items": [ ]}.
                szResult = "{ ""items"": [  "

                If xResult IsNot Nothing AndAlso xResult.Success Then

                    For Each xItem As UCClient.dbPacket In xResult.Entities
                        Dim sUrl As String = Trim(xItem.Value("Web"))
                        Dim reopen As String = "{ ""property"": ""ShowContact"", ""title"": ""Show Contact"", ""iconClass"": ""google-contacts"", ""type"": ""toggle"" }"
                        Dim sExtra As String = ""

                        If Len(sUrl) > 0 AndAlso
                            Microsoft.VisualBasic.Left(UCase(sUrl), 4) <> "HTTP" Then
                            sUrl = "http://" + sUrl
                        End If

                        If Len(sUrl) > 0 Then
                            sExtra = ",{ ""property"": ""launchInBrowser"", ""title"": ""Show web site"", ""type"": ""link"", ""iconClass"": ""externallink"", ""url"": """ + sUrl + """ }"
                        End If

                        ' The title is HTML built from the name, the popup adds the path segment
                        ' in parentheses, and the date is the current UTC time.
                        szResult += "{""title"":""" +
                                    "<img src='https://loopback.phonelink.example:21059/v1/sugarCRM/images/Ac'/> " +
                                    "<b>" & DisplayName(xItem) + "</b>" & Chr(34) + "," +
                                    """titleMultiline"":true," +
                                    """titlePopup"":""" + SafeText(DisplayName(xItem)) + " (" & sAction & ")""," +
                                    """date"":""" & Format(Now.ToUniversalTime, "yyyy-MM-ddTHH:mm:ss.000Z") & """, "

                        szResult += """snippet"": """
                        szResult += "<font size=1><i>Found: " & SafeText(sAddr) & "</i></font>"
                        If xItem.HasValue("Photo") Then
                            ' The photo is served by the photos route of ProcessHttpGet. The
                            ' inline style lets the image overflow the description box.
                            szResult &= "&nbsp;&nbsp;&nbsp;&nbsp;<style>.timelineItem .timelineItemContent .timelineItemDesc .emailDescription { overflow: visible}</style><img style='position: relative; left: -50px; top: 0px' height='48' width=48 src='https://loopback.phonelink.example:21059/photos/" & xItem.Value("Photo") & "' />"
                        End If

                        szResult += """, "

                        szResult += """url"": """ + sUrl + """, "
                        szResult += """actions"": [ "
                        szResult += reopen + sExtra
                        szResult += "], " +
                                    """type"": ""GoIntegrator"", " +
                                    """id"": ""DoAction/" & SafeText(xItem.Id) & """" +
                                  " }, "

                    Next

                End If

                ' TEXT messages from the context email are appended as further items after the
                ' contacts, with 100-character snippets.
                If Len(xJson.Value("context\emails")) > 0 Then

                    xFilter = New dbFilter
                    xFilter.Value("Type") = "TEXT"
                    xFilter.Value("From") = CType(xJson.Value("context\emails"), String)
                    xResult = Nothing
                    xResult = ClientApp.gDevice.GetMessages(xFilter, 25)

                    If xResult IsNot Nothing AndAlso xResult.Success Then

                        For Each xItem As UCClient.dbPacket In xResult.Entities
                            Dim sUrl As String = xItem.Value("Url")
                            Dim sExtra As String = "{ ""property"": ""launchInBrowser"", ""title"": ""Show web site"", ""type"": ""link"", ""iconClass"": ""externallink"", ""url"": """ + sUrl + """ }"

                            szResult += "{""title"":""" +
                                        "<img src='https://loopback.phonelink.example:21059/v1/sugarCRM/images/Cs'/> " +
                                        "<b>" & SafeText(xItem.Value("Subject")) + "</b>" & Chr(34) + "," +
                                        """titleMultiline"":true," +
                                        """titlePopup"":""" + SafeText(xItem.Value("Subject")) + " (" & sAction & ")""," +
                                        """date"":""" & Format(CDate(xItem.Value("Sent")), "yyyy-MM-ddTHH:mm:ss.000Z") & """, " +
                                        """snippet"": """ & SafeText(Microsoft.VisualBasic.Left(xItem.Value("Body"), 100)) & """, " +
                                        """url"": """ & sUrl & """, " +
                                        """actions"": [ "
                            szResult += sExtra
                            szResult += "], " +
                                        """type"": ""GoIntegrator"", " +
                                        """id"": """ & SafeText(xItem.Id) & """" +
                                      " }, "

                        Next

                    End If

                End If

                ' Drops the trailing ", " of the last item and closes the array and the object.
                szResult = Microsoft.VisualBasic.Left(szResult, Len(szResult) - 2) & " ]}"

            ElseIf InStr(sReq, "/context", vbTextCompare) > 0 Then

                ' Searches the device with the same phone-or-email rule as the timeline and
                ' answers {"emails":[...],"names":[...]}. When the search fails, or there is
                ' nothing to search, the answer is empty.
                Dim xContact As UCClient.Interfaces.IDevice = ClientApp.gDevice
                Dim xFilter As New dbFilter
                Dim xResult As dbResult = Nothing
                Dim sAddr As String

                sAddr = CType(xJson.Value("context\phoneNumbers"), String)
                If Len(sAddr) > 0 Then
                    xFilter.Value("Telephone") = sAddr
                Else
                    sAddr = CType(xJson.Value("context\emails"), String)
                    If Len(sAddr) > 0 Then xFilter.Value("Email") = sAddr
                End If

                If xContact IsNot Nothing And xFilter.Count > 0 Then
                    xFilter.Value("MaxRows") = 5
                    xResult = xContact.Search("Contact", xFilter)
                End If

                If xResult IsNot Nothing AndAlso xResult.Success Then

                    szResult = "{ "
                    Dim sEmails As String = """emails"":[ "
                    ' Starts with " ]," so that joining it after the email list also closes that
                    ' list. With zero entities the result is {"emails":[ ],"names":[ ]}.
                    Dim sNames As String = " ],""names"":[ "

                    For Each xPacket As Object In xResult.Entities
                        sEmails += """" & SafeText(xPacket("Email")) & ""","
                        sNames += """" & DisplayName(xPacket) & ""","
                    Next

                    ' Each Left removes the last character, which is the trailing comma, or the
                    ' trailing space when the list is empty.
                    szResult += Microsoft.VisualBasic.Left(sEmails, Len(sEmails) - 1) & Microsoft.VisualBasic.Left(sNames, Len(sNames) - 1) & " ]}"

                End If

            End If
        End If

        Return oEncoding.GetBytes(szResult)

ehError:
        DealError(Err.Description & "  @  ProcessHttpPost") : Resume Next

    End Function
    ''' <summary>
    ''' Joins the company and the contact with ", " only when both are present, and HTML-encodes the
    ''' result. Example: company "ABC" and contact "Jo" give "ABC, Jo"; company "ABC" alone gives
    ''' "ABC".
    ''' </summary>
    Function DisplayName(xContact As Object) As String

        Dim sName As String
        Dim sContact As String

        On Error GoTo ehError

        ' As the accounts name a contact: CompanyName, else Company; ContactName, else Contact.
        sName = xContact("CompanyName", xContact("Company"))
        sContact = xContact("ContactName", xContact("Contact"))
        sName &= IIf(Len(sName) > 0 And Len(sContact) > 0, ", ", "")
        sName &= sContact

        Return System.Web.HttpUtility.HtmlEncode(sName)

ehError:
        DealError(Err.Description & "  @  SafeText") : Resume Next

    End Function

    ''' <summary>
    ''' HtmlEncode also turns double quotes into entities, so the text cannot end a JSON string
    ''' early. Replacing CR, LF and tab with spaces keeps it on one line. Example: a&lt;b, a line
    ''' break, then c gives "a&amp;lt;b  c".
    ''' </summary>
    Function SafeText(sText As String) As String
        On Error GoTo ehError

        sText = System.Web.HttpUtility.HtmlEncode(sText)

        Return Replace(Replace(Replace(sText, vbCr, " "), vbLf, " "), vbTab, " ")

ehError:
        DealError(Err.Description & "  @  SafeText") : Resume Next

    End Function

    ''' <summary>
    ''' Scans JSON text by hand into packet paths under sParent. Objects recurse into sub-packets,
    ''' and array elements are numbered after their key from 1. A repeated object key becomes x, x2,
    ''' x3, and a repeated scalar key gets the numeric suffix held in sNum. All levels write into
    ''' the same xEvent.
    ''' </summary>
    Public Sub Delete_ParseJson(sText As String, sParent As String, xEvent As dbPacket)

        Dim fx As Integer

        On Error GoTo ehError

        Dim sEl As String
        Dim sVal As String
        Dim sNum As String

        If xEvent Is Nothing Then xEvent = New dbPacket
        sNum = ""

        While Len(sText) > 0
            ' The key is the text between the first character and the first ":", with quotes
            ' removed. Example: {"a":"1","b":"2"} gives key "a" and leaves "1","b":"2"} to be
            ' read.
            sEl = Trim(Replace(Mid(sText, 2, InStr(sText & ":", ":") - 2), """", ""))
            sText = Mid(sText, InStr(sText & ":", ":") + 1)

            ' Copies one brace-balanced object, outer braces included, into sVal, stopping when
            ' the depth returns to zero.
            If Left(sText, 1) = "{" Then ' process subpacket
                sVal = ""
                fx = 0

                While Len(sText) > 0

                    If Left(sText, 1) = "{" Then
                        fx = fx + 1
                    ElseIf Left(sText, 1) = "}" Then
                        fx = fx - 1
                    End If

                    sVal += Left(sText, 1)
                    sText = Mid(sText, 2)

                    If fx = 0 Then Exit While

                End While

                If Left(sText, 4) = " }, " Then
                    sText = Mid(sText, 5)
                End If

                fx = 1
                Dim sElbase As String = sEl

                ' Finds the first free name. Example: when "x" exists, "x2" is tried next, then
                ' "x3", and so on.
                While fx <= 10
                    If Not xEvent.HasSubPacket(sParent & "\" & sEl) Then Exit While
                    fx += 1
                    sEl = sElbase + CStr(fx)
                End While

                ' The empty sub-packet is created before the recursion, so the recursive call
                ' writes its values under the new path.
                xEvent.SubPacket(sParent & "\" & sEl, True) = New dbPacket

                Delete_ParseJson(sVal, sParent & "\" & sEl, xEvent)

            ElseIf Left(sText, 1) = "[" Then ' process array
                sVal = ""
                fx = 0

                While Len(sText) > 0

                    If Left(sText, 1) = "[" Then
                        fx = fx + 1
                    ElseIf Left(sText, 1) = "]" Then
                        fx = fx - 1
                    End If

                    sVal += Left(sText, 1)
                    sText = Mid(sText, 2)

                    If fx = 0 Then Exit While

                End While

                ' Removes the outer brackets, leaving the comma-separated elements.
                sVal = Trim(Mid(sVal, 2, Len(sVal) - 2))

                Dim index As Integer = 1
                Dim tempVal As String = ""
                Dim quoteParen As String = Left(sVal, 1)
                Dim quoteParen2 As String = IIf(quoteParen = "{", "}", Chr(34))

                ' Each element is cut by counting its opening and closing delimiter. The loop
                ' stops after 500 elements.
                While Len(sVal) > 0 And (index <= 500)

                    If Left(sVal, 1) = quoteParen Then
                        fx = fx + 1

                        If quoteParen = Chr(34) Then
                            quoteParen = "###"
                        End If

                    ElseIf Left(sVal, 1) = quoteParen2 Then
                        fx = fx - 1
                    End If

                    tempVal += Left(sVal, 1)
                    sVal = Mid(sVal, 2)

                    If fx = 0 Then
                        ' Each element is parsed under the key plus its index, for example
                        ' "tags1", "tags2".
                        Delete_ParseJson(tempVal, sParent & "\" & sEl & index, xEvent)
                        tempVal = ""

                        If Left(sVal, 1) = "," Then
                            sVal = Mid(sVal, 2)
                        End If

                        index += 1
                    End If

                End While

            ElseIf Len(sEl) > 0 AndAlso Len(sText) = 0 AndAlso Len(sParent) > 0 Then ' array element

                ' Reached for a bare array string. Example: the element "a" yields key a and empty
                ' remaining text, so the value is stored on the parent path itself; a second value
                ' there gets suffix "2".
                If xEvent.HasValue(sParent & sNum) Then sNum = IIf(Val(sNum) = 0, "2", Val(sNum) + 1 & "")
                xEvent.Value(sParent & sNum) = sEl

            Else
                ' process element
                fx = Math.Min(InStr(sText & ",", ","), InStr(sText & "}", "}"))
                ' The value runs up to the first "," or "}", whichever comes first, with quotes
                ' removed. Example: "2"} gives 2, and the remaining text becomes empty, which ends
                ' the loop.
                sVal = Trim(Replace(Microsoft.VisualBasic.Left(sText, fx - 1), """", ""))
                sText = Mid(sText, InStr(sText & ",", ",") + 1)

                If xEvent.HasValue(sParent & "\" & sEl & sNum) Then sNum = IIf(Val(sNum) = 0, "2", Val(sNum) + 1 & "")
                xEvent.Value(sParent & "\" & sEl & sNum) = sVal

            End If

            fx = fx

        End While

        Exit Sub

ehError:
        DealError(Err.Description & "  @  ParseJson") : Resume Next

    End Sub

    ''' <summary>
    ''' Newtonsoft wraps the JSON in a "Packet" root element, and nested objects become child
    ''' elements addressed by path. If parsing throws, the error is reported, Resume Next reaches
    ''' the Return, and Nothing is returned.
    ''' </summary>
    Public Function JsonToPacket(sJson As String) As dbPacket

        On Error GoTo ehError

        Dim xPacket As dbPacket

        xPacket = New dbPacket(Newtonsoft.Json.JsonConvert.DeserializeXmlNode(sJson, "Packet").DocumentElement)

        Return xPacket

ehError:
        DealError(Err.Description & "  @  FromJson") : Resume Next

    End Function

    ''' <summary>
    ''' Returns "" for a missing or invalid packet. The root element is omitted, so the packet's
    ''' children become the top-level JSON properties, written without indentation.
    ''' </summary>
    Public Function PacketToJson(xPacket As dbPacket) As String

        Dim sResult As String

        On Error GoTo ehError

        If xPacket Is Nothing OrElse Not xPacket.Valid Then Return ""
        sResult = Newtonsoft.Json.JsonConvert.SerializeXmlNode(xPacket.XmlElement(""), Newtonsoft.Json.Formatting.None, True)
        Return sResult

ehError:
        DealError(Err.Description & "  @  ToJson") : Resume Next

    End Function

End Module
