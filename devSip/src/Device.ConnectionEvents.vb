' Turns connection state changes from the phone engine into device events. PostConnectionEvent is
' the entry point: it normalises the incoming packet, finds or allocates a slot in the shared
' Connections array, merges the new data into it, and derives the overall line state. All of this
' happens under m_ConnectionsLock. It then calls SetActiveConnection to recompute the ringing,
' held, connected and active connection ids, and AddCallActions reads those ids to attach the user
' actions. Every handler is raised under syncDeviceEvent, and every routine reports errors through
' Common.DealError, then resumes at the next statement.
Imports devSip.PortSIP

Imports UCClient
Imports UCClient.Interfaces

Partial Public Class Device
        Implements IDevice,
    IDeviceTelephony,
    IDeviceMessaging,
    IDevicePeers,
    IDeviceContacts,
    IDeviceVideo,
    SIPCallbackEvents



    ''' <summary>
    ''' Applies one state change to connection ConnId and raises a DeviceEvent with the full merged
    ''' connection data. An empty ConnId is ignored. A null Vars is replaced by an empty packet.
    ''' </summary>
    Private Sub PostConnectionEvent(ConnId As String, sState As String, Optional Vars As UCClient.dbPacket = Nothing)
        On Error GoTo Errorhandler
        Dim i As Integer
        Dim sNum As String
        Dim sidleState As String
        Dim bDirty As Boolean
        Dim bForceContactSearch As Boolean
        If Len(ConnId) = 0 Then Exit Sub
        If Vars Is Nothing Then Vars = New UCClient.dbPacket
        ' States are compared in upper case from here on, except a REFRESH state taken from Vars,
        ' which keeps its original case.
        sState = UCase$(sState)

        If sState = "CLEARED" Then
            Vars.Value("Event") = "CONNECTIONREMOVE"
        ElseIf sState = "REFRESH" Then
            sState = Vars.Value("State")
            bForceContactSearch = True
            bDirty = True
        ElseIf sState = "UPDATE" Then
            Vars.Value("Event") = "CONNECTIONUPDATE"
        ElseIf Left$(sState, 1) = "_" Then
            Vars.Value("Event") = "Private"
            Vars.Value("Private\State") = sState
            sState = ""
        Else
            Vars("Event") = "CONNECTIONUPDATE"
            Vars("State") = sState
        End If

        sNum = Vars("Number")
        If Len(sNum) > 0 Then
            ' The text compare ignores case, so "RINGING" matches ",Ringing,". On a ringing or
            ' queued call the bare Number belongs to the remote caller; in any other state it is
            ' the dialled party.
            If InStr(",Ringing,Queued,", "," & sState & ",", CompareMethod.Text) > 0 Then
                Vars.Value("Call\CallerTel") = sNum
            Else
                Vars.Value("Call\CalledTel") = sNum
            End If
            Vars.Value("Number") = ""
        End If

        ' Connection slots start at index 1, and a slot whose Id is empty counts as free. Leaving
        ' the Sub from inside SyncLock still releases the lock.
        SyncLock m_ConnectionsLock
            If Len(ConnId) > 0 Then
                Dim freeIndex As Integer
                freeIndex = 0
                ' Looks for an existing slot with this Id while noting the first free slot. If
                ' nothing matches, i ends one past UBound.
                For i = 1 To UBound(Connections)
                    If Connections(i).Id = ConnId Then Exit For
                    If freeIndex = 0 AndAlso Len(Connections(i).Id) = 0 Then freeIndex = i
                Next i
                If i > UBound(Connections) Then
                    ' CLEARED or UPDATE for an unknown connection is dropped, so no empty slot is
                    ' created just to be removed.
                    If sState = "CLEARED" Or sState = "UPDATE" Then Exit Sub
                    If freeIndex > 0 Then
                        ' use a free connection
                        i = freeIndex
                    Else
                        ' we need to add a new connection. 
                        ReDim Preserve Connections(i)
                        Connections(i) = New Connection
                    End If
                    ' A new or reused slot is stamped with UTC and local start times. Its
                    ' direction is inferred from the first state seen: dial states mean outgoing
                    ' ("O"), RINGING means incoming ("I").
                    Connections(i).Value("Start") = Now.ToUniversalTime
                    Connections(i).Value("Id") = ConnId
                    Connections(i).Value("_LocalStart") = Now
                    If Not Connections(i).HasValue("Direction") Then
                        Select Case sState
                            Case "DIALTONE", "DIALING", "RINGBACK" : Connections(i).Value("Direction") = "O"
                            Case "RINGING" : Connections(i).Value("Direction") = "I"
                        End Select
                    End If
                End If
            End If

            If Vars("Event") = "CONNECTIONUPDATE" Then
                sNum = Vars.Value("Call\CallerContact\Tel")
                ' The stored caller contact is discarded when a new non-empty tel differs, the
                ' ForeignId differs, the name differs, or Refresh is set. "@@@" stands in for a
                ' missing value, and a missing incoming name defaults to the stored one, so an
                ' absent name never counts as a change.
                If (Len(sNum) > 0 AndAlso Connections(i).Value("Call\CallerContact\Tel", "#") <> sNum) OrElse Vars.Value("Call\CallerContact\ForeignId", "@@@") <> Connections(i).Value("Call\CallerContact\ForeignId", "@@@") OrElse Vars.Value("Call\CallerContact\Name", Connections(i).Value("Call\CallerContact\Name", "@@@")) <> Connections(i).Value("Call\CallerContact\Name", "@@@") OrElse IsTrue(Vars("Refresh")) Then
                    '  special handling: this is to prevent UPDATE events with calling party info from erasing the remote contact in
                    '  a 3-party conference call (SipSorcery)
                    Connections(i).SubPacket("Call", False).Remove("CallerContact")
                    ' For ClassType CI or CU no contact search is forced. Any other class,
                    ' including none, sets bForceContactSearch.
                    Select Case Vars.Value("Call\CallerContact\ClassType").ToString()
                        Case "CI", "CU"
                        Case Else
                            bForceContactSearch = True
                    End Select
                End If
                ' Called contact data is compared only when the update carries a tel. For CI/CU it
                ' sets bDirty only when m_MinSearchLen is below 6; for any other class it always
                ' sets bDirty.
                sNum = Vars("Call\CalledContact\Tel")
                If Len(sNum) > 0 Then
                    If Connections(i).Value("Call\CalledContact\Tel", "#") <> sNum OrElse Vars.Value("Call\CalledContact\ForeignId", "@@@") <> Connections(i).Value("Call\CalledContact\ForeignId", "@@@") OrElse Vars.Value("Call\CalledContact\Name", Connections(i).Value("Call\CalledContact\Name", "@@@")) <> Connections(i).Value("Call\CalledContact\Name", "@@@") OrElse IsTrue(Vars("Refresh")) Then
                        Connections(i).SubPacket("Call", False).Remove("CalledContact")
                        Select Case Vars.Value("Call\CalledContact\ClassType").ToString()
                            Case "CI", "CU"
                                bDirty = (m_MinSearchLen < 6)
                            Case Else
                                bDirty = True
                        End Select
                    End If
                End If
            End If
            ' save time by supressing DisplayName
            If Connections(i).HasValue("Call\CallerContact\Icon") Then
                ' When the stored contact already has an icon, the incoming DisplayName is
                ' blanked, so the merge below overwrites the stored one with an empty value.
                Vars.Value("Call\CallerContact\DisplayName") = ""
            End If
            If Connections(i).HasValue("Call\CalledContact\Icon") Then
                Vars.Value("Call\CalledContact\DisplayName") = ""
            End If

            ' DisplayTel falls back to the raw tel when the update does not supply one.
            If Not Vars.HasValue("Call\CallerContact\DisplayTel") Then
                Vars.Value("Call\CallerContact\DisplayTel") = Vars.Value("Call\CallerContact\Tel")
            End If

            If Not Vars.HasValue("Call\CalledContact\DisplayTel") Then
                Vars.Value("Call\CalledContact\DisplayTel") = Vars.Value("Call\CalledContact\Tel")
            End If

            ' After merging, the event carries a copy of the whole accumulated connection, not
            ' just the changed fields. The State is written to the stored connection only after
            ' this copy is taken.
            Connections(i).Merge(Vars)
            Vars = Connections(i).Clone()
            If Len(sState) Then
                Connections(i).Value("State") = sState
            Else
                ' Private events have no state of their own, so they report the connection's
                ' current stored State.
                Vars.Value("State") = Connections(i).Value("State")
            End If
            Vars.Value("ConnectionId") = ConnId

            If UCase$(sState) = "CLEARED" Then
                ' On CLEARED the final snapshot goes to FirstWriteCall. The slot is then replaced
                ' by an empty Connection, whose empty Id lets the search above reuse it.
                FirstWriteCall(Vars)
                Connections(i) = New Connection
            End If

            sidleState = "ONHOOK"
            If m_State = "OFFLINE" Then sidleState = m_State
            ' Every live connection is checked. RINGING wins over HELD, which wins over OFFHOOK.
            ' With no live connection the line stays ONHOOK, or OFFLINE while the device is
            ' offline.
            For i = 1 To UBound(Connections)
                If Not (Connections(i) Is Nothing) AndAlso Len(Connections(i).Id) Then
                    Select Case Connections(i).State
                        Case "RINGING"
                            ' this overwrites HELD state
                            sidleState = "RINGING"
                            Exit For
                        Case "HELD", "HELDXFER"
                            sidleState = "HELD"
                        Case Else
                            If sidleState <> "HELD" Then sidleState = "OFFHOOK"
                    End Select
                End If
            Next

            ' The line state is posted while the lock is still held, so it matches the Connections
            ' array seen above.
            PostStateEvent(sidleState, "")
        End SyncLock

        ' The ids are recomputed before AddCallActions, because the actions and their target
        ' connection ids depend on them.
        SetActiveConnection()
        AddCallActions(Vars)

        If sState = "CLEARED" And Len(m_ActiveConnectionId) = 0 Then
            ' Reset is flagged when the cleared call leaves no active connection.
            Vars("Reset") = "1"
        End If

        ' EventNo counts from 1 to 100000 and then wraps: 99999 becomes 100000, and the next event
        ' gets 1.
        EventNo = IIf(EventNo = 100000, 1, EventNo + 1)
        Vars.Value("EventNo") = EventNo
        If Len(Vars.Value("AccountId")) = 0 Then Vars.Value("AccountId") = m_Id

        RaiseDeviceEvent(Vars)
        Exit Sub
