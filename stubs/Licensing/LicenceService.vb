' Stand-in for the product's licensing web service (servicecheck.ws, validate.php), which the device accounts
' ask for a licence (Device.ServiceCheck) and the configuration screen asks to register a serial.
' It listens on this machine only and refuses every request: servicecheck.ws names the licence and
' user that were asked for and allocates none; validate.php answers License NONE. Run it (LicenceService.exe [port]) or start it in
' a test; the accounts reach it through their LicensingUrl setting (http://127.0.0.1:8471/...).
Imports System.Net

Public Class LicenceService
    Private ReadOnly m_Listener As New HttpListener
    ''' <summary>The form fields of the requests answered so far (UserId, License, Server, Serial...).</summary>
    Public ReadOnly Requests As New List(Of Specialized.NameValueCollection)

    Public Sub New(Optional ByVal iPort As Integer = 8471)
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
        Dim f As Specialized.NameValueCollection = Web.HttpUtility.ParseQueryString(sBody)
        SyncLock Requests
            Requests.Add(f)
        End SyncLock
        Dim sLicense As String = If(f("License"), "NONE")
        Dim x As New Xml.XmlDocument
        If ctx.Request.Url.AbsolutePath.EndsWith("validate.php") Then
            x.LoadXml("<Result><License>NONE</License></Result>")
        Else
            x.LoadXml("<Result><LicenseAllocated>NONE</LicenseAllocated><Errors><Error/></Errors></Result>")
            x.SelectSingleNode("/Result/Errors/Error").InnerText = "No " & sLicense & " licence is available for user '" & f("UserId") & "' on server '" & f("Server") & "'"
        End If
        Dim b() As Byte = Text.Encoding.UTF8.GetBytes(x.OuterXml)
        ctx.Response.ContentType = "text/xml"
        ctx.Response.OutputStream.Write(b, 0, b.Length)
        ctx.Response.Close()
    End Sub

    Public Shared Sub Main(ByVal args() As String)
        Dim s As New LicenceService(If(args.Length > 0, CInt(args(0)), 8471))
        s.Start()
        Console.WriteLine("Licence service stand-in (refuses every request) on 127.0.0.1. Ctrl+C ends it.")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Class
