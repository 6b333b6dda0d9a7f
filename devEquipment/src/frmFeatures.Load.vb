Imports System.Net
Imports UCClient

Partial Class frmFeatures

    ' The XSI services each tab shows, in tab order (tab 4 holds two, tab 9 none).
    Private Shared ReadOnly m_Pages()() As String = {
        New String() {"CallForwardingAlways", "CallForwardingBusy", "CallForwardingNoAnswer", "CallForwardingNotReachable"},
        New String() {"BroadWorksAnywhere"}, New String() {"RemoteOffice"},
        New String() {"DoNotDisturb", "CallingLineIDDeliveryBlocking"},
        New String() {"commpilotexpress/availableinoffice"}, New String() {"commpilotexpress/availableoutofoffice"},
        New String() {"commpilotexpress/busy"}, New String() {"commpilotexpress/unavailable"}}

    ''' <summary>
    ''' Points the dialog at the device's XSI-Actions user (XsiActions, else Xsi, else http://Ip), reads the
    ''' user's services and fills each tab from them; then joins the change handlers that mark a tab for OK.
    ''' </summary>
    Private Sub frmFeatures_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        On Error GoTo EH
        If m_Translate IsNot Nothing Then m_Translate.TranslateComponent(Me)
        Dim cfg As dbPacket = m_Device.GetProperty("Configuration")
        Dim sUser As String = cfg.Value("User"), sPassword As String = cfg.Value("Password")
        Dim sXsi As String = cfg.Value("XsiActions", cfg.Value("Xsi", "http://" & cfg.Value("Ip")))
        m_url = sXsi.TrimEnd("/"c) & "/com.broadsoft.xsi-actions/v2.0/user/" & sUser & "/"
        m_cred = New NetworkCredential(sUser, sPassword)
        ' Base64 of "user:password", the form HTTP Basic authentication sends, kept beside the
        ' NetworkCredential built from the same pair.
        m_creds = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(sUser & ":" & sPassword))

        ' The service list: each <service><uri>…/services/Name</uri> enables Name.
        m_services = Nothing
        Dim xList As dbPacket = XsiRequest("GET", "services", "")
        m_services = New dbPacket("Services")
        For Each xService As dbPacket In xList.SubPackets
            Dim sUri As String = xService.Value("uri")
            ' Keeps the text after the last slash, so ".../services/DoNotDisturb" stores
            ' DoNotDisturb. A uri with no slash gives InStrRev 0 and the whole uri becomes the
            ' key.
            m_services.Value(Mid(sUri, InStrRev(sUri, "/") + 1)) = "1"
        Next
        Dim bAny As Boolean = False
        For Each sPage As String() In m_Pages
            For Each sService As String In sPage
                ' Only the part before the first slash is looked up. "commpilotexpress/busy"
                ' checks "commpilotexpress", while plain names are unchanged.
                Dim sKey As String = Split(sService, "/")(0)
                ' The key is tried as written, then lowercased, then defaults to "0". Because And
                ' binds tighter than OrElse, the second test is (CommPilotExpress listed And sKey
                ' = "commpilotexpress"). This lets a mixed-case "CommPilotExpress" entry enable
                ' all four commpilotexpress tabs.
                If IsTrue(m_services.Value(sKey, m_services.Value(LCase(sKey), "0"))) OrElse IsTrue(m_services.Value("CommPilotExpress", "0")) And sKey = "commpilotexpress" Then
                    UpdateSettings(sService, XsiRequest("GET", "services/" & sService, ""))
                    bAny = True
                End If
            Next
        Next
        ' With no enabled service the tabs are disabled, and OK_Click then sends nothing but still
        ' returns OK.
        Tabs.Enabled = bAny

        ' handlers(i) pairs with pages(i). Handlers are joined only after UpdateSettings has
        ' filled the controls, so loading values cannot mark a tab.
        Dim handlers() As EventHandler = {AddressOf Page1_Changed, AddressOf Page2_Changed, AddressOf Page3_Changed, AddressOf Page4_Changed,
                                          AddressOf Page5_Changed, AddressOf Page6_Changed, AddressOf Page7_Changed, AddressOf Page8_Changed}
        Dim pages() As TabPage = {TabPage1, TabPage2, TabPage3, TabPage4, TabPage5, TabPage6, TabPage7, TabPage8}
        For i As Integer = 0 To 7
            ' Clearing Tag leaves every tab unmarked. OK_Click sends only tabs whose Tag is "x".
            pages(i).Tag = Nothing
            JoinChanged(pages(i), handlers(i))
        Next
        ' JoinChanged hooks only check boxes, radio buttons and text boxes, so grid edits on the
        ' Anywhere tab need their own handler.
        AddHandler grdAnywhere.CellValueChanged, AddressOf Page2_Changed
        AddHandler grdAnywhere.UserDeletingRow, AddressOf grdAnywhere_UserDeletingRow
        AddHandler txtNewPassword2.TextChanged, AddressOf txtNewPassword2_TextChanged
        ' Both new-password boxes share one handler, so editing either one triggers it.
        AddHandler txtNewPassword.TextChanged, AddressOf txtNewPassword2_TextChanged
        AddHandler OK.Click, AddressOf OK_Click
        AddHandler Cancel.Click, AddressOf Cancel_Click
        Exit Sub
