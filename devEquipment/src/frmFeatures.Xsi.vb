' Implements this form's HTTP access to the server and its edit tracking. XsiRequest sends a
' request built from m_url and a relative path, with preemptive basic authorization and a UTF-8
' XML body for PUT and POST. It follows a single 302 redirect by hand, decodes the reply and
' converts it with StringToPacket. DeleteRequest does the same for DELETE. The change handlers
' mark tab pages as edited, and deleting a grid row queues that row's phone number in m_DelLoc.
Imports UCClient.UCDatabase
Imports System.IO
Imports System.Text
Imports System.Net
Imports UCClient
Imports System.Web
Imports System.Web.Services
Imports System.Xml
Imports System.Web.Services.Protocols
Imports UCClientUi

Partial Class frmFeatures
    Inherits System.Windows.Forms.Form

    Public Delegate Sub Delegate_UpdateSettings(ByVal sType As String, ByVal xResp As dbPacket)

    '###############################################################
    ' API to provide access to the server
    '###############################################################
    Public Function XsiRequest(ByVal sMethod As String, ByVal sReq As String, ByVal sXml As String, Optional ByRef sErr As String = "") As dbPacket
        ' Any runtime error is reported through DealError, and execution resumes at the statement
        ' after the one that failed rather than leaving the function.
        On Error GoTo EH

        'default XML request payload as a byte array
        Dim b As Byte() = System.Text.Encoding.UTF8.GetBytes(sXml)

        ' Only GET requests are gated by m_services, passing "0" as the fallback value. A path
        ' containing "CommPilotExpress/" is checked under that key, and a bare name with no slash
        ' is checked under itself. When the gate is false, an empty dbPacket is returned without
        ' contacting the server.
        If Len(sReq) Then
            If sMethod = "GET" And InStr(sReq, "CommPilotExpress/") > 0 Then
                If m_services IsNot Nothing Then
                    If IsFalse(m_services.Value("CommPilotExpress", "0")) Then Return New dbPacket
                End If
            ElseIf sMethod = "GET" And InStr(sReq, "/") = 0 Then
                If m_services IsNot Nothing Then
                    If IsFalse(m_services.Value(sReq, "0")) Then Return New dbPacket
                End If
            End If
        End If

        'build HTTP request
        Dim wReq As net.HttpWebRequest
        ' sReq is appended to m_url as-is, so it must be a path relative to that base.
        wReq = CType(net.WebRequest.Create(m_url & sReq), net.HttpWebRequest)
        wReq.Proxy = net.WebRequest.GetSystemWebProxy
        ' The proxy authenticates with the Windows logon credentials, separately from m_cred,
        ' which is used for the server.
        wReq.Proxy.Credentials = net.CredentialCache.DefaultCredentials
        wReq.Method = sMethod
        wReq.Credentials = m_cred
        ' Redirects are handled manually below so that credentials can be withheld when the new
        ' location is on another origin.
        wReq.AllowAutoRedirect = False
        ' The header sends m_creds with the first request instead of waiting for a 401 challenge.
        wReq.Headers.Item("Authorization") = "Basic " & m_creds
        wReq.ContentLength = b.Length
        ' A body is written only for PUT and POST, and the stream is closed before GetResponse is
        ' called.
        If sMethod = "PUT" Or sMethod = "POST" Then
            Dim stream As IO.Stream = wReq.GetRequestStream
            stream.Write(b, 0, b.Length)
            stream.Close()
        End If

        wReq.KeepAlive = True

        'execute the web request
        Dim wRsp As HttpWebResponse
        ' HTTP error replies still come back here with their body, so the server's error XML gets
        ' parsed. A Nothing response means the request failed before any reply arrived.
        wRsp = GetResponse(wReq)
        If wRsp Is Nothing Then Return New dbPacket

        ' Only 302 Found is followed, and only once; if the reissued request is redirected again,
        ' that reply is parsed as the result.
        If wRsp.StatusCode = HttpStatusCode.Found Then
            wRsp.Close()
            'reissue the request...
            Dim uPrev As Uri = wReq.RequestUri
            Dim uNext As New Uri(uPrev, wRsp.Headers.Item("Location"))
            wReq = CType(WebRequest.Create(uNext), HttpWebRequest)
            wReq.AllowAutoRedirect = False
            wReq.Method = sMethod
            ' The reissued request does not get the preemptive Authorization header, so any
            ' authentication there relies on m_cred and only for the same origin.
            If IsSameOrigin(uPrev, uNext) Then wReq.Credentials = m_cred
            wReq.Proxy = net.WebRequest.GetSystemWebProxy
            wReq.Proxy.Credentials = net.CredentialCache.DefaultCredentials
            If sMethod = "PUT" Or sMethod = "POST" Then
                Dim stream As IO.Stream = wReq.GetRequestStream
                stream.Write(b, 0, b.Length)
                stream.Close()
            End If
            wRsp = GetResponse(wReq)
            If wRsp Is Nothing Then Return New dbPacket
        End If


        'extract XML string response
        Dim streamResp As Stream = wRsp.GetResponseStream
        ' GetEncoding(0) is the system ANSI code page; Windows-1252 is swapped for ISO-8859-1
        ' (28591), which maps each byte 0-255 to the same character. The reply's charset header is
        ' not consulted.
        Dim encResp As Encoding = System.Text.Encoding.GetEncoding(0)
        If encResp.CodePage = 1252 Then encResp = Encoding.GetEncoding(28591)
        Dim reader As New StreamReader(streamResp, encResp)
        Dim sRxml As String = reader.ReadToEnd()
        reader.Close()
        streamResp.Close()

        'translate reply into Packet object
        XsiRequest = StringToPacket(sRxml)
        ' Error summaries accumulate in sErr; with sErr = "A" and a 404 whose summary is "B", sErr
        ' becomes "A" & vbCrLf & "B".
        If wRsp.StatusCode >= 400 Then sErr &= IIf(Len(sErr) > 0, vbCrLf, "") & XsiRequest.Value("summary")
        wRsp.Close()
        Exit Function
