Imports UCClient
Imports UCClient.Interfaces

''' <summary>A device plug-in built for these tests: it keeps connections (id → state) and logs what reaches it.</summary>
Public Class FakeAccount
    Implements IDeviceAll

    ''' <summary>
    ''' Keys are connection ids and values their states. The order of the keys sets the 1-based
    ''' ConnectionIndex numbering and the order in which GetConnection scans.
    ''' </summary>
    Public Conns As New Dictionary(Of String, String)
    ''' <summary>
    ''' Each call routed into this plug-in appends a string, mostly its first argument. The tests
    ''' read Log.Last to see which account got a command and which connection or number it carried.
    ''' </summary>
    Public Log As New List(Of String)
    Public Event DeviceEvent(Packet As dbPacket) Implements IDevice.DeviceEvent
    Public Event PendingEvent(Result As dbResult) Implements IDevice.PendingEvent
    Public Event PeerEvent(Packet As dbPacket) Implements IDevicePeers.PeerEvent
    Public Event VideoEvent(Packet As dbPacket) Implements IDeviceVideo.VideoEvent
    Public Property Id As String Implements IDevice.Id
    Public Property State As String Implements IDevice.State
    Public Property Disabled As Boolean Implements IDevice.Disabled
    ''' <summary>
    ''' Lets a test raise DeviceEvent as if the account had reported something, to check whether the
    ''' host passes it on to its own listeners.
    ''' </summary>
    Public Sub Fire(p As dbPacket)
        RaiseEvent DeviceEvent(p)
    End Sub
    ''' <summary>
    ''' Every command method ends here, so each one records its text and reports success whatever
    ''' the input.
    ''' </summary>
    Private Function Done(s As String) As dbResult
        Log.Add(s) : Return New dbResult("SUCCESS")
    End Function
    ''' <summary>
    ''' Serves both Initialize and Configure: it takes Id from the config packet and logs "Init".
    ''' That is why "Init" is the first Log entry after the host loads the account.
    ''' </summary>
    Public Function Init(c As dbPacket) As dbResult Implements IDevice.Initialize, IDevice.Configure
        Id = c.Value("Id") : Return Done("Init")
    End Function
    ''' <summary>
    ''' One method implements every single-argument command. For connection commands it logs the id
    ''' it receives, which shows which connection the host resolved "*" to.
    ''' </summary>
    Public Function On1(c As String) As dbResult Implements IDevice.Answer, IDevice.Hangup, IDevice.Hold, IDevice.Unhold, IDevice.Pickup, IDevice.RecordStop, IDevice.RecordSuspend, IDevice.RecordResume, IDeviceVideo.BeginVideo, IDeviceVideo.EndVideo, IDeviceAll.MonitorPeer, IDeviceAll.UnmonitorPeer, IDeviceAll.CacheStart
        Return Done(c)
    End Function
    ''' <summary>
    ''' Two-argument commands log both values joined by a space. For example,
    ''' ConnectionCommand("Pickup()", "204") logs "Pickup() 204".
    ''' </summary>
    Public Function On2(c As String, n As String) As dbResult Implements IDevice.Feature, IDevice.AgentLogout, IDevice.AgentChangeState, IDevice.Deflect, IDevice.SendDTMF, IDevice.ConnectionCommand, IDevice.TransferBlind, IDevice.TransferVM, IDevice.SetupTransfer, IDevice.TransferCancel, IDevice.TransferComplete, IDevice.SetupConference, IDevice.ConferenceComplete, IDevice.RecordStart, UCClientUI.IList.Delete, IDeviceTelephony.GetContactData, IDeviceAll.RequestPeer, IDeviceAll.DoAction
        Return Done(c & " " & n)
    End Function
    ''' <summary>
    ''' Logs only the number; the optional second argument is ignored.
    ''' </summary>
    Public Function MakeCall(n As String, Optional c As String = "") As dbResult Implements IDevice.MakeCall
        Return Done("MakeCall " & n)
    End Function
    Public Function On0() As dbResult Implements IDevice.Load, IDevice.Unload, IDeviceAll.CacheRecord, IDeviceAll.CacheStop
        Return Done("")
    End Function
    Public Function On3(a As String, b As String, c As String) As dbResult Implements IDevice.AgentLogin
        Return Done(a)
    End Function
    ''' <summary>
    ''' Logs type, id and the packet's Custom value. Save("Connection", "A2", Custom=abc) therefore
    ''' logs "Connection A2 abc".
    ''' </summary>
    Public Function OnP(t As String, i As String, v As dbPacket) As dbResult Implements UCClientUI.IEdit.Save, IDeviceAll.DoAction
        Return Done(t & " " & i & " " & v.Value("Custom"))
    End Function
    Public Function OnF(t As String, f As dbPacket) As dbResult Implements UCClientUI.IList.Search, IDeviceMessaging.SendMessage
        Return Done(t)
    End Function
    Public Function OnL(f As dbPacket, m As Integer, p As Integer) As dbResult Implements IDeviceTelephony.GetCalls, IDeviceAll.GetMessages, IDeviceAll.GetThreads
        Return Done("List")
    End Function
    Public Function OnB(s As String, b As Boolean) As dbResult Implements IDeviceAll.AcceptPeer
        Return Done(s)
    End Function
    Public Function SetRead(t As String, i As String, b As Boolean) As dbResult Implements IDeviceAll.SetRead
        Return Done(i)
    End Function
    ''' <summary>
    ''' Echoes the property name back as its value.
    ''' </summary>
    Public Function GetProperty(s As String) As Object Implements IComponent.GetProperty
        Return s
    End Function
    ''' <summary>
    ''' Records only the property name, not the value, so a test can see which property a caller
    ''' set.
    ''' </summary>
    Public Sub SetProperty(s As String, v As Object) Implements IComponent.SetProperty
        Log.Add(s)
    End Sub
    Public ReadOnly Property ConnectionsCount As Integer Implements IDevice.ConnectionsCount
        Get
            Return Conns.Count
        End Get
    End Property
    Public ReadOnly Property ActiveConnectionId As String Implements IDevice.ActiveConnectionId
    Default Public ReadOnly Property ConnectionIndex(s As String) As Integer Implements IDevice.ConnectionIndex
        Get
            ' 1-based position of s among the keys; an unknown id gives IndexOf -1 + 1 = 0. With
            ' keys 7, 8, 9, "8" gives 2.
            Return Conns.Keys.ToList.IndexOf(s) + 1
        End Get
    End Property
    ''' <summary>As the plug-ins do: an empty id finds the first connection in one of the states (any, when none is given).</summary>
    Public Function GetConnection(ByRef c As String, ByRef s As String) As Connection Implements IDevice.GetConnection
        For Each k In Conns.Keys
            ' A non-empty c matches only that key. An empty c takes the first key whose state is
            ' in the comma list s, or any key when s is empty. Wrapping both sides in commas
            ' forces whole-item matches: state "Held" against s "Connected,Held" searches ",Held,"
            ' in ",Connected,Held,".
            If k = c OrElse (c = "" AndAlso (s = "" OrElse InStr("," & s & ",", "," & Conns(k) & ",") > 0)) Then
                ' The caller gets back, through the ByRef parameters, the id that was found and
                ' that connection's actual state.
                c = k : s = Conns(k)
                Return New Connection(New dbPacket("Connection", "Id=" & k & ",State=" & s))
            End If
        Next
        ' Reached when a named id is absent or no connection is in one of the wanted states.
        Return Nothing
    End Function
    Public Function GetConnection(c As String) As Connection Implements IDevice.GetConnection
        Return GetConnection(c, "")
    End Function
    Public Function GetConnection(ByRef i As Integer) As Connection Implements IDevice.GetConnection
        ' i is 1-based, so i = 1 is the first key; 0 or a value past Count makes ElementAt throw.
        Return GetConnection(Conns.Keys.ElementAt(i - 1))
    End Function
    Public Function GetConnectionId(s As String) As String Implements IDeviceTelephony.GetConnectionId
        Return ""
    End Function
    Public Function GetActions(e As dbPacket, t As String) As dbPacket Implements IDevice.GetActions
        Return Nothing
    End Function
    Public Function ValidateDestination(d As String, b As Boolean) As ValidationResult Implements IDevice.ValidateDestination
        Return ValidationResult.Valid
    End Function
    Public Function GetPeer(s As String) As dbPacket Implements IDevicePeers.GetPeer
        Return Nothing
    End Function
    Public Function GetPeers(f As dbPacket) As dbPacket Implements IDevicePeers.GetPeers
        Return Nothing
    End Function
    Public Function GetPeers() As dbPacket Implements IDeviceAll.GetPeers
        Return Nothing
    End Function
    Public Function GetConnectionValue(c As String, n As String) As String Implements IDeviceAll.GetConnectionValue
        Return ""
    End Function
    Public Sub SetConnectionValue(c As String, n As String, v As String) Implements IDeviceAll.SetConnectionValue
    End Sub
    Public Function GetPicture(s As String) As System.Drawing.Image Implements IDeviceAll.GetPicture
        Return Nothing
    End Function
