Namespace Interfaces

    ''' <summary>A part with named properties (devices, equipment drivers).</summary>
    Public Interface IComponent
        ''' <summary>
        ''' IDevice and IEquipment both inherit this pair, so a caller can read or set a named
        ''' setting on either kind of component without knowing its concrete type; the values travel
        ''' as Object.
        ''' </summary>
        Function GetProperty(sProperty As String) As Object
        Sub SetProperty(sProperty As String, value As Object)
    End Interface

    ''' <summary>How a destination reads (ValidateDestination); the values combine as flags.</summary>
    <Flags()> Public Enum ValidationResult
        ''' <summary>
        ''' Valid is zero and so is no flag: test for it by comparing the whole result with 0,
        ''' because And-ing with Valid or HasFlag(Valid) is always inconclusive. The other members
        ''' are distinct powers of two, so Phone Or InternalOK gives 2 + 8 = 10 and carries both.
        ''' </summary>
        Valid = 0
        ShortNumber = 1
        Phone = 2
        Invalid = 4
        InternalOK = 8
        Im = 16
        Ex = 32
        Mo = 64
    End Enum

    ''' <summary>A device account: a plug-in for one telephony back end.</summary>
    Public Interface IDevice
        Inherits IComponent, UCClientUI.IList, UCClientUI.IEdit

        ''' <summary>
        ''' The two events carry different payloads, a dbPacket for DeviceEvent and a dbResult for
        ''' PendingEvent, so a host listening to both needs two handlers.
        ''' </summary>
        Event DeviceEvent(Packet As dbPacket)
        Event PendingEvent(Result As dbResult)

        Property Id As String
        Property State As String
        Property Disabled As Boolean
        ReadOnly Property ConnectionsCount As Integer
        ReadOnly Property ActiveConnectionId As String
        ''' <summary>
        ''' As the default property, d(sId) on an IDevice d is shorthand for d.ConnectionIndex(sId).
        ''' </summary>
        Default ReadOnly Property ConnectionIndex(sId As String) As Integer

        Function Initialize(Config As dbPacket) As dbResult
        Function Load() As dbResult
        Function Unload() As dbResult
        Function Configure(Config As dbPacket) As dbResult

        Function Feature(sCode As String, sState As String) As dbResult
        Function AgentLogin(sAgent As String, sGroup As String, sPassword As String) As dbResult
        Function AgentLogout(sAgent As String, sGroup As String) As dbResult
        Function AgentChangeState(sAgent As String, sState As String) As dbResult

        ''' <summary>
        ''' sCustom defaults to "", so MakeCall(sNumber) alone is a complete call.
        ''' </summary>
        Function MakeCall(sNumber As String, Optional sCustom As String = "") As dbResult
        Function Pickup(sNumber As String) As dbResult
        Function Answer(ConnectionId As String) As dbResult
        Function Hangup(ConnectionId As String) As dbResult
        Function Hold(ConnectionId As String) As dbResult
        Function Unhold(ConnectionId As String) As dbResult
        Function Deflect(ConnectionId As String, Number As String) As dbResult
        Function SendDTMF(ConnectionId As String, DTMF As String) As dbResult
        Function ConnectionCommand(sCommand As String, sDestination As String) As dbResult

        Function TransferBlind(ConnectionId As String, Number As String) As dbResult
        Function TransferVM(ConnectionId As String, Number As String) As dbResult
        Function SetupTransfer(ConnectionId As String, Number As String) As dbResult
        Function TransferCancel(ConnectionId As String, ConsultId As String) As dbResult
        Function TransferComplete(ConnectionId As String, ConsultId As String) As dbResult
        Function SetupConference(ConnectionId As String, Number As String) As dbResult
        Function ConferenceComplete(ConnectionId As String, ConsultId As String) As dbResult

        Function RecordStart(ConnectionId As String, Filename As String) As dbResult
        Function RecordStop(ConnectionId As String) As dbResult
        Function RecordSuspend(ConnectionId As String) As dbResult
        Function RecordResume(ConnectionId As String) As dbResult

        Function GetActions(oEntity As dbPacket, sEntityType As String) As dbPacket
        ''' <summary>
        ''' The answer can combine several flags, so callers test single flags with And rather than
        ''' comparing with one member, except for Valid.
        ''' </summary>
        Function ValidateDestination(sDestination As String, bStyleOnly As Boolean) As ValidationResult

        Function GetConnection(ConnectionId As String) As Connection
        ''' <summary>
        ''' The GetConnection overloads differ only by parameters; here ConnectionId and State are
        ''' ByRef, so an implementation can write values back into the caller's variables.
        ''' </summary>
        Function GetConnection(ByRef ConnectionId As String, ByRef State As String) As Connection
        ''' <summary>
        ''' iIndex is ByRef as well; an Integer argument selects this overload and a String argument
        ''' the first one.
        ''' </summary>
        Function GetConnection(ByRef iIndex As Integer) As Connection
    End Interface

    ''' <summary>
    ''' IDeviceTelephony extends IDevice, while IDeviceMessaging, IDevicePeers and IDeviceVideo
    ''' inherit nothing, so they are extra capabilities that a caller detects with TypeOf ... Is on
    ''' a device.
    ''' </summary>
    Public Interface IDeviceTelephony
        Inherits IDevice
        ''' <summary>
        ''' GetCalls, like GetMessages and GetThreads on IDeviceAll, takes a filter packet and pages
        ''' its rows with iMaxRows and iPageNo.
        ''' </summary>
        Function GetCalls(Filter As dbPacket, iMaxRows As Integer, iPageNo As Integer) As dbResult
        Function GetConnectionId(sState As String) As String
        Function GetContactData(sType As String, sId As String) As dbResult
    End Interface

    Public Interface IDeviceMessaging
        Function SendMessage(Destination As String, Packet As dbPacket) As dbResult
    End Interface

    Public Interface IDevicePeers
        Event PeerEvent(Packet As dbPacket)
        Function GetPeer(sId As String) As dbPacket
        Function GetPeers(Filter As dbPacket) As dbPacket
    End Interface

    ''' <summary>An account that holds an address book (searched through IList.Search).</summary>
    Public Interface IDeviceContacts
        Inherits IDevice
    End Interface

    Public Interface IDeviceVideo
        Event VideoEvent(Packet As dbPacket)
        Function BeginVideo(ConnectionId As String) As dbResult
        Function EndVideo(ConnectionId As String) As dbResult
    End Interface

    ''' <summary>
    ''' IDeviceAll joins every device interface; IDevice reaches it through both IDeviceTelephony
    ''' and IDeviceContacts, yet its members remain one set to implement.
    ''' </summary>
    Public Interface IDeviceAll
        Inherits IDeviceTelephony, IDeviceMessaging, IDevicePeers, IDeviceContacts, IDeviceVideo

        ''' <summary>
        ''' Overloads puts this parameterless GetPeers beside the GetPeers(Filter) inherited from
        ''' IDevicePeers instead of hiding it, so both can be called on an IDeviceAll.
        ''' </summary>
        Overloads Function GetPeers() As dbPacket
        Function AcceptPeer(sShortName As String, bAccept As Boolean) As dbResult
        Function RequestPeer(sShortName As String, sMessage As String) As dbResult
        Function MonitorPeer(sId As String) As dbResult
        Function UnmonitorPeer(sId As String) As dbResult

        Function CacheRecord() As dbResult
        Function CacheStart(sType As String) As dbResult
        Function CacheStop() As dbResult

        Function DoAction(sAction As String, sContactId As String) As dbResult
        ''' <summary>
        ''' This overload takes the same action and contact id plus a packet of values.
        ''' </summary>
        Function DoAction(sAction As String, sContactId As String, xValues As dbPacket) As dbResult
        Function GetConnectionValue(ConnId As String, sValueName As String) As String
        ''' <summary>
        ''' SetConnectionValue and GetConnectionValue work on the same pair of connection id and
        ''' value name, with strings only.
        ''' </summary>
        Sub SetConnectionValue(ConnId As String, sValueName As String, sValue As String)

        Function GetMessages(Filter As dbPacket, iMaxRows As Integer, iPageNo As Integer) As dbResult
        Function GetThreads(Filter As dbPacket, iMaxRows As Integer, iPageNo As Integer) As dbResult
        Function SetRead(sEntityType As String, sMessageId As String, bRead As Boolean) As dbResult
        Function GetPicture(sPicture As String) As System.Drawing.Image
    End Interface

End Namespace
