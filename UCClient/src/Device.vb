Imports UCClient.Interfaces

''' <summary>
''' The host side of the device accounts, which the programs use as gDevice. Initialize loads each
''' configured account through the loader (a child packet per account, with Dll, Class and the
''' account's own settings); each call goes to the account it concerns: a connection's owner, where
''' "*" is the active connection, else the dial account (DialDeviceId, or the first account).
''' The accounts' events are raised again from here.
''' </summary>
Public Class Device
    Implements IDeviceAll

    ''' <summary>The states of a connection that "*" finds for a command on the active call.</summary>
    Private Const ActiveStates As String = "Connected,Conferenced,Dialing,Network,Ringback"

    Private m_Id As String = ""
    Private m_Disabled As Boolean
    ''' <summary>
    ''' Empty until SetProperty("DialDeviceId") sets it. GetDevice returns Nothing for an empty Id
    ''' or for an Id that no loaded account has, so in either case Primary falls back to the first
    ''' account.
    ''' </summary>
    Private m_DialDeviceId As String = ""

    Public Event DeviceEvent(ByVal Packet As dbPacket) Implements IDevice.DeviceEvent
    Public Event PendingEvent(ByVal Result As dbResult) Implements IDevice.PendingEvent
    Public Event PeerEvent(ByVal Packet As dbPacket) Implements IDevicePeers.PeerEvent
    Public Event VideoEvent(ByVal Packet As dbPacket) Implements IDeviceVideo.VideoEvent

#Region "Accounts"
    ''' <summary>
    ''' Each child of Config describes one account. Children without a Dll are skipped. A child
    ''' whose class cannot be created is skipped too, but it overwrites the result, so the result
    ''' names the last entry that failed; a later success does not reset it. Accounts that did load
    ''' stay loaded in their configured order.
    ''' </summary>
    Public Function Initialize(ByVal Config As dbPacket) As dbResult Implements IDevice.Initialize
        Dim xResult As New dbResult("SUCCESS")
        For Each xAccount As dbPacket In Config
            If Len(xAccount.Value("Dll")) = 0 Then Continue For
            ' CreateNetObjectFrom has already logged load errors. TryCast then makes a class that
            ' is not an IDevice count the same as a failed load.
            Dim oAccount As IDevice = TryCast(CreateNetObjectFrom(xAccount.Value("Dll"), xAccount.Value("Class")), IDevice)
            If oAccount Is Nothing Then
                xResult = New dbResult("FAILURE", "NOENTITY", xAccount.Value("Dll") & " " & xAccount.Value("Class"))
                Continue For
            End If
            ' The account is initialised before its events are wired. Any event it raises during
            ' its own Initialize therefore reaches no handler here.
            oAccount.Initialize(xAccount)
            ' Every account's events feed the host's single set of events, so a handler of Device
            ' cannot tell from the event itself which account raised it.
            AddHandler oAccount.DeviceEvent, AddressOf Account_DeviceEvent
            AddHandler oAccount.PendingEvent, AddressOf Account_PendingEvent
            If TypeOf oAccount Is IDevicePeers Then AddHandler CType(oAccount, IDevicePeers).PeerEvent, AddressOf Account_PeerEvent
            If TypeOf oAccount Is IDeviceVideo Then AddHandler CType(oAccount, IDeviceVideo).VideoEvent, AddressOf Account_VideoEvent
            ' Adding the account last gives gAccounts its load order. That order decides the
            ' default dial account and the order in which "*" and the index lookups search.
            gAccounts.Add(oAccount)
        Next
        Return xResult
    End Function

    ''' <summary>Loads every account; the first failure is the result.</summary>
    Public Function Load() As dbResult Implements IDevice.Load
        ' Every account's Load is called, even after an earlier one has failed. Only the first
        ' non-success result is kept, and a Nothing result counts as success.
        Dim xResult As New dbResult("SUCCESS")
        For Each oAccount As IDevice In gAccounts.ToArray
            Dim r As dbResult = oAccount.Load()
            If xResult.Success AndAlso r IsNot Nothing AndAlso Not r.Success Then xResult = r
        Next
        Return xResult
    End Function

    Public Function Unload() As dbResult Implements IDevice.Unload
        ' ToArray enumerates a copy of the list. Without it, gAccounts.Remove inside the loop
        ' would change the list being enumerated and throw. The accounts' Unload results are
        ' ignored, so the overall result is always SUCCESS.
        For Each oAccount As IDevice In gAccounts.ToArray
            oAccount.Unload()
            ' RemoveHandler with the same AddressOf as Initialize detaches exactly the handlers
            ' attached there. Without this, an unloaded account could still raise events through
            ' the host.
            RemoveHandler oAccount.DeviceEvent, AddressOf Account_DeviceEvent
            RemoveHandler oAccount.PendingEvent, AddressOf Account_PendingEvent
            If TypeOf oAccount Is IDevicePeers Then RemoveHandler CType(oAccount, IDevicePeers).PeerEvent, AddressOf Account_PeerEvent
            If TypeOf oAccount Is IDeviceVideo Then RemoveHandler CType(oAccount, IDeviceVideo).VideoEvent, AddressOf Account_VideoEvent
            gAccounts.Remove(oAccount)
        Next
        Return New dbResult("SUCCESS")
    End Function

    Private Sub Account_DeviceEvent(ByVal Packet As dbPacket)
        RaiseEvent DeviceEvent(Packet)
    End Sub

    Private Sub Account_PendingEvent(ByVal Result As dbResult)
        RaiseEvent PendingEvent(Result)
    End Sub

    Private Sub Account_PeerEvent(ByVal Packet As dbPacket)
        RaiseEvent PeerEvent(Packet)
    End Sub

    Private Sub Account_VideoEvent(ByVal Packet As dbPacket)
        RaiseEvent VideoEvent(Packet)
    End Sub

    ''' <summary>Raises a device event of the program's own (e.g. a request it received) to its handlers.</summary>
    Public Sub RaiseDeviceEvent(ByVal Packet As dbPacket)
        ' Packets raised by the program itself go out on the same DeviceEvent as the accounts'
        ' packets, so subscribers handle both in one place.
        RaiseEvent DeviceEvent(Packet)
    End Sub

    ''' <summary>The dial account: the one DialDeviceId names, else the first.</summary>
    Private Function Primary() As IDevice
        ' For example, with accounts A and B loaded: DialDeviceId "B" gives B, while "" or an
        ' unknown "X" gives A. With no accounts loaded the result is Nothing.
        Dim oAccount As IDevice = GetDevice(m_DialDeviceId)
        If oAccount Is Nothing AndAlso gAccounts.Count > 0 Then oAccount = gAccounts(0)
        Return oAccount
    End Function

    ''' <summary>Calls f on the dial account when it implements T.</summary>
    Private Function Forward(Of T As Class)(ByVal f As Func(Of T, dbResult)) As dbResult
        ' Only the dial account is tried. If it does not implement T, the call fails with
        ' COMMANDNOTSUPPORTED even when another loaded account does implement T.
        Dim oAccount As T = TryCast(Primary(), T)
        If oAccount Is Nothing Then Return New dbResult("FAILURE", "COMMANDNOTSUPPORTED")
        Return f(oAccount)
    End Function

    ''' <summary>
    ''' The account holding ConnectionId. For "*", the account with a connection in one of sStates
    ''' (state lists separated by ";" are tried in turn), and ConnectionId becomes that connection's id.
    ''' </summary>
    Private Function Owner(ByRef ConnectionId As String, ByVal sStates As String) As IDevice
        ' The ";"-separated groups act as priorities: each group is tried across all accounts
        ' before the next group is tried. With "Connected,...;Ringing", a connected call on the
        ' second account therefore wins over a ringing call on the first account.
        If ConnectionId = "*" Then
            For Each sGroup As String In Split(sStates, ";")
                For Each oAccount As IDevice In gAccounts.ToArray
                    ' sId and sState are fresh copies for each try. The account's ByRef
                    ' GetConnection may overwrite them, and this keeps sGroup and the next
                    ' account's search unaffected. The empty sId asks the account for its first
                    ' connection in sState.
                    Dim sId As String = "", sState As String = sGroup
                    If oAccount.GetConnection(sId, sState) IsNot Nothing AndAlso Len(sId) > 0 Then
                        ConnectionId = sId
                        Return oAccount
                    End If
                Next
            Next
            ' No account has a connection in any of the listed states. OnConnection then turns
            ' this into NOENTITY.
            Return Nothing
        End If
        For Each oAccount As IDevice In gAccounts.ToArray
            ' An empty Id is never looked up. An Id that no account holds also falls through to
            ' the dial account below, with ConnectionId left unchanged, so that account decides
            ' how to answer.
            If Len(ConnectionId) > 0 AndAlso oAccount.GetConnection(ConnectionId) IsNot Nothing Then Return oAccount
        Next
        Return Primary()
    End Function

    ''' <summary>Calls f on the connection's owner with the connection's id ("*" resolved by sStates).</summary>
    Private Function OnConnection(ByVal ConnectionId As String, ByVal sStates As String, ByVal f As Func(Of IDevice, String, dbResult)) As dbResult
        ' Owner takes ConnectionId ByRef, so a "*" is replaced here by the resolved id before f
        ' runs. The account therefore never receives "*" through this path.
        Dim oAccount As IDevice = Owner(ConnectionId, sStates)
        If oAccount Is Nothing Then Return New dbResult("FAILURE", "NOENTITY")
        Return f(oAccount, ConnectionId)
    End Function