End Class

Public Class UCClientDeviceTests

    ''' <summary>
    ''' Only the file name of the test assembly, given as the Dll value for the loader to open.
    ''' </summary>
    Private ReadOnly m_Dll As String = IO.Path.GetFileName(GetType(FakeAccount).Assembly.Location)

    ''' <summary>A host with accounts A1 and A2 loaded from this test assembly by the loader.</summary>
    Private Function NewHost() As UCClient.Device
        ' A1 is appended before A2. The routing test relies on that order because calls without a
        ' connection go to A1 by default.
        Dim xConfig As New dbPacket("Accounts")
        For Each sId In {"A1", "A2"}
            xConfig.Append(New dbPacket("Account", "Id=" & sId & ",Class=Client.Tests.FakeAccount,Dll=" & m_Dll))
        Next
        Dim host As New UCClient.Device
        ' Asserted here so that a failed load shows up at its cause rather than as a later null
        ' account.
        Assert.True(host.Initialize(xConfig).Success)
        Return host
    End Function

    <Fact>
    Public Sub LoaderCreatesTheClassFromItsDll()
        ' The loader is expected to return an instance for a known class, and Nothing, not an
        ' exception, for an unknown class or a missing DLL.
        Assert.IsType(Of FakeAccount)(AccountManagementGlobal.CreateDevice(m_Dll, "Client.Tests.FakeAccount"))
        Assert.Null(AccountManagementGlobal.CreateDevice(m_Dll, "Client.Tests.NoSuchDevice"))
        Assert.Null(AccountManagementGlobal.CreateDevice("NoSuch.dll", "Client.Tests.FakeAccount"))

        Dim host As UCClient.Device = NewHost()
        Try
            Dim a2 As FakeAccount = AccountManagementGlobal.GetDevice("A2")
            Assert.Equal("Init", a2.Log(0))
            ' Filtering by interface name counts both FakeAccounts as telephony accounts and
            ' yields none for IEquipment.
            Assert.Equal(2, New AccountManagement("IDeviceTelephony").Cast(Of IDeviceTelephony).Count)
            Assert.Empty(New AccountManagement("IEquipment"))
            Assert.True(host.Load().Success)
        Finally
            ' Unload runs in Finally so that accounts registered globally do not leak into other
            ' tests when an assertion fails.
            host.Unload()
        End Try
        ' After Unload the global registry no longer knows the account.
        Assert.Null(AccountManagementGlobal.GetDevice("A2"))
    End Sub

    <Fact>
    Public Sub StarIsTheActiveConnectionOfWhicheverAccountHoldsIt()
        Dim host As UCClient.Device = NewHost()
        Try
            Dim a1 As FakeAccount = AccountManagementGlobal.GetDevice("A1")
            Dim a2 As FakeAccount = AccountManagementGlobal.GetDevice("A2")
            ' Only A2 holds connections, so every "*" below has to resolve inside A2.
            a2.Conns.Add("7", "Ringing") : a2.Conns.Add("8", "Connected") : a2.Conns.Add("9", "Held")

            ' Answer picks the Ringing connection 7.
            host.Answer("*") : Assert.Equal("7", a2.Log.Last)
            host.Hangup("*") : Assert.Equal("8", a2.Log.Last) ' the call in progress before the ringing one
            host.Hold("*") : Assert.Equal("8", a2.Log.Last)
            ' Unhold picks the Held connection 9.
            host.Unhold("*") : Assert.Equal("9", a2.Log.Last)
            a2.Conns.Remove("7")
            ' With no ringing connection left, Answer("*") fails with NOENTITY instead of reaching
            ' an account.
            Assert.Equal("NOENTITY", host.Answer("*").ErrorCode)
            ' A connection command goes to the account holding its ConnectionId, one without to the dial account.
            host.ConnectionCommand("Contact(ConnectionId=9,Destination=303)", "303")
            ' Connection 9 belongs to A2, so A2 receives the command and number unchanged.
            Assert.Equal("Contact(ConnectionId=9,Destination=303) 303", a2.Log.Last)
            host.ConnectionCommand("Pickup()", "204")
            ' With no ConnectionId, the command goes to the dial account, which is A1 by default.
            Assert.Equal("Pickup() 204", a1.Log.Last)

            ' The programs' SETDATA: the active call's id and account, then Save to that account.
            Dim sId As String = ""
            ' The empty id and the state list ask for the first connection in any of these states;
            ' 8 is the only Connected one.
            Dim xConnection As Connection = host.GetConnection(sId, "Connected,Conferenced,Dialing,Network,Ringback")
            Assert.Equal("8", sId)
            ' The host's connection carries the AccountId of the account that owns it, and Save
            ' uses that id to address the account.
            Assert.Equal("A2", xConnection.Value("AccountId"))
            host.Save("Connection", xConnection.Value("AccountId"), New dbPacket("Values", "Custom=abc"))
            Assert.Equal("Connection A2 abc", a2.Log.Last)

            ' Calls without a connection go to the dial account: the first, or the one DialDeviceId names.
            host.MakeCall("201")
            Assert.Equal("MakeCall 201", a1.Log.Last)
            ' Setting DialDeviceId redirects later MakeCall requests to that account.
            host.SetProperty("DialDeviceId", "A2")
            host.MakeCall("202")
            Assert.Equal("MakeCall 202", a2.Log.Last)
        Finally
            host.Unload()
        End Try
    End Sub

    <Fact>
    Public Sub AccountEventsReachTheProgramThroughTheHost()
        Dim host As UCClient.Device = NewHost()
        Dim a2 As FakeAccount = AccountManagementGlobal.GetDevice("A2")
        Dim seen As New List(Of String)
        ' Joins Event and DialDeviceId. Ordinary events give just the event name, and the
        ' dial-device notice gives "DIALDEVICEA1".
        AddHandler host.DeviceEvent, Sub(p As dbPacket) seen.Add(p.Value("Event") & p.Value("DialDeviceId"))
        Try
            a2.Fire(New dbPacket("Device", "Event=CONNECTIONUPDATE"))
            ' Changing DialDeviceId is expected to raise a DIALDEVICE event that carries the new
            ' id.
            host.SetProperty("DialDeviceId", "A1")
            Assert.Equal({"CONNECTIONUPDATE", "DIALDEVICEA1"}, seen.ToArray)
        Finally
            host.Unload()
        End Try
        a2.Fire(New dbPacket("Device", "Event=AFTERUNLOAD"))
        ' After Unload, events from the account no longer reach the host's listeners.
        Assert.Equal(2, seen.Count)
    End Sub

End Class
