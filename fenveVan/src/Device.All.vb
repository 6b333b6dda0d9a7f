Imports UCClient.Interfaces

' The rest of IDeviceAll, through which the host (UCClient's loader and UCClient.Device) reaches an account:
' DoAction opens the contact card; this account has no messages, peers, video or cache.
Partial Public Class Device
    Implements IDeviceAll

    ''' <summary>
    ''' Completes the IDeviceAll contract. Both DoAction overloads go to DoAction1, and the three
    ''' peer getters return Nothing. Every messaging, peer request, monitoring, cache, message-list
    ''' and video call gets a new FAILURE/COMMANDNOTSUPPORTED result. The two events exist because
    ''' IDevicePeers and IDeviceVideo declare them.
    ''' </summary>
    Public Event PeerEvent As IDevicePeers.PeerEventEventHandler Implements IDevicePeers.PeerEvent
    Public Event VideoEvent As IDeviceVideo.VideoEventEventHandler Implements IDeviceVideo.VideoEvent

    ''' <summary>SHOWCONTACT (the contact sContactId) or CREATECONTACT (a new one, from xValues' number and town).</summary>
    Public Function DoAction(sAction As String, sContactId As String, xValues As dbPacket) As dbResult Implements IDeviceAll.DoAction
        Return DoAction1(sAction, sContactId, xValues)
    End Function

    ''' <summary>
    ''' The two-argument overload passes Nothing for xValues.
    ''' </summary>
    Public Function DoAction(sAction As String, sContactId As String) As dbResult Implements IDeviceAll.DoAction
        Return DoAction1(sAction, sContactId, Nothing)
    End Function

    ''' <summary>
    ''' Builds a new dbResult on each call, so callers never share one result instance.
    ''' </summary>
    Private Shared Function NotSupported() As dbResult
        Return New dbResult("FAILURE", "COMMANDNOTSUPPORTED")
    End Function

    Public Function SendMessage(Destination As String, Packet As dbPacket) As dbResult Implements IDeviceMessaging.SendMessage
        Return NotSupported()
    End Function
    ''' <summary>
    ''' Callers get Nothing instead of a failure result, so they must check for Nothing.
    ''' </summary>
    Public Function GetPeer(sId As String) As dbPacket Implements IDevicePeers.GetPeer
        Return Nothing
    End Function
    Public Function GetPeers(Filter As dbPacket) As dbPacket Implements IDevicePeers.GetPeers
        Return Nothing
    End Function
    ''' <summary>
    ''' The parameterless overload behaves the same as the filtered one and returns Nothing.
    ''' </summary>
    Public Function GetPeers() As dbPacket Implements IDeviceAll.GetPeers
        Return Nothing
    End Function
    Public Function AcceptPeer(sShortName As String, bAccept As Boolean) As dbResult Implements IDeviceAll.AcceptPeer
        Return NotSupported()
    End Function
    Public Function RequestPeer(sShortName As String, sMessage As String) As dbResult Implements IDeviceAll.RequestPeer
        Return NotSupported()
    End Function
    Public Function MonitorPeer(sId As String) As dbResult Implements IDeviceAll.MonitorPeer
        Return NotSupported()
    End Function
    Public Function UnmonitorPeer(sId As String) As dbResult Implements IDeviceAll.UnmonitorPeer
        Return NotSupported()
    End Function
    Public Function CacheRecord() As dbResult Implements IDeviceAll.CacheRecord
        Return NotSupported()
    End Function
    Public Function CacheStart(sType As String) As dbResult Implements IDeviceAll.CacheStart
        Return NotSupported()
    End Function
    Public Function CacheStop() As dbResult Implements IDeviceAll.CacheStop
        Return NotSupported()
    End Function
    Public Function GetMessages(Filter As dbPacket, iMaxRows As Integer, iPageNo As Integer) As dbResult Implements IDeviceAll.GetMessages
        Return NotSupported()
    End Function
    Public Function GetThreads(Filter As dbPacket, iMaxRows As Integer, iPageNo As Integer) As dbResult Implements IDeviceAll.GetThreads
        Return NotSupported()
    End Function
    Public Function SetRead(sEntityType As String, sMessageId As String, bRead As Boolean) As dbResult Implements IDeviceAll.SetRead
        Return NotSupported()
    End Function
    Public Function BeginVideo(ConnectionId As String) As dbResult Implements IDeviceVideo.BeginVideo
        Return NotSupported()
    End Function
    Public Function EndVideo(ConnectionId As String) As dbResult Implements IDeviceVideo.EndVideo
        Return NotSupported()
    End Function
End Class