#End Region

#Region "Properties"
    Public Function GetProperty(ByVal sProperty As String) As Object Implements IComponent.GetProperty
        ' Properties are read from the dial account only. The other accounts' values are never
        ' consulted.
        Dim oAccount As IDevice = Primary()
        If oAccount Is Nothing Then Return Nothing
        ' The name is compared in upper case, so any casing of DialDeviceId returns the Id of the
        ' account actually in use. If the stored Id names no loaded account, this is the first
        ' account's Id.
        If UCase(sProperty) = "DIALDEVICEID" Then Return oAccount.Id
        Return oAccount.GetProperty(sProperty)
    End Function

    ''' <summary>DialDeviceId chooses the dial account (and is announced as a DIALDEVICE event); the rest goes to every account.</summary>
    Public Sub SetProperty(ByVal sProperty As String, ByVal value As Object) Implements IComponent.SetProperty
        ' The stored value is not checked against the loaded accounts. An unknown Id is still
        ' stored and announced, and Primary then falls back to the first account.
        If UCase(sProperty) = "DIALDEVICEID" Then
            m_DialDeviceId = CStr(value)
            Dim xEvent As New dbPacket("Device", "Event=DIALDEVICE")
            xEvent.Value("DialDeviceId") = m_DialDeviceId
            RaiseEvent DeviceEvent(xEvent)
            ' Exit Sub keeps DialDeviceId from being passed on to the accounts. It is a setting of
            ' the host only.
            Exit Sub
        End If
        ' Every other property is set on every loaded account, not just the dial account.
        For Each oAccount As IDevice In gAccounts.ToArray
            oAccount.SetProperty(sProperty, value)
        Next
    End Sub

    ''' <summary>
    ''' This is the host's own Id, held here and not derived from any account. It is distinct from
    ''' the value GetProperty("DialDeviceId") returns.
    ''' </summary>
    Public Property Id As String Implements IDevice.Id
        Get
            Return m_Id
        End Get
        Set(ByVal value As String)
            m_Id = value
        End Set
    End Property

    Public Property State As String Implements IDevice.State
        Get
            ' The state read and written here is the dial account's alone. It returns "" when no
            ' account is loaded.
            Dim oAccount As IDevice = Primary()
            If oAccount Is Nothing Then Return ""
            Return oAccount.State
        End Get
        Set(ByVal value As String)
            Dim oAccount As IDevice = Primary()
            If oAccount IsNot Nothing Then oAccount.State = value
        End Set
    End Property

    ''' <summary>
    ''' Held only on the host. Setting it is not passed on to any account.
    ''' </summary>
    Public Property Disabled As Boolean Implements IDevice.Disabled
        Get
            Return m_Disabled
        End Get
        Set(ByVal value As Boolean)
            m_Disabled = value
        End Set
    End Property

    Public ReadOnly Property ConnectionsCount As Integer Implements IDevice.ConnectionsCount
        Get
            ' The implicit return variable ConnectionsCount starts at 0 and adds up every
            ' account's count. This total is what GetConnection(iIndex) and ConnectionIndex walk
            ' through.
            For Each oAccount As IDevice In gAccounts.ToArray
                ConnectionsCount += oAccount.ConnectionsCount
            Next
        End Get
    End Property

    Public ReadOnly Property ActiveConnectionId As String Implements IDevice.ActiveConnectionId
        Get
            Dim sId As String = "*"
            ' Owner resolves "*" against ActiveStates and writes the found id back into sId. When
            ' no account has an active call, the result is "" rather than "*".
            If Owner(sId, ActiveStates) Is Nothing Then Return ""
            Return sId
        End Get
    End Property

    ''' <summary>The 1-based place of the connection among all accounts' connections.</summary>
    Default Public ReadOnly Property ConnectionIndex(ByVal sId As String) As Integer Implements IDevice.ConnectionIndex
        Get
            ' Accounts before the owner add their whole counts. For example, if A has 2
            ' connections and B has 3, B's own index 2 becomes 2 + 2 = 4. When no account holds
            ' sId, the result is 0.
            Dim iBefore As Integer = 0
            For Each oAccount As IDevice In gAccounts.ToArray
                If oAccount.GetConnection(sId) IsNot Nothing Then Return iBefore + oAccount.ConnectionIndex(sId)
                iBefore += oAccount.ConnectionsCount
            Next
            Return 0
        End Get
    End Property
#End Region

#Region "Connections"
    Public Function GetConnection(ByVal ConnectionId As String) As Connection Implements IDevice.GetConnection
        ' An empty State is passed on. How an account treats an empty state list is up to that
        ' account.
        Dim sState As String = ""
        Return GetConnection(ConnectionId, sState)
    End Function

    ''' <summary>The connection ConnectionId (empty or "*": the first in one of the states State lists), with its account's Id as AccountId.</summary>
    Public Function GetConnection(ByRef ConnectionId As String, ByRef State As String) As Connection Implements IDevice.GetConnection
        For Each oAccount As IDevice In gAccounts.ToArray
            ' "*" is mapped to "", and each account gets fresh copies of the Id and the state. A
            ' ByRef change made by an account that found nothing therefore cannot leak into the
            ' next account's search.
            Dim sId As String = IIf(ConnectionId = "*", "", ConnectionId), sState As String = State
            Dim xConnection As Connection = oAccount.GetConnection(sId, sState)
            If xConnection IsNot Nothing Then
                ' AccountId is written into the returned connection so that callers such as
                ' Save("Connection") can route back to the owning account. ConnectionId and State
                ' then report what the owning account resolved.
                xConnection.Value("AccountId") = oAccount.Id
                ConnectionId = sId
                State = sState
                Return xConnection
            End If
        Next
        Return Nothing
    End Function

    Public Function GetConnection(ByRef iIndex As Integer) As Connection Implements IDevice.GetConnection
        ' iIndex is 1-based across all accounts in load order; iLeft counts down through them
        ' while iIndex itself is not changed. For example, with A holding 2 and B holding 3, index
        ' 4 skips A (iLeft becomes 2) and returns B's connection 2. Indexes past the total return
        ' Nothing.
        Dim iLeft As Integer = iIndex
        For Each oAccount As IDevice In gAccounts.ToArray
            If iLeft <= oAccount.ConnectionsCount Then
                Dim xConnection As Connection = oAccount.GetConnection(iLeft)
                If xConnection IsNot Nothing Then xConnection.Value("AccountId") = oAccount.Id
                Return xConnection
            End If
            iLeft -= oAccount.ConnectionsCount
        Next
        Return Nothing
    End Function

    Public Function GetConnectionId(ByVal sState As String) As String Implements IDeviceTelephony.GetConnectionId
        ' The first account implementing IDeviceTelephony that returns a non-empty id wins.
        ' Accounts without that interface are skipped.
        For Each oAccount As IDevice In gAccounts.ToArray
            If TypeOf oAccount Is IDeviceTelephony Then
                Dim sId As String = CType(oAccount, IDeviceTelephony).GetConnectionId(sState)
                If Len(sId) > 0 Then Return sId
            End If
        Next
        Return ""
    End Function

    Public Function Answer(ByVal ConnectionId As String) As dbResult Implements IDevice.Answer
        ' Each command gives "*" its own states to look for. Answer looks only among ringing
        ' calls.
        Return OnConnection(ConnectionId, "Ringing", Function(a, c) a.Answer(c))
    End Function

    Public Function Hangup(ByVal ConnectionId As String) As dbResult Implements IDevice.Hangup
        ' Active calls are preferred. If none exists, "*" hangs up a ringing call instead, which
        ' for a ringing call amounts to rejecting it.
        Return OnConnection(ConnectionId, ActiveStates & ";Ringing", Function(a, c) a.Hangup(c))
    End Function

    Public Function Hold(ByVal ConnectionId As String) As dbResult Implements IDevice.Hold
        Return OnConnection(ConnectionId, ActiveStates, Function(a, c) a.Hold(c))
    End Function

    Public Function Unhold(ByVal ConnectionId As String) As dbResult Implements IDevice.Unhold
        ' When the connection is on hold, "*" finds the held call, which is the one Unhold can act
        ' on.
        Return OnConnection(ConnectionId, "Held,HeldXfer", Function(a, c) a.Unhold(c))
    End Function

    Public Function Deflect(ByVal ConnectionId As String, ByVal Number As String) As dbResult Implements IDevice.Deflect
        Return OnConnection(ConnectionId, "Ringing", Function(a, c) a.Deflect(c, Number))
    End Function

    Public Function SendDTMF(ByVal ConnectionId As String, ByVal DTMF As String) As dbResult Implements IDevice.SendDTMF
        Return OnConnection(ConnectionId, ActiveStates, Function(a, c) a.SendDTMF(c, DTMF))
    End Function

    Public Function TransferBlind(ByVal ConnectionId As String, ByVal Number As String) As dbResult Implements IDevice.TransferBlind
        Return OnConnection(ConnectionId, ActiveStates, Function(a, c) a.TransferBlind(c, Number))
    End Function

    Public Function TransferVM(ByVal ConnectionId As String, ByVal Number As String) As dbResult Implements IDevice.TransferVM
        Return OnConnection(ConnectionId, ActiveStates, Function(a, c) a.TransferVM(c, Number))
    End Function

    Public Function SetupTransfer(ByVal ConnectionId As String, ByVal Number As String) As dbResult Implements IDevice.SetupTransfer
        Return OnConnection(ConnectionId, ActiveStates, Function(a, c) a.SetupTransfer(c, Number))
    End Function

    Public Function TransferCancel(ByVal ConnectionId As String, ByVal ConsultId As String) As dbResult Implements IDevice.TransferCancel
        ' Here "*" resolves to the held original call, while ConsultId is passed through
        ' unchanged. The consultation call is therefore not resolved by the host.
        Return OnConnection(ConnectionId, "Held,HeldXfer", Function(a, c) a.TransferCancel(c, ConsultId))
    End Function

    Public Function TransferComplete(ByVal ConnectionId As String, ByVal ConsultId As String) As dbResult Implements IDevice.TransferComplete
        Return OnConnection(ConnectionId, "Held,HeldXfer", Function(a, c) a.TransferComplete(c, ConsultId))
    End Function

    Public Function SetupConference(ByVal ConnectionId As String, ByVal Number As String) As dbResult Implements IDevice.SetupConference
        Return OnConnection(ConnectionId, ActiveStates, Function(a, c) a.SetupConference(c, Number))
    End Function

    Public Function ConferenceComplete(ByVal ConnectionId As String, ByVal ConsultId As String) As dbResult Implements IDevice.ConferenceComplete
        Return OnConnection(ConnectionId, "Held,HeldXfer", Function(a, c) a.ConferenceComplete(c, ConsultId))
    End Function

    Public Function RecordStart(ByVal ConnectionId As String, ByVal Filename As String) As dbResult Implements IDevice.RecordStart
        Return OnConnection(ConnectionId, ActiveStates, Function(a, c) a.RecordStart(c, Filename))
    End Function

    Public Function RecordStop(ByVal ConnectionId As String) As dbResult Implements IDevice.RecordStop
        Return OnConnection(ConnectionId, ActiveStates, Function(a, c) a.RecordStop(c))
    End Function

    Public Function RecordSuspend(ByVal ConnectionId As String) As dbResult Implements IDevice.RecordSuspend
        Return OnConnection(ConnectionId, ActiveStates, Function(a, c) a.RecordSuspend(c))
    End Function

    Public Function RecordResume(ByVal ConnectionId As String) As dbResult Implements IDevice.RecordResume
        Return OnConnection(ConnectionId, ActiveStates, Function(a, c) a.RecordResume(c))
    End Function

    Public Function BeginVideo(ByVal ConnectionId As String) As dbResult Implements IDeviceVideo.BeginVideo
        ' An owner is found first. If the owning account has no video interface, the command fails
        ' with COMMANDNOTSUPPORTED instead of being tried on another account.
        Return OnConnection(ConnectionId, ActiveStates, Function(a, c) If(TypeOf a Is IDeviceVideo, CType(a, IDeviceVideo).BeginVideo(c), New dbResult("FAILURE", "COMMANDNOTSUPPORTED")))
    End Function

    Public Function EndVideo(ByVal ConnectionId As String) As dbResult Implements IDeviceVideo.EndVideo
        Return OnConnection(ConnectionId, ActiveStates, Function(a, c) If(TypeOf a Is IDeviceVideo, CType(a, IDeviceVideo).EndVideo(c), New dbResult("FAILURE", "COMMANDNOTSUPPORTED")))
    End Function

    Public Function GetConnectionValue(ByVal ConnId As String, ByVal sValueName As String) As String Implements IDeviceAll.GetConnectionValue
        ' ConnId is ByVal here, but Owner updates this local copy, so a "*" reaches the account as
        ' the real id. An owner that is not an IDeviceAll gives "".
        Dim oAccount As IDeviceAll = TryCast(Owner(ConnId, ActiveStates), IDeviceAll)
        If oAccount Is Nothing Then Return ""
        Return oAccount.GetConnectionValue(ConnId, sValueName)
    End Function

    Public Sub SetConnectionValue(ByVal ConnId As String, ByVal sValueName As String, ByVal sValue As String) Implements IDeviceAll.SetConnectionValue
        ' Like GetConnectionValue: if the owner is not an IDeviceAll, the value is silently
        ' dropped.
        Dim oAccount As IDeviceAll = TryCast(Owner(ConnId, ActiveStates), IDeviceAll)
        If oAccount IsNot Nothing Then oAccount.SetConnectionValue(ConnId, sValueName, sValue)
    End Sub
