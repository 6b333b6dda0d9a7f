' Stand-in for the two outside services fenveVan talks to, on this machine only (http://127.0.0.1:8475/):
' - the licence service (POST servicecheck.ws and validate.php): it refuses every request, naming the licence,
'   serial and user that were asked for;
' - the CloudContacts REST API (cloudcontacts/api/v1/): POST access_token gives a token for a user name, and with
'   "Authorization: Bearer <token>" the contacts of the token's partner are kept in memory: GET contacts/{id},
'   GET contacts?number=<digits>, GET contacts?who=<words>, POST contacts (create), POST contacts/{id} (update),
'   DELETE contacts/{id}. Answers are JSON {"Data":[{"id","name",...}]} in the names the requests use, or
'   {"Errors":[[text]]} with a 4xx status.
' The account reaches it through its settings ServiceCheckUrl, ValidateUrl and CloudContactsUrl.
Imports System.Net
Imports System.Web.Script.Serialization

Public Class FenveVanServices
    Private Const Api As String = "/cloudcontacts/api/v1/"
    Private Shared ReadOnly Fields() As String = {"name", "company", "phone1", "phone2", "phone3", "address", "town", "postal_code", "email", "website", "notes"}
    Private ReadOnly m_Listener As New HttpListener
    Private ReadOnly m_Json As New JavaScriptSerializer
    Private ReadOnly m_Tokens As New Dictionary(Of String, String)                  ' token -> partner
    Private ReadOnly m_Contacts As New Dictionary(Of String, List(Of Dictionary(Of String, Object)))  ' partner -> contacts
    Private m_NextId As Integer = 0
    ''' <summary>The form fields of the licence requests answered so far.</summary>
    Public ReadOnly LicenceRequests As New List(Of Specialized.NameValueCollection)

    Public Sub New(Optional ByVal iPort As Integer = 8475)
        m_Listener.Prefixes.Add("http://127.0.0.1:" & iPort & "/")
    End Sub

    Public Sub Start()
        m_Listener.Start()
        m_Listener.BeginGetContext(AddressOf Answer, Nothing)
    End Sub

    Public Sub [Stop]()
        m_Listener.Close()
    End Sub

    Private Sub Answer(ByVal ar As IAsyncResult)
        Dim ctx As HttpListenerContext
        Try
            ctx = m_Listener.EndGetContext(ar)
            m_Listener.BeginGetContext(AddressOf Answer, Nothing)
        Catch ex As Exception
            Exit Sub ' stopped
        End Try
        Dim sBody As String
        Using r As New IO.StreamReader(ctx.Request.InputStream)
            sBody = r.ReadToEnd()
        End Using
        Dim iStatus As Integer = 200, sReply As String
        SyncLock m_Tokens
            Dim sPath As String = ctx.Request.Url.AbsolutePath
            If sPath.StartsWith(Api) Then
                sReply = Cloud(ctx.Request, sPath.Substring(Api.Length), sBody, iStatus)
            Else
                sReply = Licence(sPath, Web.HttpUtility.ParseQueryString(sBody))
            End If
        End SyncLock
        Dim b() As Byte = System.Text.Encoding.UTF8.GetBytes(sReply)
        ctx.Response.StatusCode = iStatus
        ctx.Response.OutputStream.Write(b, 0, b.Length)
        ctx.Response.Close()
    End Sub

    ''' <summary>servicecheck.ws: no licence allocated, with the reason; validate.php: licence NONE.</summary>
    Private Function Licence(sPath As String, f As Specialized.NameValueCollection) As String
        LicenceRequests.Add(f)
        Dim x As New Xml.XmlDocument
        If sPath.EndsWith("validate.php") Then
            x.LoadXml("<Result><License>NONE</License></Result>")
        Else
            x.LoadXml("<Result><LicenseAllocated>NONE</LicenseAllocated><Errors><Error/></Errors></Result>")
            x.SelectSingleNode("/Result/Errors/Error").InnerText = "No " & If(f("License"), "CLIENT") & " licence is available for serial '" & f("Serial") & "' of user '" & f("UserId") & "'"
        End If
        Return x.OuterXml
    End Function

    Private Function Cloud(q As HttpListenerRequest, sPath As String, sBody As String, ByRef iStatus As Integer) As String
        If sPath = "access_token" AndAlso q.HttpMethod = "POST" Then
            Dim oLogin As Dictionary(Of String, Object) = Parse(sBody)
            If Len(Text(oLogin, "username")) = 0 Then Return Fail(iStatus, 401, "The user name is missing.")
            Dim sToken As String = Guid.NewGuid.ToString("N")
            m_Tokens(sToken) = Text(oLogin, "partner")
            Return m_Json.Serialize(New Dictionary(Of String, Object) From {{"access_token", sToken}})
        End If
        Dim sAuth As String = q.Headers("Authorization") & ""
        Dim sPartner As String = Nothing
        If Not sAuth.StartsWith("Bearer ") OrElse Not m_Tokens.TryGetValue(sAuth.Substring(7), sPartner) Then Return Fail(iStatus, 401, "Not signed in.")
        If Not m_Contacts.ContainsKey(sPartner) Then m_Contacts(sPartner) = New List(Of Dictionary(Of String, Object))
        Dim oAll As List(Of Dictionary(Of String, Object)) = m_Contacts(sPartner)
        Dim sParts() As String = sPath.Split("/"c)
        If sParts(0) <> "contacts" OrElse sParts.Length > 2 Then Return Fail(iStatus, 404, "No such resource.")
        Dim oContact As Dictionary(Of String, Object) = Nothing
        If sParts.Length = 2 Then
            oContact = oAll.FirstOrDefault(Function(c) CStr(c("id")) = sParts(1))
            If oContact Is Nothing Then Return Fail(iStatus, 404, "No contact " & sParts(1) & ".")
        End If
        Select Case q.HttpMethod
            Case "GET"
                Dim oFound As IEnumerable(Of Dictionary(Of String, Object))
                If oContact IsNot Nothing Then
                    oFound = {oContact}
                ElseIf Len(q.QueryString("number")) > 0 Then
                    Dim sNumber As String = Digits(q.QueryString("number"))
                    oFound = oAll.Where(Function(c) {"phone1", "phone2", "phone3"}.Any(Function(k) Len(Digits(Text(c, k))) > 0 AndAlso Digits(Text(c, k)) = sNumber))
                Else
                    Dim sWords() As String = (q.QueryString("who") & "").Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
                    oFound = oAll.Where(Function(c) sWords.All(Function(w) Fields.Any(Function(k) Text(c, k).IndexOf(w, StringComparison.OrdinalIgnoreCase) >= 0)))
                End If
                Return m_Json.Serialize(New Dictionary(Of String, Object) From {{"Data", oFound.ToList}})
            Case "POST"
                Dim oValues As Dictionary(Of String, Object) = Parse(sBody)
                If Len(Text(oValues, "name")) = 0 AndAlso Len(Text(oValues, "company")) = 0 Then Return Fail(iStatus, 422, "A name or a company is required.")
                If oContact Is Nothing Then
                    m_NextId += 1
                    oContact = New Dictionary(Of String, Object) From {{"id", CStr(m_NextId)}}
                    oAll.Add(oContact)
                End If
                For Each k As String In Fields
                    oContact(k) = Text(oValues, k)
                Next
                Return m_Json.Serialize(New Dictionary(Of String, Object) From {{"Data", {oContact}}})
            Case "DELETE"
                If oContact Is Nothing Then Return Fail(iStatus, 405, "Name the contact to delete.")
                oAll.Remove(oContact)
                Return "{}"
        End Select
        Return Fail(iStatus, 405, "Method not allowed.")
    End Function

    Private Function Parse(sBody As String) As Dictionary(Of String, Object)
        Try
            Return If(m_Json.Deserialize(Of Dictionary(Of String, Object))(sBody), New Dictionary(Of String, Object))
        Catch ex As ArgumentException
            Return New Dictionary(Of String, Object)
        End Try
    End Function

    Private Shared Function Text(c As Dictionary(Of String, Object), k As String) As String
        Dim v As Object = Nothing
        If c.TryGetValue(k, v) AndAlso v IsNot Nothing Then Return CStr(v)
        Return ""
    End Function

    Private Shared Function Digits(s As String) As String
        Return New String(s.Where(Function(ch) Char.IsDigit(ch)).ToArray)
    End Function

    Private Function Fail(ByRef iStatus As Integer, iCode As Integer, sText As String) As String
        iStatus = iCode
        Return m_Json.Serialize(New Dictionary(Of String, Object) From {{"Errors", {New String() {sText}}}})
    End Function

    Public Shared Sub Main(ByVal args() As String)
        Dim s As New FenveVanServices(If(args.Length > 0, CInt(args(0)), 8475))
        s.Start()
        Console.WriteLine("fenveVan stand-ins on 127.0.0.1 (licence service: refuses; CloudContacts API). Ctrl+C ends it.")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Class
