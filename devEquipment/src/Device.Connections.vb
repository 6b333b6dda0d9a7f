Imports System.Web
Imports UCClient
Imports UCClient.Interfaces
Imports UCClientUi

Partial Public Class Device
  Implements IDeviceAll, IDevice

#Region "Private member variables"
  Public Event VideoEvent As IDeviceVideo.VideoEventEventHandler Implements IDeviceVideo.VideoEvent

#End Region

#Region "Declarations"


#End Region

#Region "Constructor"

#End Region

#Region "Enumerations"

#End Region

#Region "Events"

#Region "Delegates"

#End Region

#End Region

#Region "Implemented Device Properties"


#End Region

#Region "Device Event Sub"
#End Region

  Private Sub SetEquipConnected(ByVal bConnect As Boolean)
    On Error GoTo Failed

    'Leave the function if there is no change to the connection
    '-------------------------------------------------------------------------
    If m_Connected = bConnect Then Exit Sub
    m_Connected = bConnect

    Exit Sub
Failed:
    DealError(Err.Description & "  @  dev.SetEquipConnected")
    Resume Next
  End Sub


#Region "References properties"

#End Region

#Region "Common properties and methods"

  'Has this device been disabled from Campaign View? (turn this off so that we can call an MDN on the diverted number)

  'Does this device handle multiple connections (added from Campaign View clicking on Phone number-to internal/external transfer) - for managing whether to remove connection listing on hangup 

  'Management of connection information


#End Region

#Region "Connection details"

  Public ReadOnly Property ActiveConnectionId As String Implements IDevice.ActiveConnectionId
    Get
      Return m_ActiveConnectionId
    End Get
  End Property
  Public ReadOnly Property RingingConnectionId As String
    Get
      Return m_RingingConnectionId
    End Get
  End Property
  Public ReadOnly Property HeldConnectionId As String
    Get
      Return m_HeldConnectionId
    End Get
  End Property
  Public ReadOnly Property ConnectedConnectionId As String
    Get
      Return m_ConnectedConnectionId
    End Get
  End Property

  ''' <summary>
  ''' The id is passed ByVal here, so the caller never sees the rewrite done by the ByRef overload.
  ''' </summary>
  Public Function GetConnection(ByVal ConnectionId As String) As Connection Implements IDevice.GetConnection
    Return GetConnection(ConnectionId, "")
  End Function

  Public Function GetConnection(ByRef ConnectionId As String, ByRef State As String) As Connection Implements IDevice.GetConnection
    On Error GoTo Failed

    ' "*" is treated like an empty id, meaning match by state instead of by id.
    If ConnectionId = "*" Then ConnectionId = ""

    Dim Conn As Connection

    SyncLock m_ConnectionsLock
      For Each Conn In Connections
        If Conn IsNot Nothing AndAlso Len(Conn.Id) > 0 Then
          If Conn.Id = ConnectionId AndAlso (InStr(State & ",", Conn.Value("State", Nothing) & ",", CompareMethod.Text) Or Len(State) = 0) Then
            ' Both ByRef arguments are overwritten with the found id and state, so callers can see
            ' which connection matched.
            ConnectionId = Conn.Id
            State = Conn.Value("State", Nothing)
            Dim xConnP As dbPacket = Conn.Clone("")
            AddCallActions(xConnP)
            ' Callers get a new Connection built from the cloned packet with call actions added,
            ' not the stored entry.
            Return New Connection(xConnP)
          ElseIf Len(ConnectionId) = 0 AndAlso (InStr(State & ",", Conn.Value("State", Nothing) & ",", CompareMethod.Text) Or Len(State) = 0) Then
            ConnectionId = Conn.Id
            State = Conn.Value("State", Nothing)
            Dim xConnP As dbPacket = Conn.Clone("")
            AddCallActions(xConnP)
            Return New Connection(xConnP)
          End If
        End If
      Next
    End SyncLock
    ' Nothing means no match, including when the array holds only empty slots.
    Return Nothing
    Exit Function
Failed:
    DealError(Err.Description & " @ GetConnection")
    Resume Next
  End Function

  Friend Function InitializeBase(ByVal Config As dbPacket) As dbResult
    On Error GoTo Failed
    ' An equal configuration returns early and leaves m_ConfigChanged as it was.
    If Not m_Config Is Nothing AndAlso m_Config.Equals(Config) Then Return New dbResult("SUCCESS")
    m_Config = Config
    m_ConfigChanged = True
    ' A missing or invalid packet is replaced by an empty "Configuration" packet, so the lines
    ' below never read from Nothing.
    If m_Config Is Nothing OrElse Not m_Config.Valid Then m_Config = New dbPacket("Configuration")

    ' Without an "Id" value, a new GUID becomes the device id, so every new configuration that
    ' lacks an Id gives the device a different id.
    m_Id = m_Config.Value("Id", GetGuid(False))
    AppendLog("Initializing", "")

    Return New dbResult("SUCCESS")
    Exit Function
Failed:
    DealError(Err.Description & " @ InitializeBase")
    Resume Next
  End Function

  ''' <summary>
  ''' iIndex is 1-based and counts only slots with an id, the same numbering ConnectionIndex
  ''' returns. 0 or a value past the count returns Nothing.
  ''' </summary>
  Public Function GetConnection(ByRef iIndex As Integer) As Connection Implements IDevice.GetConnection
    On Error GoTo Failed

    Dim Conn As Connection
    Dim iInd As Integer
    For Each Conn In Connections
      If Conn IsNot Nothing AndAlso Len(Conn.Id) > 0 Then
        iInd += 1
        If iInd = iIndex Then
          Dim xConnP As dbPacket = Conn.Clone("")
          AddCallActions(xConnP)
          Return New Connection(xConnP)
        End If
      End If
    Next
    Return Nothing
    Exit Function
Failed:
    DealError(Err.Description & " @ GetConnection (Index)")
    Resume Next
  End Function

  ''' <summary>
  ''' Null slots and slots with an empty id are not counted.
  ''' </summary>
  Public ReadOnly Property ConnectionsCount As Integer Implements IDevice.ConnectionsCount
    Get
      On Error GoTo Failed

      Dim Ind As Integer = 0
      Dim Conn As Connection

      SyncLock m_ConnectionsLock
        For Each Conn In Connections
          If Conn IsNot Nothing AndAlso Len(Conn.Id) > 0 Then Ind += 1
        Next
      End SyncLock
      Return Ind
      Exit Property
