''' <summary>
''' Holds the directory user's settings in a module-wide packet and defines a device account that
''' keeps its configuration, the session handed to it and the entity it writes to that session. The
''' expected order is Initialize (configuration and Id), then SetProperty "SESSION", then Load,
''' which writes the entity with the configured extension and announces READY. The state event fires
''' only when the state changes. Configure merges later settings into the stored configuration, and
''' GetProperty reads equipment details straight from it. Unload drops the entity but keeps the
''' state. Each member of the UC-server region returns a fixed empty value or COMMANDNOTSUPPORTED,
''' or does nothing.
''' </summary>
Public Module devUCGlobal
    ''' <summary>The directory user's settings (SetProperty "ADUser"); values under Settings\Machine.Devices.MainDevice lock the configuration.</summary>
    Public gAdUser As New dbPacket
End Module

''' <summary>
''' The device account on the UC server, whose side is the user's session (SetProperty "Session").
''' Operator accounts (devDalmetro) inherit it; devSip loads it as devUC.dll to hand its PBX side to.
''' Load enters the device in the session's DEVICE table (m_Device) and reports READY. Calls, peers
''' and messages go through the UC server, which no session here serves: they answer COMMANDNOTSUPPORTED.
''' </summary>
Public Class Device
    Implements IDeviceAll

    ''' <summary>
    ''' Starts as an empty Config packet; Initialize replaces it with the one passed in, so anything
    ''' Configure merged before Initialize is no longer what the device reads.
    ''' </summary>
    Protected m_Config As New dbPacket("Config")
    ''' <summary>
    ''' Set only through SetProperty "SESSION"; while it is Nothing, Load returns FAILURE NOSESSION.
    ''' </summary>
    Protected m_Session As dbSession
    ''' <summary>
    ''' The DEVICE entity that Load took from the dbSet result; Unload sets it back to Nothing.
    ''' </summary>
    Protected m_Device As dbPacket
    Protected m_Translate As Translation
    ''' <summary>
    ''' Taken from Config.Id in Initialize or set through Id; Load filters the DEVICE table on it
    ''' and every state event carries it as AccountId.
    ''' </summary>
    Private m_Id As String = ""
    ''' <summary>
    ''' Always upper case; it starts empty, so the first PostStateEvent raises an event unless State
    ''' was already set to the same value.
    ''' </summary>
    Private m_State As String = ""
    Private m_Disabled As Boolean

    ''' <summary>
    ''' PostStateEvent is the only place in this class that raises it.
    ''' </summary>
    Public Event DeviceEvent(Packet As dbPacket) Implements IDevice.DeviceEvent
    Public Event PendingEvent(Result As dbResult) Implements IDevice.PendingEvent
    Public Event PeerEvent(Packet As dbPacket) Implements IDevicePeers.PeerEvent
    Public Event VideoEvent(Packet As dbPacket) Implements IDeviceVideo.VideoEvent

    ''' <summary>
    ''' Keeps the packet and its Id but touches neither the session nor the DEVICE table; Load does
    ''' that once a session is set.
    ''' </summary>
    Public Function Initialize(Config As dbPacket) As dbResult Implements IDevice.Initialize
        m_Config = Config
        m_Id = Config.Id
        Return New dbResult("SUCCESS")
    End Function

    ''' <summary>Enters the device (the account's Id, its extension "Device" as ShortName) in the session; FAILURE NOSESSION without one.</summary>
    Public Overridable Function Load() As dbResult Implements IDevice.Load
        ' The session check comes first, so without SetProperty "SESSION" nothing is written and
        ' no state event is raised.
        If m_Session Is Nothing Then Return New dbResult("FAILURE", "NOSESSION")
        Dim xValues As New dbValues
        ' The configured extension under the key "Device" becomes the entity's ShortName.
        xValues.Value("ShortName") = m_Config.Value("Device")
        Dim xResult As dbResult = m_Session.dbSet("DEVICE", New dbFilter("Id", m_Id), xValues)
        ' A failed write is passed back unchanged, with m_Device left as it was and no READY
        ' event.
        If Not xResult.Success Then Return xResult
        m_Device = xResult.FirstEntity
        ' Raised only when the state is not already READY, so a second Load, or a Load after
        ' Unload, stays silent.
        PostStateEvent("READY")
        Return New dbResult("SUCCESS")
    End Function

    Public Function Unload() As dbResult Implements IDevice.Unload
        ' Only the entity is dropped; the session, configuration and READY state are kept and no
        ' state event is raised.
        m_Device = Nothing
        Return New dbResult("SUCCESS")
    End Function

    Public Function Configure(Config As dbPacket) As dbResult Implements IDevice.Configure
        ' Keys in Config are merged into the stored configuration, which the EQUIPMENT values of
        ' GetProperty then read.
        m_Config.Merge(Config)
        Return New dbResult("SUCCESS")
    End Function

    ''' <summary>Raises a STATEUPDATE device event when the state changes.</summary>
    Protected Sub PostStateEvent(ByVal sDeviceState As String, Optional ByVal sAvailability As String = "")
        ' The test is on upper-cased text, so "ready" after "READY" is no change; a new
        ' availability with the same state raises nothing either.
        If m_State = UCase(sDeviceState) Then Exit Sub
        m_State = UCase(sDeviceState)
        Dim xEvent As New dbPacket("Packet")
        xEvent.Value("Event") = "STATEUPDATE"
        xEvent.Value("State") = m_State
        ' An empty availability is left out of the packet rather than sent as an empty value.
        If Len(sAvailability) > 0 Then xEvent.Value("Availability") = UCase(sAvailability)
        xEvent.Value("AccountId") = m_Id
        RaiseEvent DeviceEvent(xEvent)
    End Sub

    ''' <summary>
    ''' Property names are matched without regard to case; unknown names, including "ADUSER" and
    ''' "TRANSLATION", return Nothing.
    ''' </summary>
    Public Overridable Function GetProperty(sProperty As String) As Object Implements IComponent.GetProperty
        Select Case UCase(sProperty)
            Case "CONFIGURATION"
                Return m_Config
            Case "SESSION"
                Return m_Session
            Case "CAPABILITIES", "FEATURES", "LOCALINFORMATION", "PEERTYPES"
                ' Each call builds a new empty packet named with the text as passed, so "features"
                ' gives a packet named "features".
                Return New dbPacket(sProperty)
            ' The equipment the UC server names for the device is the configured one.
            Case "EQUIPMENT.DOMAIN", "EQUIPMENT.IP"
                ' Domain and IP give the same Server value.
                Return m_Config.Value("Server")
            Case "EQUIPMENT.PUBLICIP"
                Return m_Config.Value("Proxy")
            Case "EQUIPMENT.LOCATIONID"
                Return m_Config.Value("LocationAreaId")
            Case "EQUIPMENT.TRUNKACCESS"
                Return m_Config.Value("TrunkAccess")
        End Select
        Return Nothing
    End Function

    Public Overridable Sub SetProperty(sProperty As String, value As Object) Implements IComponent.SetProperty
        ' Names are matched without regard to case and unknown names are ignored; CONFIGURATION
        ' cannot be set here, only through Initialize or Configure.
        Select Case UCase(sProperty)
            Case "SESSION"
                m_Session = value
            Case "TRANSLATION"
                m_Translate = value
            Case "ADUSER"
                ' A Nothing value leaves the earlier gAdUser in place; otherwise the global is
                ' replaced by the result of the packet's Clone.
                If value IsNot Nothing Then gAdUser = CType(value, dbPacket).Clone()
        End Select
    End Sub

    Public Property Id As String Implements IDevice.Id
        Get
            Return m_Id
        End Get
        Set(value As String)
            m_Id = value
        End Set
    End Property

    Public Property State As String Implements IDevice.State
        Get
            Return m_State
        End Get
        Set(value As String)
            ' Stores the upper-cased value without raising an event, and a later PostStateEvent
            ' with the same value then stays silent.
            m_State = UCase(value)
        End Set
    End Property

    Public Property Disabled As Boolean Implements IDevice.Disabled
        Get
            Return m_Disabled
        End Get
        Set(value As Boolean)
            m_Disabled = value
        End Set
    End Property