EH:
        ' As in UpdateSettings, the error is reported and loading continues with the next
        ' statement.
        DealError(Err.Description & "  @  frmFeatures.Load")
        Resume Next
    End Sub

    ''' <summary>
    ''' Recurses into every child, so controls nested inside group boxes or panels are also joined
    ''' to the tab's handler.
    ''' </summary>
    Private Sub JoinChanged(ByVal c As Control, ByVal h As EventHandler)
        For Each x As Control In c.Controls
            If TypeOf x Is CheckBox Then AddHandler CType(x, CheckBox).CheckedChanged, h
            If TypeOf x Is RadioButton Then AddHandler CType(x, RadioButton).CheckedChanged, h
            If TypeOf x Is TextBox Then AddHandler x.TextChanged, h
            JoinChanged(x, h)
        Next
    End Sub

    ''' <summary>Shows one service's settings (the XSI reply xResp for sType) in its tab.</summary>
    Private Sub UpdateSettings(ByVal sType As String, ByVal xResp As dbPacket)
        On Error GoTo EH
        ' A missing or invalid reply leaves that tab's controls at their designer values.
        If xResp Is Nothing OrElse Not xResp.Valid Then Exit Sub
        Dim bActive As Boolean = IsTrue(xResp.Value("active"))
        Dim sFwd As String = xResp.Value("forwardToPhoneNumber")
        Const VM As String = "Transfer To Voice Mail"
        ' LCase makes the match case-insensitive against the mixed-case names in m_Pages.
        Select Case LCase(sType)
            Case "callforwardingalways" : chkForwardAll.Checked = bActive : txtForwardAll.Text = sFwd
            Case "callforwardingbusy" : chkForwardBusy.Checked = bActive : txtForwardBusy.Text = sFwd
            Case "callforwardingnoanswer" : chkForwardNoAns.Checked = bActive : txtForwardNoAns.Text = sFwd
                txtForwardNoAnsRings.Text = xResp.Value("numberOfRings")
            Case "callforwardingnotreachable" : chkForwardUnavail.Checked = bActive : txtForwardUnavail.Text = sFwd
            Case "broadworksanywhere"
                chkAnywhereAll.Checked = IsTrue(xResp.Value("alertAllLocationsForClickToDialCalls"))
                ' Cleared first so a repeated load does not duplicate rows.
                grdAnywhere.Rows.Clear()
                For Each xLoc As dbPacket In xResp.SubPacket("locations").SubPackets
                    Dim r As Integer = grdAnywhere.Rows.Add(xLoc.Value("phoneNumber"), IsTrue(xLoc.Value("active")), IsTrue(xLoc.Value("useDiversionInhibitor")),
                                                            IsTrue(xLoc.Value("answerConfirmationRequired")), IsTrue(xLoc.Value("broadworksCallControl")), xLoc.Value("description"))
                    ' The Tag keeps the loaded location. OK_Click PUTs a tagged row to the Tag's
                    ' phoneNumber, so an edited number updates the existing location.
                    grdAnywhere.Rows(r).Tag = xLoc
                Next
            Case "remoteoffice" : chkRemote.Checked = bActive : txtRemote.Text = xResp.Value("remoteOfficeNumber")
            Case "donotdisturb" : chkDnd.Checked = bActive
            Case "callinglineiddeliveryblocking" : chkHideTel.Checked = bActive
            Case "commpilotexpress/availableinoffice"
                txtInAlso.Text = xResp.Value("additionalPhoneNumberToRing")
                ' The first radio is checked only when the action equals the voicemail text, and
                ' the second is always its opposite. OK_Click maps them back the same way.
                radInBusy1.Checked = xResp.Value("busySetting\action") = VM : radInBusy2.Checked = Not radInBusy1.Checked
                txtInBusyForward.Text = xResp.Value("busySetting\forwardingAddress")
                radInNoans1.Checked = xResp.Value("noAnswerSetting\action") = VM : radInNoans2.Checked = Not radInNoans1.Checked
                txtInNoansForward.Text = xResp.Value("noAnswerSetting\forwardingAddress")
            Case "commpilotexpress/availableoutofoffice"
                radOut1.Checked = xResp.Value("incomingCalls\action") = VM : radOut2.Checked = Not radOut1.Checked
                txtOutForward.Text = xResp.Value("incomingCalls\forwardingAddress")
                chkOutEmail.Checked = IsTrue(xResp.Value("incomingCallNotify\sendEmail"))
                txtOutEmail.Text = xResp.Value("incomingCallNotify\emailAddress")
            Case "commpilotexpress/busy", "commpilotexpress/unavailable"
                ' IIf builds both arrays and picks one by type. t(0) to t(2) are the exclusion
                ' boxes and t(3) is the forward box.
                Dim t() As TextBox = IIf(LCase(sType) = "commpilotexpress/busy",
                    New TextBox() {txtBusyExclude1, txtBusyExclude2, txtBusyExclude3, txtBusyForward},
                    New TextBox() {txtUnavailExclude1, txtUnavailExclude2, txtUnavailExclude3, txtUnavailForward})
                For i As Integer = 0 To 2
                    ' i + 1 gives excludedAddress1 to excludedAddress3.
                    t(i).Text = xResp.Value("incomingCalls\excludedAddress" & (i + 1))
                Next
                t(3).Text = xResp.Value("incomingCalls\forwardToAddress")
                If LCase(sType) = "commpilotexpress/unavailable" Then
                    ' "No Answer" selects radUnavail1, mirroring the greeting OK_Click sends.
                    radUnavail1.Checked = xResp.Value("voiceMailGreeting") = "No Answer" : radUnavail2.Checked = Not radUnavail1.Checked
                End If
        End Select
        Exit Sub
EH:
        ' Resume Next continues with the statement after the failing one, so one bad field does
        ' not stop the rest of the tab from filling.
        DealError(Err.Description & "  @  frmFeatures.UpdateSettings")
        Resume Next
    End Sub
End Class