Failed:
      DealError(Err.Description & " @ ConnectionsCount")
      Resume Next
    End Get
  End Property

  ''' <summary>
  ''' This returns the 1-based position used by GetConnection(Integer), or 0 when sId is not found.
  ''' </summary>
  Default Public ReadOnly Property ConnectionIndex(ByVal sId As String) As Integer Implements IDevice.ConnectionIndex
    Get
      On Error GoTo Failed

      Dim Ind As Integer = 0
      Dim Conn As Connection

      SyncLock m_ConnectionsLock
        For Each Conn In Connections
          If Conn Is Nothing Then Continue For
          If Len(Conn.Id) > 0 Then
            Ind += 1
            If Conn.Id = sId Then Return Ind
          End If
        Next
      End SyncLock
      Return 0
      Exit Property
Failed:
      DealError(Err.Description & " @ ConnectionIndex")
      Resume Next
    End Get
  End Property
#End Region

#Region "Device Properties and Methods"

  Public Function TransferVM(ByVal ConnectionId As String, ByVal Number As String) As dbResult Implements IDevice.TransferVM
    'Transfer caller voicemail to another participant
    Return New dbResult("FAILURE", "COMMANDNOTSUPPORTED")
  End Function

  Public Function DoAction1Custom(ByVal sAction As String, ByVal sContactId As String, ByVal xValues As dbPacket) As dbResult
    'Callback for Application-specific changes
    On Error GoTo Failed
    Return New dbResult("FAILURE", "COMMANDNOTSUPPORTED")

    Exit Function
Failed:
    m_Error = Err.Description
    AppendLog("Error: " & sAction & "-" & m_Error, "")
    Resume Next
  End Function
#End Region

#Region "Video"
  Public Function BeginVideo(ByVal ConnectionId As String) As dbResult Implements IDeviceVideo.BeginVideo
    Return New dbResult("FAILURE", "COMMANDNOTSUPPORTED")
  End Function
  Public Function EndVideo(ByVal ConnectionId As String) As dbResult Implements IDeviceVideo.EndVideo
    Return New dbResult("FAILURE", "COMMANDNOTSUPPORTED")
  End Function
#End Region

#Region "Email"

  Public Function GetMessages(ByVal Filter As dbPacket, ByVal iMaxRows As Integer) As dbResult
    'Called by the front-end when the IDeviceEmailDb or IDeviceFaxDb interfaces are required - deafult to UC_DATA
    Return GetMessages(Filter, iMaxRows, 1)
  End Function
  Public Function GetThreads(ByVal Filter As dbPacket, ByVal iMaxRows As Integer) As dbResult
    'Called by the front-end when the IDeviceEmailDb or IDeviceFaxDb interfaces are required - deafult to UC_DATA
    Return GetThreads(Filter, iMaxRows, 1)
  End Function
#End Region

#Region "Configuration changes"

#End Region

#Region "IDevice: Properties (implement a Get/Set)"

  Public Property Id As String Implements IDevice.Id
    Get
      Return m_Id
    End Get
    Set(value As String)
      m_Id = value
    End Set
  End Property

  'State (Set)
  Public Property State As String Implements IDevice.State
    Get
      Return m_State
    End Get
    Set(value As String)
      m_State = value
    End Set
  End Property

  'Device control (Set)
  'The device should Set/unset these shared properties when it connects so that the front end can reference the IDevice interface
  Property Disabled As Boolean Implements IDevice.Disabled
    Get
      Return m_Disabled
    End Get
    Set(value As Boolean)
      m_Disabled = value
    End Set
  End Property


#End Region

#Region "PostEvent methods"

  Private Sub PostPrivateEvent(ByVal sEvent As String, Optional ByVal Vars As dbPacket = Nothing)
    'Raise an event to the UC interface
    On Error GoTo Failed
    If Vars Is Nothing Then Vars = New dbPacket("Packet")

    ' The counter is shared by every Post method, so all events from this device form one
    ' sequence. It wraps after 100000: the event after number 100000 gets 1, so consumers must not
    ' assume numbers only increase.
    EventNo = IIf(EventNo = 100000, 1, EventNo + 1)     'It I value to 100000 then rest to 1
    Vars.Value("EventNo", Nothing) = EventNo
    Vars.Value("Event", Nothing) = "Private"
    ' Front ends see every private event as Event "Private". The caller's event name is carried
    ' under Private\Event.
    Vars.Value("Private\Event", Nothing) = sEvent
    ' An AccountId already set by the caller is kept. Only a missing one is filled with this
    ' device's id.
    If Len(Vars.Value("AccountId", Nothing)) = 0 Then Vars.Value("AccountId", Nothing) = m_Id
    RaiseDeviceEvent(Vars)
    Exit Sub
Failed:
    DealError(Err.Description & " @ PostPrivateEvent")
    Resume Next
  End Sub

  Friend Sub PostEvent(ByVal sEvent As String, Optional ByVal Vars As dbPacket = Nothing)
    'Raise an event to the UC interface
    On Error GoTo Failed
    If Vars Is Nothing Then Vars = New dbPacket()

    EventNo = CInt(IIf(EventNo = 100000, 1, EventNo + 1))     'It I value to 100000 then reset to 1
    Vars.Value("EventNo", Nothing) = EventNo
    Vars.Value("Event", Nothing) = sEvent

    If Len(Vars.Value("AccountId", Nothing)) = 0 Then Vars.Value("AccountId", Nothing) = m_Id

    RaiseDeviceEvent(Vars)
    Exit Sub
Failed:
    DealError(Err.Description & " @ PostEvent")
    Resume Next
  End Sub

  Friend Sub PostEventError(ByVal sError As String)
    'Raise an event to the UC interface
    On Error GoTo Failed
    Dim Vars As New dbPacket()

    ' The same converted text is both logged and sent, so the log matches what the front end
    ' shows.
    sError = QT(sError, False, ApplicationName(), "")
    AppendLog(QT("Error:", False, "", "") & " " & sError, "")

    EventNo = CInt(IIf(EventNo = 100000, 1, EventNo + 1))       'It I value to 100000 then reset to 1
    Vars.Value("EventNo", Nothing) = EventNo
    Vars.Value("Event", Nothing) = "ERROR"
    Vars.Value("Text", Nothing) = sError
    If Len(Vars.Value("AccountId", Nothing)) = 0 Then Vars.Value("AccountId", Nothing) = m_Id

    RaiseDeviceEvent(Vars)
    Exit Sub
Failed:
    DealError(Err.Description & " @ PostEventError")
    Resume Next
  End Sub

  Friend Sub PostEventInfo(ByVal sInfo As String)
    'Raise an event to the UC interface
    On Error GoTo Failed
    Dim Vars As New dbPacket()

    AppendLog(QT("Information:", False, "", "") & " " & sInfo, "")

    EventNo = CInt(IIf(EventNo = 100000, 1, EventNo + 1))       'It I value to 100000 then reset to 1
    Vars.Value("EventNo", Nothing) = EventNo
    Vars.Value("Event", Nothing) = "INFO"
    Vars.Value("Text", Nothing) = sInfo
    If Len(Vars.Value("AccountId", Nothing)) = 0 Then Vars.Value("AccountId", Nothing) = m_Id

    RaiseDeviceEvent(Vars)
    Exit Sub
Failed:
    DealError(Err.Description & " @ PostEventInfo")
    Resume Next
  End Sub

  Protected Sub PostStateEvent(ByVal sDeviceState As String, Optional ByVal sAvailability As String = "")
    'Modify the interface accordingly
    On Error GoTo Failed

    ' The stored state is upper case, so "onhook" and "ONHOOK" count as the same state and raise
    ' no second event.
    If m_State = UCase(sDeviceState) Then Exit Sub   'No change in the state of the device - do not raise an event

    'Post the event to the front-end
    Dim xP As New dbPacket("Packet")
    xP.Value("Event", Nothing) = "STATEUPDATE"
    ' m_State is updated before the connections are cleared, so a repeat ONHOOK call exits at the
    ' check above and cannot remove connections twice.
    m_State = UCase(sDeviceState)
    xP.Value("State", Nothing) = m_State
    If Len(sAvailability) > 0 Then
      m_Availability = UCase(sAvailability)
      xP.Value("Availability", Nothing) = m_Availability
    End If
    If Len(xP.Value("AccountId", Nothing)) = 0 Then xP.Value("AccountId", Nothing) = m_Id

    'Remove all connections attached to this
    If m_State = "ONHOOK" AndAlso Not m_MultiDev AndAlso UBound(Connections) > 0 Then
      SyncLock m_ConnectionsLock
        For Each Conn As Connection In Connections
          If Conn Is Nothing Then Continue For

          If Not Conn.Valid Then Continue For
          Dim xP2 As dbPacket = Conn.Clone("")
          xP2.Value("AccountId", Nothing) = m_Id
          xP2.Value("Event", Nothing) = "CONNECTIONREMOVE"
          ' Each removal is numbered before the STATEUPDATE packet, which is raised last. With
          ' EventNo 10, two removals get 11 and 12 and the state packet 13.
          EventNo = CInt(IIf(EventNo = 100000, 1, EventNo + 1))
          xP2.Value("EventNo", Nothing) = EventNo 'Event number
          RaiseDeviceEvent(xP2)
        Next
        ' Preserve keeps whatever is in slot 0, so that slot survives the clear.
        ReDim Preserve Connections(0)
      End SyncLock
    End If
    EventNo = CInt(IIf(EventNo = 100000, 1, EventNo + 1))       'If I value to 100000 then reset to 1
    xP.Value("EventNo", Nothing) = EventNo 'Event number
    RaiseDeviceEvent(xP)
    Exit Sub
Failed:
    DealError(Err.Description & " @ PostStateEvent")
    Resume Next
  End Sub

#End Region

End Class