#Region "Through the UC server"
    ''' <summary>
    ''' The one result shared by every unsupported command: FAILURE with COMMANDNOTSUPPORTED as its
    ''' second value.
    ''' </summary>
    Private Function NotSupported() As dbResult
        Return New dbResult("FAILURE", "COMMANDNOTSUPPORTED")
    End Function

    ''' <summary>
    ''' With no connections here, the count is always 0 and ActiveConnectionId is always empty.
    ''' </summary>
    Public ReadOnly Property ConnectionsCount As Integer Implements IDevice.ConnectionsCount
        Get
            Return 0
        End Get
    End Property

    Public ReadOnly Property ActiveConnectionId As String Implements IDevice.ActiveConnectionId
        Get
            Return ""
        End Get
    End Property

    ''' <summary>
    ''' Gives 0 for any Id, whether or not it names a connection.
    ''' </summary>
    Default Public ReadOnly Property ConnectionIndex(sId As String) As Integer Implements IDevice.ConnectionIndex
        Get
            Return 0
        End Get
    End Property

    ''' <summary>
    ''' All three GetConnection overloads return Nothing and leave their ByRef arguments unchanged.
    ''' </summary>
    Public Function GetConnection(ConnectionId As String) As Connection Implements IDevice.GetConnection
        Return Nothing
    End Function

    Public Function GetConnection(ByRef ConnectionId As String, ByRef State As String) As Connection Implements IDevice.GetConnection
        Return Nothing
    End Function

    Public Function GetConnection(ByRef iIndex As Integer) As Connection Implements IDevice.GetConnection
        Return Nothing
    End Function

    Public Function GetConnectionId(sState As String) As String Implements IDeviceTelephony.GetConnectionId
        Return ""
    End Function

    ''' <summary>
    ''' Reads give an empty string and SetConnectionValue discards its value, so a value set cannot
    ''' be read back.
    ''' </summary>
    Public Function GetConnectionValue(ConnId As String, sValueName As String) As String Implements IDeviceAll.GetConnectionValue
        Return ""
    End Function

    Public Sub SetConnectionValue(ConnId As String, sValueName As String, sValue As String) Implements IDeviceAll.SetConnectionValue
    End Sub

    ''' <summary>
    ''' An empty Actions packet with no entries, for any entity and type.
    ''' </summary>
    Public Function GetActions(oEntity As dbPacket, sEntityType As String) As dbPacket Implements IDevice.GetActions
        Return New dbPacket("Actions")
    End Function

    ''' <summary>
    ''' Any destination is Invalid, whatever bStyleOnly is.
    ''' </summary>
    Public Function ValidateDestination(sDestination As String, bStyleOnly As Boolean) As ValidationResult Implements IDevice.ValidateDestination
        Return ValidationResult.Invalid
    End Function

    Public Function GetPeer(sId As String) As dbPacket Implements IDevicePeers.GetPeer
        Return Nothing
    End Function

    ''' <summary>
    ''' Both GetPeers overloads return an empty Peers packet; the filter is not read.
    ''' </summary>
    Public Function GetPeers(Filter As dbPacket) As dbPacket Implements IDevicePeers.GetPeers
        Return New dbPacket("Peers")
    End Function

    Public Function GetPeers() As dbPacket Implements IDeviceAll.GetPeers
        Return New dbPacket("Peers")
    End Function

    Public Function GetPicture(sPicture As String) As System.Drawing.Image Implements IDeviceAll.GetPicture
        Return Nothing
    End Function

    Public Function Feature(sCode As String, sState As String) As dbResult Implements IDevice.Feature
        Return NotSupported()
    End Function

    Public Function AgentLogin(sAgent As String, sGroup As String, sPassword As String) As dbResult Implements IDevice.AgentLogin
        Return NotSupported()
    End Function

    Public Function AgentLogout(sAgent As String, sGroup As String) As dbResult Implements IDevice.AgentLogout
        Return NotSupported()
    End Function

    Public Function AgentChangeState(sAgent As String, sState As String) As dbResult Implements IDevice.AgentChangeState
        Return NotSupported()
    End Function

    ''' <summary>
    ''' Dialling and every call-control command below return NotSupported() without looking at their
    ''' arguments.
    ''' </summary>
    Public Function MakeCall(sNumber As String, Optional sCustom As String = "") As dbResult Implements IDevice.MakeCall
        Return NotSupported()
    End Function

    Public Function Pickup(sNumber As String) As dbResult Implements IDevice.Pickup
        Return NotSupported()
    End Function

    Public Function Answer(ConnectionId As String) As dbResult Implements IDevice.Answer
        Return NotSupported()
    End Function

    Public Function Hangup(ConnectionId As String) As dbResult Implements IDevice.Hangup
        Return NotSupported()
    End Function

    Public Function Hold(ConnectionId As String) As dbResult Implements IDevice.Hold
        Return NotSupported()
    End Function

    Public Function Unhold(ConnectionId As String) As dbResult Implements IDevice.Unhold
        Return NotSupported()
    End Function

    Public Function Deflect(ConnectionId As String, Number As String) As dbResult Implements IDevice.Deflect
        Return NotSupported()
    End Function

    Public Function SendDTMF(ConnectionId As String, DTMF As String) As dbResult Implements IDevice.SendDTMF
        Return NotSupported()
    End Function

    Public Function ConnectionCommand(sCommand As String, sDestination As String) As dbResult Implements IDevice.ConnectionCommand
        Return NotSupported()
    End Function

    Public Function TransferBlind(ConnectionId As String, Number As String) As dbResult Implements IDevice.TransferBlind
        Return NotSupported()
    End Function

    Public Function TransferVM(ConnectionId As String, Number As String) As dbResult Implements IDevice.TransferVM
        Return NotSupported()
    End Function

    Public Function SetupTransfer(ConnectionId As String, Number As String) As dbResult Implements IDevice.SetupTransfer
        Return NotSupported()
    End Function

    Public Function TransferCancel(ConnectionId As String, ConsultId As String) As dbResult Implements IDevice.TransferCancel
        Return NotSupported()
    End Function

    Public Function TransferComplete(ConnectionId As String, ConsultId As String) As dbResult Implements IDevice.TransferComplete
        Return NotSupported()
    End Function

    Public Function SetupConference(ConnectionId As String, Number As String) As dbResult Implements IDevice.SetupConference
        Return NotSupported()
    End Function

    Public Function ConferenceComplete(ConnectionId As String, ConsultId As String) As dbResult Implements IDevice.ConferenceComplete
        Return NotSupported()
    End Function

    Public Function RecordStart(ConnectionId As String, Filename As String) As dbResult Implements IDevice.RecordStart
        Return NotSupported()
    End Function

    Public Function RecordStop(ConnectionId As String) As dbResult Implements IDevice.RecordStop
        Return NotSupported()
    End Function

    Public Function RecordSuspend(ConnectionId As String) As dbResult Implements IDevice.RecordSuspend
        Return NotSupported()
    End Function

    Public Function RecordResume(ConnectionId As String) As dbResult Implements IDevice.RecordResume
        Return NotSupported()
    End Function

    Public Function BeginVideo(ConnectionId As String) As dbResult Implements IDeviceVideo.BeginVideo
        Return NotSupported()
    End Function

    Public Function EndVideo(ConnectionId As String) As dbResult Implements IDeviceVideo.EndVideo
        Return NotSupported()
    End Function

    ''' <summary>
    ''' Search, Delete and Save for the list and edit interfaces fail the same way, for any entity
    ''' type.
    ''' </summary>
    Public Function Search(sType As String, Filter As dbPacket) As dbResult Implements UCClientUI.IList.Search
        Return NotSupported()
    End Function

    Public Function Delete(sType As String, sEntityId As String) As dbResult Implements UCClientUI.IList.Delete
        Return NotSupported()
    End Function

    Public Function Save(sType As String, sEntityId As String, xValues As dbPacket) As dbResult Implements UCClientUI.IEdit.Save
        Return NotSupported()
    End Function

    Public Function GetCalls(Filter As dbPacket, iMaxRows As Integer, iPageNo As Integer) As dbResult Implements IDeviceTelephony.GetCalls
        Return NotSupported()
    End Function

    Public Function GetContactData(sType As String, sId As String) As dbResult Implements IDeviceTelephony.GetContactData
        Return NotSupported()
    End Function

    ''' <summary>
    ''' A message is never sent; the packet is not read and the caller gets COMMANDNOTSUPPORTED.
    ''' </summary>
    Public Function SendMessage(Destination As String, Packet As dbPacket) As dbResult Implements IDeviceMessaging.SendMessage
        Return NotSupported()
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

    ''' <summary>
    ''' The cache commands keep no state, so CacheStop needs no earlier CacheStart.
    ''' </summary>
    Public Function CacheRecord() As dbResult Implements IDeviceAll.CacheRecord
        Return NotSupported()
    End Function

    Public Function CacheStart(sType As String) As dbResult Implements IDeviceAll.CacheStart
        Return NotSupported()
    End Function

    Public Function CacheStop() As dbResult Implements IDeviceAll.CacheStop
        Return NotSupported()
    End Function

    ''' <summary>
    ''' Both DoAction overloads fail the same way, with or without values.
    ''' </summary>
    Public Function DoAction(sAction As String, sContactId As String) As dbResult Implements IDeviceAll.DoAction
        Return NotSupported()
    End Function

    Public Function DoAction(sAction As String, sContactId As String, xValues As dbPacket) As dbResult Implements IDeviceAll.DoAction
        Return NotSupported()
    End Function

    Public Function GetMessages(Filter As dbPacket, iMaxRows As Integer, iPageNo As Integer) As dbResult Implements IDeviceAll.GetMessages
        Return NotSupported()
    End Function

    Public Function GetThreads(Filter As dbPacket, iMaxRows As Integer, iPageNo As Integer) As dbResult Implements IDeviceAll.GetThreads
        Return NotSupported()
    End Function

    ''' <summary>
    ''' Marking a message read fails like the message queries above.
    ''' </summary>
    Public Function SetRead(sEntityType As String, sMessageId As String, bRead As Boolean) As dbResult Implements IDeviceAll.SetRead
        Return NotSupported()
    End Function
#End Region

End Class