Errorhandler:
        Common.DealError(Err.Description & " @ PostConnectionEvent")
        Resume Next
    End Sub
    ''' <summary>
    ''' Raises DeviceEvent while holding syncDeviceEvent. PostPendingEvent uses the same lock, so
    ''' handlers for device events and pending events never run at the same time.
    ''' </summary>
    Friend Sub RaiseDeviceEvent(Vars As UCClient.dbPacket)
        On Error GoTo Errorhandler
        SyncLock syncDeviceEvent
            RaiseEvent DeviceEvent(Vars)
        End SyncLock
        Exit Sub
Errorhandler:
        Common.DealError(Err.Description & " @ RaiseDeviceEvent")
        Resume Next
    End Sub
    ''' <summary>
    ''' Builds the "Actions" subpacket of a connection event from its State, the held connection and
    ''' m_Capabilities. Each entry in szActions is either "Text", which becomes the call "Text(...)"
    ''' with spaces removed, or "Text,Call()". Entries are separated by ";".
    ''' </summary>
    Private Sub AddCallActions(ByRef xPacket As UCClient.dbPacket)
        On Error GoTo Errorhandler
        Dim sAction As String
        Dim sIdlist As String
        Dim szActions As String
        Dim aActions() As String
        Dim sConnId As String
        Dim Command As dbPacket
        Dim action As String

        Dim xState As String
        Dim xActions As New UCClient.dbPacket("Actions")

        sConnId = xPacket.Id
        xState = UCase(xPacket("State"))
        sIdlist = ""

        ' This direction inference repeats the one in PostConnectionEvent, for packets whose slot
        ' never recorded a direction.
        If Not xPacket.HasValue("Direction") Then
            Select Case xState
                Case "DIALTONE", "DIALING", "RINGBACK" : xPacket.Value("Direction") = "O"
                Case "RINGING" : xPacket.Value("Direction") = "I"
            End Select
        End If
        Select Case xState
            Case "DIALBACK"
                szActions = "Answer;Hangup"
            Case "TRANSFERING"
                szActions = "Cancel"
            Case "COMPLETED"
                szActions = "Edit call"
            Case "CONFERENCED", "CONNECTED"
                szActions = "Hangup;Hold;Consult,MakeCall(Consult);" _
                          & "Transfer,MakeCall(Transfer);Feature,MakeCall(Feature);" _
                          & "Send digits,SendDigits()"
            Case "DIALTONE"
                szActions = "Make call;Hangup"
            Case "DISCONNECTED"
                szActions = "Hangup"
            Case "HELD"
                szActions = "Unhold;Make call;"
            Case "RINGING"
                szActions = "Answer;Deflect,MakeCall(Deflect);"
            Case "HELDXFER"
                szActions = "Cancel;Make call;"
            Case Else
                szActions = "Hangup"
        End Select

        ' While a call is held, a second call offers transfer or conference actions instead. A
        ' connected call gets them if it is not incoming, or if a HELDXFER connection exists.
        ' Dialing and ringback calls get them too. Every action also carries HeldConnectionId.
        If Len(m_HeldConnectionId) > 0 Then
            Select Case xState
                Case "CONNECTED"
                    If xPacket("Direction") <> "I" OrElse Not GetConnection("", "HELDXFER") Is Nothing Then
                        szActions = "Cancel;Transfer,Complete();Conference;"
                    End If
                Case "DIALING", "RINGBACK"
                    szActions = "Cancel;Transfer,Complete();"

            End Select
            sIdlist = ",HeldConnectionId=" & m_HeldConnectionId
        End If

        ' Each disabled capability removes its exact entry text. Most capabilities default to
        ' "Yes", but CallFeature defaults to "No". Consult governs four entries, and "Send digits"
        ' is removed only when both DTMF and SendDTMF are false.
        If IsFalse(m_Capabilities.Value("Answer", "Yes")) Then
            szActions = Replace(szActions, "Answer;", "")
            xPacket.Value("NoAnswer") = "1"
        End If
        If IsFalse(m_Capabilities("CallFeature", "No")) Then _
                     szActions = Replace(szActions, "Feature,MakeCall(Feature);", "")
        If IsFalse(m_Capabilities("BlindTransfer", "Yes")) Then _
                     szActions = Replace(szActions, "Transfer,MakeCall(Transfer);", "")
        If IsFalse(m_Capabilities("Consult", "Yes")) Then _
                     szActions = Replace(szActions, "Consult,MakeCall(Consult);", "")
        If IsFalse(m_Capabilities("Consult", "Yes")) Then _
                     szActions = Replace(szActions, "Transfer,Complete();", "")
        If IsFalse(m_Capabilities("Consult", "Yes")) Then _
                     szActions = Replace(szActions, "Cancel;", "")
        If IsFalse(m_Capabilities("Consult", "Yes")) Then _
                     szActions = Replace(szActions, "Make call;", "")
        If IsFalse(m_Capabilities("Conference", "Yes")) Then _
                     szActions = Replace(szActions, "Conference;", "")
        If IsFalse(m_Capabilities("DTMF", "Yes")) And
                     IsFalse(m_Capabilities("SendDTMF", "Yes")) Then _
                     szActions = Replace(szActions, "Send digits,SendDigits()", "")
        If IsFalse(m_Capabilities("Deflect", "Yes")) Then _
                     szActions = Replace(szActions, "Deflect,MakeCall(Deflect);", "")
        If IsFalse(m_Capabilities("Hold", "Yes")) Then _
                     szActions = Replace(Replace(szActions, "Hold;", ""), "Unhold;", "")

        ' Example with ConnectionId c1 and held h1: "Hangup" becomes
        ' "Hangup(,ConnectionId=c1,HeldConnectionId=h1)", and "Consult,MakeCall(Consult)" becomes
        ' Text "Consult" with the call "MakeCall(Consult,ConnectionId=c1,HeldConnectionId=h1)".
        ' Empty pieces from a trailing ";" are skipped.
        aActions = szActions.Split(";")
        For Each sAction In aActions
            If Len(sAction) = 0 Then Continue For
            Command = New UCClient.dbPacket("Action")
            If InStr(sAction, ",") > 0 Then
                action = Mid$(sAction, InStr(sAction, ",") + 1)
                sAction = Left$(sAction, InStr(sAction, ",") - 1)
                action = Replace(action, ")", ",ConnectionId=" & sConnId & sIdlist & ")")
            Else
                action = Replace$(sAction, " ", "") & "(,ConnectionId=" & sConnId & sIdlist & ")"
            End If
            Command.Value("Text") = sAction
            Command.Value("Picture") = Proper(sAction) & "16"
            Command.Value("Action") = action
            xActions.Append(Command)
        Next

        ' Hangup targets the connected call first, then the active call, but never the active call
        ' when it is the ringing one. For example, with only a ringing call r1, the target is
        ' empty rather than r1.
        xActions.Value("HangupConnectionId") =
        IIf(Len(m_ConnectedConnectionId) > 0, m_ConnectedConnectionId,
            IIf(m_RingingConnectionId <> m_ActiveConnectionId, m_ActiveConnectionId, ""))
        xActions.Value("HoldConnectionId") = m_ConnectedConnectionId
        xActions.Value("UnholdConnectionId") = m_HeldConnectionId
        xActions.Value("AnswerConnectionId") = m_RingingConnectionId
        xPacket.SubPacket("Actions", False) = xActions
        Exit Sub
Errorhandler:
        Common.DealError(Err.Description & " @ Device.AddCallActions")
        Resume Next
    End Sub
    ''' <summary>
    ''' Raises PendingEvent for request sPendingId. Result defaults to an empty dbResult. RequestId
    ''' is blanked, and AccountId defaults to this device's m_Id.
    ''' </summary>
    Private Sub PostPendingEvent(sPendingId As String, Optional Result As UCClient.dbResult = Nothing)
        On Error GoTo Errorhandler
        If Result Is Nothing Then Result = New UCClient.dbResult

        Result.Packet.Value("PendingId") = sPendingId
        Result.Packet.Value("RequestId") = ""
        If Len(Result.Packet.Value("AccountId")) = 0 Then Result.Packet.Value("AccountId") = m_Id
        SyncLock syncDeviceEvent
            RaiseEvent PendingEvent(Result)
        End SyncLock

        Exit Sub
Errorhandler:
        Common.DealError(Err.Description & " @ PostPendingEvent")
        Resume Next
    End Sub

    ''' <summary>
    ''' Scans all slots under the connections lock. The last CONNECTED and the last RINGING
    ''' connection are kept, a HELDXFER connection beats the first HELD one, and the first
    ''' connection in any other state becomes the candidate active call.
    ''' </summary>
    Private Sub SetActiveConnection()
        On Error GoTo Errorhandler
        Dim sHeldConnectionId As String = ""
        Dim sRingingConnectionId As String = ""
        Dim sActiveConnectionId As String = ""
        Dim sConnectedConnectionId As String = ""
        Dim Conn As Connection

        SyncLock m_ConnectionsLock
            For Each Conn In Connections
                If Conn Is Nothing Then Continue For
                Select Case Conn.State
                    Case "CONNECTED"
                        sConnectedConnectionId = Conn.Id
                    Case "RINGING"
                        sRingingConnectionId = Conn.Id
                    Case "HELDXFER"
                        sHeldConnectionId = Conn.Id
                    Case "HELD"
                        If Len(sHeldConnectionId) = 0 Then sHeldConnectionId = Conn.Id
                    Case Else
                        ' An emptied slot has an empty Id, so it leaves the candidate empty and a
                        ' later slot can still fill it.
                        If Len(sActiveConnectionId) = 0 Then sActiveConnectionId = Conn.Id
                End Select
            Next Conn
        End SyncLock

        ' Active priority is ringing, then connected, then the first other state, and only as a
        ' last resort the held call. The member fields are written after the lock is released.
        If Len(sConnectedConnectionId) > 0 Then sActiveConnectionId = sConnectedConnectionId
        If Len(sRingingConnectionId) > 0 Then sActiveConnectionId = sRingingConnectionId
        m_RingingConnectionId = sRingingConnectionId
        m_HeldConnectionId = sHeldConnectionId
        m_ConnectedConnectionId = sConnectedConnectionId
        m_ActiveConnectionId = sActiveConnectionId
        If Len(m_ActiveConnectionId) = 0 Then m_ActiveConnectionId = m_HeldConnectionId
        Exit Sub
Errorhandler:
        Common.DealError(Err.Description & "  @  Device.SetActiveConnection")
        Resume Next
    End Sub

    ''' <summary>
    ''' Adds a row to m_Log holding the time to tenths of a second, the text and the optional device
    ''' name. The same text is also echoed to the diagnostics output with a "Log: " prefix.
    ''' </summary>
    Protected Sub AppendLog(sText As String, Optional sName As String = "")
        On Error GoTo Errorhandler
        Dim row As New UCClient.dbPacket("Row")
        row.Value("Time") = Format(Now, "HH:mm:ss.f")
        row.Value("Data") = sText
        row.Value("Device") = sName
        DiagnosticsOutput("Log: " + sText, "", "", "")
        m_Log.Append(row)
        Exit Sub
Errorhandler:
        Common.DealError(Err.Description & "  @  Device.AppendLog")
        Resume Next
    End Sub


End Class
