' Stands in for the CRM web server (crmhost.example) that the Integrator's local HTTP server forwards other
' requests to; it is not to be had here. It keeps notes by path: POST stores the body under the path
' (answering with an X-Crm-Note header naming it), GET gives the stored body back, or 404 when there is none.
Imports System.Net

Public Class CrmServer
    Implements IDisposable

    Private ReadOnly m_Listener As New HttpListener
    Private ReadOnly m_Notes As New Dictionary(Of String, String)
    Public ReadOnly Url As String

    Public Sub New(iPort As Integer)
        Url = "http://127.0.0.1:" & iPort
        m_Listener.Prefixes.Add(Url & "/")
        m_Listener.Start()
        m_Listener.BeginGetContext(AddressOf Serve, Nothing)
    End Sub

    Private Sub Serve(r As IAsyncResult)
        Dim c As HttpListenerContext
        Try
            c = m_Listener.EndGetContext(r)
        Catch ex As Exception
            Return
        End Try
        m_Listener.BeginGetContext(AddressOf Serve, Nothing)
        Dim sPath As String = c.Request.Url.PathAndQuery
        Dim sOut As String = ""
        SyncLock m_Notes
            If c.Request.HttpMethod = "POST" Then
                m_Notes(sPath) = New IO.StreamReader(c.Request.InputStream).ReadToEnd()
                c.Response.AddHeader("X-Crm-Note", sPath)
            ElseIf Not m_Notes.TryGetValue(sPath, sOut) Then
                c.Response.StatusCode = 404
                sOut = "No note at " & sPath
            End If
        End SyncLock
        Dim b() As Byte = Text.Encoding.UTF8.GetBytes(sOut)
        c.Response.ContentLength64 = b.Length
        c.Response.OutputStream.Write(b, 0, b.Length)
        c.Response.Close()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_Listener.Close()
    End Sub
End Class