EH:
        DealError(ERR.Description & "  @  frmFeatures.XsiRequest")
        Resume Next
    End Function

    ''' <summary>
    ''' Protocol errors such as 404 surface as a WebException that carries the server's response,
    ''' which is returned here. A timeout or name failure leaves err.Response as Nothing, and any
    ''' other exception also yields Nothing.
    ''' </summary>
    Function GetResponse(ByVal wreq As HttpWebRequest) As HttpWebResponse
        Try
            Return wreq.GetResponse
        Catch err As WebException
            Return err.Response
        Catch exc As Exception
            Return Nothing
        End Try
    End Function

    Private Function IsSameOrigin(ByVal uFrom As Uri, ByVal uTo As Uri) As Boolean
        Return Uri.Compare(uFrom, uTo, UriComponents.SchemeAndServer, UriFormat.Unescaped, StringComparison.OrdinalIgnoreCase) = 0
    End Function
    '###############################################################
    ' API to delete one of the services data
    '###############################################################
    Public Function DeleteRequest(ByVal sReq As String) As dbPacket
        On Error GoTo EH
        Dim wReq As net.HttpWebRequest
        ' Unlike XsiRequest, this uses no system proxy and no preemptive Authorization header.
        wReq = CType(net.WebRequest.Create(m_url & sReq), net.HttpWebRequest)
        wReq.Method = "DELETE"
        wReq.Credentials = m_cred
        wReq.AllowAutoRedirect = False
        'execute the web request
        Dim wRsp As HttpWebResponse
        ' The request's own GetResponse is called here, so a 4xx or 5xx reply raises WebException.
        ' The error goes to EH, execution resumes at the Nothing check, and an empty packet is
        ' returned.
        wRsp = CType(wReq.GetResponse, net.HttpWebResponse)
        If wRsp Is Nothing Then Return New dbPacket

        If wRsp.StatusCode = HttpStatusCode.Found Then
            wRsp.Close()
            'reissue the request...
            Dim uPrev As Uri = wReq.RequestUri
            Dim uNext As New Uri(uPrev, wRsp.Headers.Item("Location"))
            wReq = CType(WebRequest.Create(uNext), HttpWebRequest)
            wReq.Method = "DELETE"
            wReq.AllowAutoRedirect = False
            ' Credentials follow the redirect only within the same scheme, host and port.
            If IsSameOrigin(uPrev, uNext) Then wReq.Credentials = m_cred
            wRsp = CType(wReq.GetResponse, net.HttpWebResponse)
        End If

        'extract XML string response
        Dim streamResp As Stream = wRsp.GetResponseStream
        Dim encResp As Encoding = System.Text.Encoding.GetEncoding(0)
        If encResp.CodePage = 1252 Then encResp = Encoding.GetEncoding(28591)
        Dim reader As New StreamReader(streamResp, encResp)
        Dim sRxml As String = reader.ReadToEnd()
        reader.Close()
        streamResp.Close()
        wRsp.Close()
        'translate reply into Packet object
        DeleteRequest = StringToPacket(sRxml)
        Exit Function
EH:
        DealError(ERR.Description & "  @  frmFeatures.DeleteRequest")
        Resume Next
    End Function
    '###############################################################
    ' Event handler to flag changes on the various panels
    '###############################################################
    Private Sub Page1_Changed(ByVal sender As Object, ByVal e As System.EventArgs)
        On Error GoTo EH
        ' Setting Tag to "x" marks the tab as edited; the handlers below do the same for their own
        ' tabs.
        TabPage1.Tag = "x"
        Exit Sub
EH:
        DealError(ERR.Description & "  @  frmFeatures.Page1_Changed")
        Resume Next
    End Sub

    Private Sub Page2_Changed(ByVal sender As Object, ByVal e As System.EventArgs)
        On Error GoTo EH
        TabPage2.Tag = "x"
        Exit Sub
EH:
        DealError(ERR.Description & "  @  frmFeatures.Page2_Changed")
        Resume Next
    End Sub

    Private Sub Page3_Changed(ByVal sender As Object, ByVal e As System.EventArgs)
        On Error GoTo EH
        TabPage3.Tag = "x"
        Exit Sub
EH:
        DealError(ERR.Description & "  @  frmFeatures.Page3_Changed")
        Resume Next
    End Sub

    Private Sub Page4_Changed(ByVal sender As Object, ByVal e As System.EventArgs)
        On Error GoTo EH
        TabPage4.Tag = "x"
        Exit Sub
EH:
        DealError(ERR.Description & "  @  frmFeatures.Page4_Changed")
        Resume Next
    End Sub

    Private Sub Page5_Changed(ByVal sender As Object, ByVal e As System.EventArgs)
        On Error GoTo EH
        TabPage5.Tag = "x"
        Exit Sub
EH:
        DealError(ERR.Description & "  @  frmFeatures.Page5_Changed")
        Resume Next

    End Sub

    Private Sub Page6_Changed(ByVal sender As Object, ByVal e As System.EventArgs)
        On Error GoTo EH
        TabPage6.Tag = "x"
        Exit Sub
EH:
        DealError(ERR.Description & "  @  frmFeatures.Page6_Changed")
        Resume Next
    End Sub

    Private Sub Page7_Changed(ByVal sender As Object, ByVal e As System.EventArgs)
        On Error GoTo EH
        TabPage7.Tag = "x"
        Exit Sub
EH:
        DealError(ERR.Description & "  @  frmFeatures.Page7_Changed")
        Resume Next
    End Sub

    Private Sub Page8_Changed(ByVal sender As Object, ByVal e As System.EventArgs)
        On Error GoTo EH
        TabPage8.Tag = "x"
        Exit Sub
EH:
        DealError(ERR.Description & "  @  frmFeatures.Page8_Changed")
        Resume Next
    End Sub




    Private Sub grdAnywhere_UserDeletingRow(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewRowCancelEventArgs)
        On Error GoTo EH
        ' The row's Tag holds the dbPacket it was built from. Rows with no packet are ignored, so
        ' only rows carrying server data are recorded for deletion.
        Dim origrow As dbPacket = CType(e.Row.Tag, dbPacket)
        If origrow Is Nothing Then Exit Sub
        TabPage2.Tag = "x"
        ' m_DelLoc grows as a comma-terminated list; deleting rows with numbers A then B adds
        ' "A,B,". TabPage2 is also marked as edited.
        m_DelLoc &= origrow.Value("phoneNumber") & ","
        Exit Sub
EH:
        DealError(ERR.Description & "  @  frmFeatures.grdAnywhere_UserDeletingRow")
        Resume Next
    End Sub
    Private Sub txtNewPassword2_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        On Error GoTo EH
        ' The warning image shows whenever the two password boxes differ and hides once they
        ' match, including when both are empty.
        lblPasswordImg.Visible = txtNewPassword.Text <> txtNewPassword2.Text
        Exit Sub
EH:
        DealError(ERR.Description & "  @  frmFeatures.txtNewPassword_TextChanged")
        Resume Next
    End Sub

End Class
