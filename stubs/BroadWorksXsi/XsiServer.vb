' Stands in for a BroadWorks XSI-Actions server (com.broadsoft.xsi-actions/v2.0/user/<user>/...), which
' devEquipment's call-settings dialog (frmFeatures) reads and writes. The users, their passwords and
' enabled services come from XsiUsers.xml beside this program. It checks Basic credentials, lists the
' services, keeps what is PUT/POSTed per user (PUT merges the given fields, as XSI does), deletes Anywhere
' locations and changes the portal password; errors answer <ErrorInfo><summary>…</summary></ErrorInfo>.
' Run: mono XsiServer.exe [prefix]   (default http://127.0.0.1:8462/)
Imports System.Net
Imports System.Xml
Public Class XsiServer
    Private Const XSI As String = "http://schema.broadsoft.com/xsi"
    Private ReadOnly m_Listener As New HttpListener
    Private ReadOnly m_Users As New XmlDocument
    Private ReadOnly m_Store As New Dictionary(Of String, XmlDocument)(StringComparer.OrdinalIgnoreCase)

    Public Sub New(ByVal sPrefix As String)
        m_Users.Load(IO.Path.Combine(IO.Path.GetDirectoryName(GetType(XsiServer).Assembly.Location), "XsiUsers.xml"))
        m_Listener.Prefixes.Add(sPrefix)
        m_Listener.Start()
        m_Listener.BeginGetContext(AddressOf Serve, Nothing)
    End Sub

    Public Sub [Stop]()
        m_Listener.Close()
    End Sub

    ''' <summary>The stored document at a user's path (e.g. "services/donotdisturb"); Nothing when none.</summary>
    Public Function Stored(ByVal sUser As String, ByVal sPath As String) As XmlDocument
        SyncLock m_Store
            Return If(m_Store.ContainsKey(sUser & "/" & sPath), m_Store(sUser & "/" & sPath), Nothing)
        End SyncLock
    End Function

    Private Sub Serve(ByVal ar As IAsyncResult)
        Dim ctx As HttpListenerContext
        Try
            ctx = m_Listener.EndGetContext(ar)
            m_Listener.BeginGetContext(AddressOf Serve, Nothing)
        Catch ex As Exception
            Return
        End Try
        Dim iStatus As Integer = 200, sReply As String = ""
        Try
            SyncLock m_Store
                iStatus = Handle(ctx.Request, sReply)
            End SyncLock
        Catch ex As Exception
            iStatus = 400 : sReply = ErrorInfo(ex.Message)
        End Try
        Dim b As Byte() = Text.Encoding.UTF8.GetBytes(sReply)
        ctx.Response.StatusCode = iStatus
        ctx.Response.ContentType = "application/xml"
        ctx.Response.OutputStream.Write(b, 0, b.Length)
        ctx.Response.Close()
    End Sub

    Private Function Handle(ByVal req As HttpListenerRequest, ByRef sReply As String) As Integer
        Const ROOT As String = "/com.broadsoft.xsi-actions/v2.0/user/"
        Dim sUrl As String = Uri.UnescapeDataString(req.Url.AbsolutePath)
        If Not sUrl.StartsWith(ROOT, StringComparison.OrdinalIgnoreCase) Then sReply = ErrorInfo("Not found") : Return 404
        Dim parts As String() = sUrl.Substring(ROOT.Length).Split(New Char() {"/"c}, 2)
        Dim sUser As String = parts(0), sPath As String = LCase(If(parts.Length > 1, parts(1), "")).TrimEnd("/"c)
        Dim xUser As XmlElement = Nothing
        For Each x As XmlElement In m_Users.DocumentElement.ChildNodes
            If x("Id").InnerText = sUser Then xUser = x
        Next
        Dim sAuth As String = req.Headers("Authorization") & ""
        If xUser Is Nothing OrElse Not sAuth.StartsWith("Basic ") OrElse
           Text.Encoding.UTF8.GetString(Convert.FromBase64String(sAuth.Substring(6))) <> sUser & ":" & xUser("Password").InnerText Then
            sReply = ErrorInfo("Authentication failed") : Return 401
        End If
        Dim sBody As String = New IO.StreamReader(req.InputStream).ReadToEnd()
        Dim services As String() = Split(LCase(xUser("Services").InnerText), ",")
        Dim sService As String = If(sPath.StartsWith("services/"), sPath.Substring(9).Split("/"c)(0), "")
        If sService <> "" AndAlso Array.IndexOf(services, sService) < 0 Then sReply = ErrorInfo("Service not assigned: " & sService) : Return 404
        Dim sKey As String = sUser & "/" & sPath

        Select Case req.HttpMethod
            Case "GET"
                If sPath = "services" Then
                    sReply = "<Services xmlns='" & XSI & "'>"
                    For Each s As String In Split(xUser("Services").InnerText, ",")
                        sReply &= "<service><name>" & s & "</name><uri>/v2.0/user/" & sUser & "/services/" & s & "</uri></service>"
                    Next
                    sReply &= "</Services>"
                    Return 200
                End If
                Dim doc As XmlDocument = If(m_Store.ContainsKey(sKey), CType(m_Store(sKey).Clone, XmlDocument), Nothing)
                If sPath = "services/broadworksanywhere" Then
                    If doc Is Nothing Then doc = New XmlDocument : doc.LoadXml("<BroadWorksAnywhere xmlns='" & XSI & "'/>")
                    Dim xLocs As XmlElement = doc.CreateElement("locations", XSI)
                    For Each k As String In m_Store.Keys
                        If k.StartsWith(sKey & "/location/") Then xLocs.AppendChild(doc.ImportNode(m_Store(k).DocumentElement, True))
                    Next
                    doc.DocumentElement.AppendChild(xLocs)
                End If
                ' A service that has never been written answers 404 here, whereas a real
                ' BroadWorks server returns the user's current settings for any service assigned
                ' to them.
                If doc Is Nothing Then sReply = ErrorInfo("Nothing stored at " & sPath) : Return 404
                sReply = doc.OuterXml
            Case "PUT", "POST"
                Dim xNew As New XmlDocument
                xNew.LoadXml(sBody)
                If sPath = "profile/password/portal" Then
                    If xNew.DocumentElement("oldPassword", XSI)?.InnerText <> xUser("Password").InnerText Then sReply = ErrorInfo("The old password is wrong") : Return 400
                    ' The new password is kept only in the loaded users document in memory, so it
                    ' is lost when the stub stops; XsiUsers.xml is never rewritten, unlike a real
                    ' server, where the change lasts.
                    xUser("Password").InnerText = xNew.DocumentElement("newPassword", XSI).InnerText
                    Return 200
                End If
                If sPath.Contains("/location/") Then
                    Dim sNumber As String = sPath.Substring(sPath.LastIndexOf("/"c) + 1)
                    If req.HttpMethod = "POST" AndAlso m_Store.ContainsKey(sKey) Then sReply = ErrorInfo("Location exists: " & sNumber) : Return 409
                    If req.HttpMethod = "PUT" AndAlso Not m_Store.ContainsKey(sKey) Then sReply = ErrorInfo("No location " & sNumber) : Return 404
                ElseIf req.HttpMethod = "POST" Then
                    sReply = ErrorInfo("POST is for locations") : Return 400
                End If
                If Not m_Store.ContainsKey(sKey) Then
                    ' All stored settings live only in this dictionary, so they are gone when the
                    ' process ends, whereas a real server keeps them.
                    m_Store(sKey) = xNew
                Else
                    ' Fields given replace the stored ones of the same name; the rest stay.
                    Dim xOld As XmlElement = m_Store(sKey).DocumentElement
                    For Each n As XmlNode In xNew.DocumentElement.ChildNodes
                        Dim o As XmlNode = xOld(n.LocalName, n.NamespaceURI)
                        Dim i As XmlNode = m_Store(sKey).ImportNode(n, True)
                        If o Is Nothing Then xOld.AppendChild(i) Else xOld.ReplaceChild(i, o)
                    Next
                End If
            Case "DELETE"
                If Not m_Store.Remove(sKey) Then sReply = ErrorInfo("Nothing stored at " & sPath) : Return 404
            Case Else
                sReply = ErrorInfo("Method not allowed") : Return 405
        End Select
        Return 200
    End Function

    Private Shared Function ErrorInfo(ByVal sSummary As String) As String
        Return "<ErrorInfo xmlns='" & XSI & "'><summary>" & System.Security.SecurityElement.Escape(sSummary) & "</summary></ErrorInfo>"
    End Function

    Public Shared Sub Main(ByVal args As String())
        Dim s As New XsiServer(If(args.Length > 0, args(0), "http://127.0.0.1:8462/"))
        Console.WriteLine("BroadWorks XSI stand-in listening on 127.0.0.1; Ctrl+C ends it.")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Class