#End Region

#Region "Dial account"
    Public Function Configure(ByVal Config As dbPacket) As dbResult Implements IDevice.Configure
        ' Configuration, calls, pickups, features and agent commands always go to the dial
        ' account, whichever account holds the current call.
        Return Forward(Of IDevice)(Function(a) a.Configure(Config))
    End Function

    Public Function MakeCall(ByVal sNumber As String, Optional ByVal sCustom As String = "") As dbResult Implements IDevice.MakeCall
        Return Forward(Of IDevice)(Function(a) a.MakeCall(sNumber, sCustom))
    End Function

    Public Function Pickup(ByVal sNumber As String) As dbResult Implements IDevice.Pickup
        Return Forward(Of IDevice)(Function(a) a.Pickup(sNumber))
    End Function

    Public Function Feature(ByVal sCode As String, ByVal sState As String) As dbResult Implements IDevice.Feature
        Return Forward(Of IDevice)(Function(a) a.Feature(sCode, sState))
    End Function

    Public Function AgentLogin(ByVal sAgent As String, ByVal sGroup As String, ByVal sPassword As String) As dbResult Implements IDevice.AgentLogin
        Return Forward(Of IDevice)(Function(a) a.AgentLogin(sAgent, sGroup, sPassword))
    End Function

    Public Function AgentLogout(ByVal sAgent As String, ByVal sGroup As String) As dbResult Implements IDevice.AgentLogout
        Return Forward(Of IDevice)(Function(a) a.AgentLogout(sAgent, sGroup))
    End Function

    Public Function AgentChangeState(ByVal sAgent As String, ByVal sState As String) As dbResult Implements IDevice.AgentChangeState
        Return Forward(Of IDevice)(Function(a) a.AgentChangeState(sAgent, sState))
    End Function

    ''' <summary>"Contact(ConnectionId=5,Destination=201)" goes to the account holding ConnectionId (without one, the dial account).</summary>
    Public Function ConnectionCommand(ByVal sCommand As String, ByVal sDestination As String) As dbResult Implements IDevice.ConnectionCommand
        ' Takes the text after the first "(" and removes every ")". For example,
        ' "Contact(ConnectionId=5,Destination=201)" gives "ConnectionId=5,Destination=201".
        ' Without any "(", Mid starts past the end and gives "", so Owner falls back to the dial
        ' account.
        Dim sArgs As String = Replace(Mid(sCommand, InStr(sCommand & "(", "(") + 1), ")", "")
        ' Only the choice of account uses the resolved id. The account still receives the original
        ' sCommand, so a "*" written inside it is left for the account to interpret.
        Return OnConnection(New dbPacket("Param", sArgs).Value("ConnectionId"), ActiveStates, Function(a, c) a.ConnectionCommand(sCommand, sDestination))
    End Function

    Public Function GetActions(ByVal oEntity As dbPacket, ByVal sEntityType As String) As dbPacket Implements IDevice.GetActions
        ' With no accounts loaded, there are no actions to offer and the result is Nothing.
        Dim oAccount As IDevice = Primary()
        If oAccount Is Nothing Then Return Nothing
        Return oAccount.GetActions(oEntity, sEntityType)
    End Function

    Public Function ValidateDestination(ByVal sDestination As String, ByVal bStyleOnly As Boolean) As ValidationResult Implements IDevice.ValidateDestination
        Dim oAccount As IDevice = Primary()
        ' With no accounts loaded, every destination is rejected as Invalid.
        If oAccount Is Nothing Then Return ValidationResult.Invalid
        Return oAccount.ValidateDestination(sDestination, bStyleOnly)
    End Function

    Public Function Search(ByVal sType As String, ByVal Filter As dbPacket) As dbResult Implements UCClientUI.IList.Search
        Return Forward(Of IDevice)(Function(a) a.Search(sType, Filter))
    End Function

    Public Function Delete(ByVal sType As String, ByVal sEntityId As String) As dbResult Implements UCClientUI.IList.Delete
        Return Forward(Of IDevice)(Function(a) a.Delete(sType, sEntityId))
    End Function

    ''' <summary>A "Connection" goes to the account sEntityId names (the connection's AccountId).</summary>
    Public Function Save(ByVal sType As String, ByVal sEntityId As String, ByVal xValues As dbPacket) As dbResult Implements UCClientUI.IEdit.Save
        If UCase(sType) = "CONNECTION" Then
            ' For connections, sEntityId is an account Id (the AccountId that GetConnection
            ' stamps), not a connection id. There is no fallback to the dial account, so an
            ' unknown Id gives NOENTITY.
            Dim oAccount As IDevice = GetDevice(sEntityId)
            If oAccount Is Nothing Then Return New dbResult("FAILURE", "NOENTITY")
            Return oAccount.Save(sType, sEntityId, xValues)
        End If
        Return Forward(Of IDevice)(Function(a) a.Save(sType, sEntityId, xValues))
    End Function

    Public Function GetCalls(ByVal Filter As dbPacket, ByVal iMaxRows As Integer, ByVal iPageNo As Integer) As dbResult Implements IDeviceTelephony.GetCalls
        Return Forward(Of IDeviceTelephony)(Function(a) a.GetCalls(Filter, iMaxRows, iPageNo))
    End Function

    Public Function GetContactData(ByVal sType As String, ByVal sId As String) As dbResult Implements IDeviceTelephony.GetContactData
        Return Forward(Of IDeviceTelephony)(Function(a) a.GetContactData(sType, sId))
    End Function

    Public Function SendMessage(ByVal Destination As String, ByVal Packet As dbPacket) As dbResult Implements IDeviceMessaging.SendMessage
        Return Forward(Of IDeviceMessaging)(Function(a) a.SendMessage(Destination, Packet))
    End Function

    Public Function GetPeer(ByVal sId As String) As dbPacket Implements IDevicePeers.GetPeer
        ' Peers are read from the dial account only. Nothing is returned when that account has no
        ' peer interface.
        Dim oAccount As IDevicePeers = TryCast(Primary(), IDevicePeers)
        If oAccount Is Nothing Then Return Nothing
        Return oAccount.GetPeer(sId)
    End Function

    Public Function GetPeers(ByVal Filter As dbPacket) As dbPacket Implements IDevicePeers.GetPeers
        Dim oAccount As IDevicePeers = TryCast(Primary(), IDevicePeers)
        If oAccount Is Nothing Then Return Nothing
        Return oAccount.GetPeers(Filter)
    End Function

    Public Function GetPeers() As dbPacket Implements IDeviceAll.GetPeers
        ' This parameterless overload belongs to IDeviceAll and is separate from
        ' IDevicePeers.GetPeers(Filter). It also asks the dial account only.
        Dim oAccount As IDeviceAll = TryCast(Primary(), IDeviceAll)
        If oAccount Is Nothing Then Return Nothing
        Return oAccount.GetPeers()
    End Function

    Public Function AcceptPeer(ByVal sShortName As String, ByVal bAccept As Boolean) As dbResult Implements IDeviceAll.AcceptPeer
        Return Forward(Of IDeviceAll)(Function(a) a.AcceptPeer(sShortName, bAccept))
    End Function

    Public Function RequestPeer(ByVal sShortName As String, ByVal sMessage As String) As dbResult Implements IDeviceAll.RequestPeer
        Return Forward(Of IDeviceAll)(Function(a) a.RequestPeer(sShortName, sMessage))
    End Function

    Public Function MonitorPeer(ByVal sId As String) As dbResult Implements IDeviceAll.MonitorPeer
        Return Forward(Of IDeviceAll)(Function(a) a.MonitorPeer(sId))
    End Function

    Public Function UnmonitorPeer(ByVal sId As String) As dbResult Implements IDeviceAll.UnmonitorPeer
        Return Forward(Of IDeviceAll)(Function(a) a.UnmonitorPeer(sId))
    End Function

    Public Function CacheRecord() As dbResult Implements IDeviceAll.CacheRecord
        Return Forward(Of IDeviceAll)(Function(a) a.CacheRecord())
    End Function

    Public Function CacheStart(ByVal sType As String) As dbResult Implements IDeviceAll.CacheStart
        Return Forward(Of IDeviceAll)(Function(a) a.CacheStart(sType))
    End Function

    Public Function CacheStop() As dbResult Implements IDeviceAll.CacheStop
        Return Forward(Of IDeviceAll)(Function(a) a.CacheStop())
    End Function

    Public Function DoAction(ByVal sAction As String, ByVal sContactId As String) As dbResult Implements IDeviceAll.DoAction
        Return Forward(Of IDeviceAll)(Function(a) a.DoAction(sAction, sContactId))
    End Function

    Public Function DoAction(ByVal sAction As String, ByVal sContactId As String, ByVal xValues As dbPacket) As dbResult Implements IDeviceAll.DoAction
        Return Forward(Of IDeviceAll)(Function(a) a.DoAction(sAction, sContactId, xValues))
    End Function

    Public Function GetMessages(ByVal Filter As dbPacket, ByVal iMaxRows As Integer, ByVal iPageNo As Integer) As dbResult Implements IDeviceAll.GetMessages
        Return Forward(Of IDeviceAll)(Function(a) a.GetMessages(Filter, iMaxRows, iPageNo))
    End Function

    ''' <summary>The first page.</summary>
    Public Function GetMessages(ByVal Filter As dbPacket, ByVal iMaxRows As Integer) As dbResult
        ' Page numbers start at 1.
        Return GetMessages(Filter, iMaxRows, 1)
    End Function

    Public Function GetThreads(ByVal Filter As dbPacket, ByVal iMaxRows As Integer, ByVal iPageNo As Integer) As dbResult Implements IDeviceAll.GetThreads
        Return Forward(Of IDeviceAll)(Function(a) a.GetThreads(Filter, iMaxRows, iPageNo))
    End Function

    Public Function SetRead(ByVal sEntityType As String, ByVal sMessageId As String, ByVal bRead As Boolean) As dbResult Implements IDeviceAll.SetRead
        Return Forward(Of IDeviceAll)(Function(a) a.SetRead(sEntityType, sMessageId, bRead))
    End Function

    Public Function GetPicture(ByVal sPicture As String) As System.Drawing.Image Implements IDeviceAll.GetPicture
        ' Returns Nothing when there is no dial account or when the dial account is not an
        ' IDeviceAll.
        Dim oAccount As IDeviceAll = TryCast(Primary(), IDeviceAll)
        If oAccount Is Nothing Then Return Nothing
        Return oAccount.GetPicture(sPicture)
    End Function

    ''' <summary>A picture of sId (a contact, a call): the accounts' own GetPicture(sPicture, sId), called late-bound.</summary>
    Public Function GetPicture(ByVal sPicture As String, ByVal sId As String) As System.Drawing.Image
        Dim oAccount As Object = Primary()
        If oAccount Is Nothing Then Return Nothing
        Try
            ' Calling through Object is resolved at run time, so an account type with a
            ' two-argument GetPicture is used without any interface declaring it. A missing member
            ' raises MissingMemberException, which falls back to the one-argument form. Other
            ' exceptions reach the caller.
            Return oAccount.GetPicture(sPicture, sId)
        Catch ex As MissingMemberException
            Return GetPicture(sPicture)
        End Try
    End Function
#End Region

End Class
