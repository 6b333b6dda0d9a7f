' Stand-in for Dalmetro's NGN REST web service (https://<server>/dalmetro/rest/Customer/{c}/Extension/{d}?cti-info={pin}),
' which devDalmetro asks for the extension's CTI licence on Load. It is a licence check, so this
' stand-in refuses every extension: it answers the JSON the device reads (description, message,
' licence, department) with no licence and a message naming the customer and extension asked for.
' HTTPS on this machine only, with DalmetroServer.pfx (a self-signed certificate for 127.0.0.1, made
' for the tests); the account reaches it through its Server setting (127.0.0.1:8473).
' Run: mono DalmetroService.exe [port]
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Cryptography.X509Certificates

Public Class DalmetroService
    Private ReadOnly m_Listener As TcpListener
    ''' <summary>The server certificate, for the client's trust check.</summary>
    Public ReadOnly Certificate As X509Certificate2
    ''' <summary>The requests answered so far: Customer, Extension, Pin, Accept.</summary>
    Public ReadOnly Requests As New List(Of Dictionary(Of String, String))

    Public Sub New(Optional ByVal iPort As Integer = 8473)
        Certificate = New X509Certificate2(IO.Path.Combine(IO.Path.GetDirectoryName(GetType(DalmetroService).Assembly.Location), "DalmetroServer.pfx"), "")
        m_Listener = New TcpListener(IPAddress.Loopback, iPort)
    End Sub

    Public Sub Start()
        m_Listener.Start()
        m_Listener.BeginAcceptTcpClient(AddressOf Answer, Nothing)
    End Sub

    Public Sub [Stop]()
        m_Listener.Stop()
    End Sub

    Private Sub Answer(ByVal ar As IAsyncResult)
        Dim oClient As TcpClient
        Try
            oClient = m_Listener.EndAcceptTcpClient(ar)
            m_Listener.BeginAcceptTcpClient(AddressOf Answer, Nothing)
        Catch ex As Exception
            Exit Sub ' stopped
        End Try
        Using ssl As New SslStream(oClient.GetStream())
            ssl.AuthenticateAsServer(Certificate, False, Global.System.Security.Authentication.SslProtocols.Tls12, False)
            Dim r As New IO.StreamReader(ssl)
            Dim sLine() As String = Split(r.ReadLine() & "  ", " ")
            Dim q As New Dictionary(Of String, String)
            Dim sHeader As String = r.ReadLine()
            Do While Len(sHeader) > 0
                If sHeader.StartsWith("Accept:", StringComparison.OrdinalIgnoreCase) Then q("Accept") = Trim(Mid(sHeader, 8))
                sHeader = r.ReadLine()
            Loop
            Dim m As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(sLine(1), "^/dalmetro/rest/Customer/([^/?]+)/Extension/([^/?]+)\?cti-info=(.*)$")
            Dim iStatus As Integer = 200, sBody As String
            If sLine(0) <> "GET" OrElse Not m.Success Then
                iStatus = 404
                sBody = "{""message"":""No resource " & sLine(1) & """}"
            ElseIf Not q.ContainsKey("Accept") OrElse InStr(q("Accept"), "application/json") = 0 Then
                iStatus = 406
                sBody = "{""message"":""Only application/json is served""}"
            Else
                q("Customer") = Uri.UnescapeDataString(m.Groups(1).Value)
                q("Extension") = Uri.UnescapeDataString(m.Groups(2).Value)
                q("Pin") = Uri.UnescapeDataString(m.Groups(3).Value)
                sBody = "{""extension"":{""description"":""Extension " & q("Extension") & """,""message"":""Customer " & q("Customer") & ", extension " &
                    q("Extension") & ": no CTI licence"",""licence"":"""",""department"":null},""customer"":""" & q("Customer") & """}"
            End If
            SyncLock Requests
                Requests.Add(q)
            End SyncLock
            Dim b() As Byte = Text.Encoding.UTF8.GetBytes(sBody)
            Dim h() As Byte = Text.Encoding.ASCII.GetBytes("HTTP/1.1 " & iStatus & " " & If(iStatus = 200, "OK", "Error") & vbCrLf &
                "Content-Type: application/json" & vbCrLf & "Content-Length: " & b.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
            ssl.Write(h, 0, h.Length)
            ssl.Write(b, 0, b.Length)
        End Using
        oClient.Close()
    End Sub

    Public Shared Sub Main(ByVal args() As String)
        Dim s As New DalmetroService(If(args.Length > 0, CInt(args(0)), 8473))
        s.Start()
        Console.WriteLine("Dalmetro service stand-in (refuses every extension) on https://127.0.0.1. Ctrl+C ends it.")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Class
