Imports System.Net.WebSockets

''' <summary>The web pages (CRM side panels) connected to the local HTTP server by WebSocket, and the events pushed to them.</summary>
Module modWebEvents

    Private ReadOnly m_Sockets As New List(Of WebSocket)

    ''' <summary>Takes a page's WebSocket request; the page then receives the events that wsEvent sends.</summary>
    Sub wsAccept(Context As System.Net.HttpListenerContext)
        On Error GoTo ehError
        Dim ws As WebSocket = Context.AcceptWebSocketAsync(Nothing).Result.WebSocket
        SyncLock m_Sockets
            m_Sockets.Add(ws)
        End SyncLock
        Exit Sub
ehError:
        DealError(Err.Description & "  @  wsAccept")
    End Sub

    ''' <summary>Sends the event as JSON (e.g. {"Number":"201","Event":"5"}) to every connected page.</summary>
    Sub wsEvent(xEvent As dbPacket)
        On Error GoTo ehError
        Dim b() As Byte = System.Text.Encoding.UTF8.GetBytes(PacketToJson(xEvent))
        SyncLock m_Sockets
            m_Sockets.RemoveAll(Function(ws) ws.State <> WebSocketState.Open)
            For Each ws As WebSocket In m_Sockets
                ws.SendAsync(New ArraySegment(Of Byte)(b), WebSocketMessageType.Text, True, Threading.CancellationToken.None).Wait()
            Next
        End SyncLock
        Exit Sub
ehError:
        DealError(Err.Description & "  @  wsEvent")
    End Sub

End Module
