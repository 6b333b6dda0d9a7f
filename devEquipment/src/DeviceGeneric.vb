' Turns connection, peer and pending-request changes into packets and raises them as events to
' listeners. PostConnectionEvent is the main path: it normalises the state word, finds or reuses a
' slot in the shared Connections array under m_ConnectionsLock, merges the incoming values and
' posts the derived device state. It then calls SetActiveConnection before AddCallActions, so the
' action list sees the newly computed ringing, held, connected and active ids. Connection and peer
' events number themselves from one counter that wraps at 100000, and every RaiseEvent runs under
' syncDeviceEvent. Each method reports trapped errors through DealError and resumes at the next
' statement.
Partial Public Class Device
    Implements UCClient.Interfaces.IDeviceAll, UCClient.Interfaces.IDevice

    Public Event PeerEvent As UCClient.Interfaces.IDevicePeers.PeerEventEventHandler Implements UCClient.Interfaces.IDevicePeers.PeerEvent
    Public Event DeviceEvent As UCClient.Interfaces.IDevice.DeviceEventEventHandler Implements UCClient.Interfaces.IDevice.DeviceEvent
    Public Event PendingEvent As UCClient.Interfaces.IDevice.PendingEventEventHandler Implements UCClient.Interfaces.IDevice.PendingEvent

    Private Sub PostConnectionEvent(ByVal ConnId As String, ByVal sState As String, Optional ByVal Vars As UCClient.dbPacket = Nothing)
        Dim i As Integer
        Dim iEmpty As Integer
        Dim ChangedState As Boolean
        Dim ChangedContact As Boolean
        Dim sNumber As String
        Dim sDevState As String

        On Error GoTo Err_

        ' An empty ConnId has no slot to track, so it returns before any packet or connection is
        ' touched.
        If Len(ConnId) = 0 Then Return
        If Vars Is Nothing Then Vars = New UCClient.dbPacket

        ' The state is upper-cased so the special words CLEARED, REFRESH and UPDATE match in any
        ' case.
        sState = UCase(sState)
        If sState = "CLEARED" Then
            Vars.Value("Event") = "CONNECTIONREMOVE"
        ElseIf sState = "REFRESH" Then
            ' REFRESH takes the real state from the packet and sets no Event, so whatever Event
            ' the caller put in Vars is kept.
            sState = Vars.Value("State")
            ChangedContact = True
            ChangedState = True
        ElseIf sState = "UPDATE" Then
            Vars.Value("Event") = "CONNECTIONUPDATE"
        Else
            ' A state starting with an underscore is private. It is stored under Private\State and
            ' sState is blanked, so the slot's stored State is kept and copied back into the
            ' outgoing packet further down.
            If Left(sState, 1) = "_" Then
                Vars.Value("Event") = "Private"
                Vars.Value("Private\State") = sState
                sState = ""
            Else
                Vars.Value("Event") = "CONNECTIONUPDATE"
                Vars.Value("State") = sState
            End If
        End If

        ' A bare Number is moved to the caller side for Ringing or Queued, and to the called side
        ' otherwise. For example, RINGING with Number 123 gives Call\CallerTel = 123. Number is
        ' then blanked so it is not merged.
        sNumber = Vars.Value("Number")
        If Len(sNumber) > 0 Then
            If InStr(",Ringing,Queued,", "," & sState & ",", CompareMethod.Text) > 0 Then
                Vars.Value("Call\CallerTel") = sNumber
            Else
                Vars.Value("Call\CalledTel") = sNumber
            End If
            Vars.Value("Number") = ""
        End If

        SyncLock m_ConnectionsLock

            If Len(ConnId) > 0 Then
                iEmpty = 0
                ' Slot 0 is never used. On no match the loop leaves i one past UBound, and iEmpty
                ' holds the first slot whose Id is empty, which marks a cleared and reusable slot.
                For i = 1 To UBound(Connections)
                    If Connections(i).Id = ConnId Then Exit For
                    If iEmpty = 0 AndAlso Len(Connections(i).Id) = 0 Then iEmpty = i
                Next
                'If its not in the list treat it as a new connection
                If i > UBound(Connections) Then
                    'This script has a device event on the connection id, which are often
                    'older than when we retreive the connection list.  Dont add these
                    If sState = "CLEARED" Or sState = "UPDATE" Then Return
                    ' A free slot is reused before the array grows. With UBound 3, no match and no
                    ' free slot, i is 4 and the array is grown to hold index 4.
                    If iEmpty > 0 Then
                        i = iEmpty
                    Else
                        ReDim Preserve Connections(i)
                        Connections(i) = New Connection
                    End If
                    ' Start is kept in UTC and _LocalStart in local time, so both are set only
                    ' when a slot is first taken.
                    Connections(i).Value("Start") = Now.ToUniversalTime
                    Connections(i).Value("Id") = ConnId
                    Connections(i).Value("_LocalStart") = Now
                    'We need to pre-set the direction so we know if its internal.
                    If Not Connections(i).HasValue("Direction") Then
                        Select Case sState
                            Case "DIALTONE", "DIALING", "RINGBACK"
                                Connections(i).Value("Direction") = "O"
                            Case "RINGING"
                                Connections(i).Value("Direction") = "I"
                        End Select
                    End If
                End If
            End If

            ' The "#" and "@@@" defaults make a missing stored value differ from any real incoming
            ' one. A missing incoming Name falls back to the stored Name, so it counts as
            ' unchanged. Refresh forces the contact to be replaced.
            If Vars.Value("Event") = "CONNECTIONUPDATE" Then
                sNumber = Vars.Value("Call\CallerContact\Tel")
                If Len(sNumber) > 0 Then
                    If Connections(i).Value("Call\CallerContact\Tel", "#") <> sNumber OrElse
                            Vars.Value("Call\CallerContact\ForeignId", "@@@") <> Connections(i).Value("Call\CallerContact\ForeignId", "@@@") OrElse
                            Vars.Value("Call\CallerContact\Name", Connections(i).Value("Call\CallerContact\Name", "@@@")) <> Connections(i).Value("Call\CallerContact\Name", "@@@") OrElse
                            IsTrue(Vars.Value("Refresh")) Then
                        ' The old contact is dropped before the merge so fields from the previous
                        ' contact do not survive next to the new ones.
                        Connections(i).SubPacket("Call", False).Remove("CallerContact")
                        Select Case Vars.Value("Call\CallerContact\ClassType").ToString
                            Case "CI", "CU"
                            Case Else
                                ChangedContact = True
                        End Select
                    End If
                End If
                sNumber = Vars.Value("Call\CalledContact\Tel")
                If Len(sNumber) > 0 Then
                    If Connections(i).Value("Call\CalledContact\Tel", "#") <> sNumber OrElse
                            Vars.Value("Call\CalledContact\ForeignId", "@@@") <> Connections(i).Value("Call\CalledContact\ForeignId", "@@@") OrElse
                            Vars.Value("Call\CalledContact\Name", Connections(i).Value("Call\CalledContact\Name", "@@@")) <> Connections(i).Value("Call\CalledContact\Name", "@@@") OrElse
                            IsTrue(Vars.Value("Refresh")) Then
                        Connections(i).SubPacket("Call", False).Remove("CalledContact")
                        Select Case Vars.Value("Call\CalledContact\ClassType").ToString
                            Case "CI", "CU"
                                ChangedContact = (m_MinSearchLen < 6)
                            Case Else
                                ChangedContact = True
                        End Select
                    End If
                End If
            End If

            ' When the stored contact already has an Icon, the incoming DisplayName is blanked
            ' before the merge.
            If Connections(i).HasValue("Call\CallerContact\Icon") Then
                Vars.Value("Call\CallerContact\DisplayName") = ""
            End If
            If Connections(i).HasValue("Call\CalledContact\Icon") Then
                Vars.Value("Call\CalledContact\DisplayName") = ""
            End If

            ' DisplayTel falls back to the raw Tel when the source did not supply one.
            If Not Vars.HasValue("Call\CallerContact\DisplayTel") Then
                Vars.Value("Call\CallerContact\DisplayTel") = Vars.Value("Call\CallerContact\Tel")
            End If
            If Not Vars.HasValue("Call\CalledContact\DisplayTel") Then
                Vars.Value("Call\CalledContact\DisplayTel") = Vars.Value("Call\CalledContact\Tel")
            End If
            ' The outgoing packet is rebuilt from the whole merged slot, so listeners get the full
            ' connection and not only the fields that changed.
            Connections(i).Merge(Vars, False)
            Vars = Connections(i).Clone("")
            ' A private state (sState blanked above) leaves the stored State alone and reports it
            ' instead.
            If Len(sState) Then
                Connections(i).Value("State") = sState
            Else
                Vars.Value("State") = Connections(i).Value("State")
            End If
            Vars.Value("ConnectionId") = ConnId

            ' A cleared call is passed to FirstWriteCall before its slot is replaced by a fresh
            ' Connection. Its empty Id lets the search loop reuse the slot.
            If UCase(sState) = "CLEARED" Then
                FirstWriteCall(Vars)
                Connections(i) = New Connection
            End If

            sDevState = "ONHOOK"
            If m_State = "OFFLINE" Then sDevState = m_State
            ' Every used slot is checked. RINGING wins over HELD, which wins over OFFHOOK. With no
            ' used slot the state stays ONHOOK, or OFFLINE when the device is offline.
            For i = 1 To UBound(Connections)
                If Connections(i) Is Nothing Then Continue For
                If Len(Connections(i).Id) = 0 Then Continue For
                Select Case Connections(i).State
                    Case "RINGING"
                        sDevState = "RINGING"
                        Exit For
                    Case "HELD", "HELDXFER"
                        sDevState = "HELD"
                    Case Else
                        If sDevState <> "HELD" Then
                            sDevState = "OFFHOOK"
                        End If
                End Select
            Next

            ' The device state is posted while the connections lock is still held, so it matches
            ' the slot scan above.
            PostStateEvent(sDevState, "")

        End SyncLock

        ' This runs after the lock is released and before AddCallActions, which reads the ids it
        ' sets.
        SetActiveConnection()
        AddCallActions(Vars)

        ' Reset is flagged only when the clear left no active connection at all.
        If sState = "CLEARED" And Len(m_ActiveConnectionId) = 0 Then Vars.Value("Reset") = "1"
        SyncLock syncDeviceEvent
            ' The counter runs 1 to 100000 and then wraps back to 1.
            EventNo = IIf(EventNo = 100000, 1, EventNo + 1)
            Vars.Value("EventNo") = EventNo
        End SyncLock
        If Len(Vars.Value("AccountId")) = 0 Then Vars.Value("AccountId") = m_Id
        RaiseDeviceEvent(Vars)
        Return

Err_:
        DealError(Err.Description & " @ PostConnectionEvent")
        Resume Next

    End Sub
    ''' <summary>
    ''' Handlers run while syncDeviceEvent is held. Another thread raising an event waits, while a
    ''' handler on the same thread can re-enter because SyncLock is reentrant.
    ''' </summary>
    Friend Sub RaiseDeviceEvent(ByVal Vars As UCClient.dbPacket)

        On Error GoTo Err_

        SyncLock syncDeviceEvent
            RaiseEvent DeviceEvent(Vars)
        End SyncLock

        Return

Err_:
        DealError(Err.Description & " @ RaiseDeviceEvent")
        Resume Next

    End Sub

    ''' <summary>
    ''' Builds the Actions subpacket for one connection packet. The action list is a ';'-separated
    ''' string whose entries are either "Text" or "Text,Call(args)". Entries are removed by exact
    ''' substring, so each Replace must match an entry, including its trailing semicolon.
    ''' </summary>
    Private Sub AddCallActions(ByRef xPacket As UCClient.dbPacket)
        Dim vBaseAction As UCClient.dbPacket
        Dim vAction As UCClient.dbPacket
        Dim sState As String
        Dim sActions As String
        Dim sId As String
        Dim sAction As String
        Dim sParams As String
        Dim sHeld As String

        On Error GoTo Err_

        vBaseAction = New UCClient.dbPacket("Actions")

        sId = xPacket.Id
        sState = UCase(xPacket.Value("State"))

        sHeld = ""
        ' Direction is inferred here too for packets that did not pass through a new slot.
        If Not xPacket.HasValue("Direction") Then
            Select Case sState
                Case "DIALTONE", "DIALING", "RINGBACK"
                    xPacket.Value("Direction") = "O"
                Case "RINGING"
                    xPacket.Value("Direction") = "I"
            End Select
        End If
        Select Case sState
            Case "DIALBACK"
                sActions = "Answer;Hangup"
            Case "TRANSFERING"
                sActions = "Cancel"
            Case "COMPLETED"
                sActions = "Edit call"
            Case "CONFERENCED", "CONNECTED"
                sActions = "Hangup;Hold;Consult,MakeCall(Consult);Transfer,MakeCall(Transfer);Feature,MakeCall(Feature);Send digits,SendDigits()"
            Case "DIALTONE"
                sActions = "Make call;Hangup"
            Case "DISCONNECTED"
                sActions = "Hangup"
            Case "HELD"
                sActions = "Unhold;Make call;"
            Case "RINGING"
                sActions = "Answer;Deflect,MakeCall(Deflect);"
            Case "HELDXFER"
                sActions = "Cancel;Make call;"
            Case Else
                sActions = "Hangup"
        End Select

        'If there is a held connection, we can transfer or conference
        If Len(m_HeldConnectionId) > 0 Then
            Select Case sState
                Case "CONNECTED"
                    If xPacket.Value("Direction") <> "I" Then
                        ' A non-incoming CONNECTED call with a held call but no HELDXFER
                        ' connection returns here, before any Actions subpacket is attached.
                        If GetConnection("", "HELDXFER") Is Nothing Then Return
                    End If
                    sActions = "Cancel" & ";" &
                                "Transfer,Complete();Conference;"
                Case "DIALING", "RINGBACK"
                    sActions = "Cancel" & ";" &
                                "Transfer,Complete();"
            End Select
            ' The held id is appended to the arguments of every action built below.
            sHeld = ",HeldConnectionId=" & m_HeldConnectionId
        End If

        If IsFalse(m_Capabilities.Value("Answer", "Yes")) Then
            sActions = Replace(sActions, "Answer;", "")
            xPacket.Value("NoAnswer") = "1"
        End If
        ' CallFeature defaults to No, unlike the other capabilities, which default to Yes.
        If IsFalse(m_Capabilities.Value("CallFeature", "No")) Then
            sActions = Replace(sActions, "Feature,MakeCall(Feature);", "")
        End If
        If IsFalse(m_Capabilities.Value("BlindTransfer", "Yes")) Then
            sActions = Replace(sActions, "Transfer,MakeCall(Transfer);", "")
        End If
        If IsFalse(m_Capabilities.Value("Consult", "Yes")) Then
            sActions = Replace(sActions, "Consult,MakeCall(Consult);", "")
        End If
        ' Turning Consult off also strips completing a transfer, Cancel and Make call, since those
        ' belong to the consult flow.
        If IsFalse(m_Capabilities.Value("Consult", "Yes")) Then
            sActions = Replace(sActions, "Transfer,Complete();", "")
        End If
        If IsFalse(m_Capabilities.Value("Consult", "Yes")) Then
            sActions = Replace(sActions, "Cancel;", "")
        End If
        If IsFalse(m_Capabilities.Value("Consult", "Yes")) Then
            sActions = Replace(sActions, "Make call;", "")
        End If
        If IsFalse(m_Capabilities.Value("Conference", "Yes")) Then
            sActions = Replace(sActions, "Conference;", "")
        End If
        ' Send digits is removed only when both DTMF capabilities are false. It is the last entry
        ' and has no trailing semicolon.
        If IsFalse(m_Capabilities.Value("DTMF", "Yes")) And IsFalse(m_Capabilities.Value("SendDTMF", "Yes")) Then sActions = Replace(sActions, "Send digits,SendDigits()", "")

        If IsFalse(m_Capabilities.Value("Deflect", "Yes")) Then
            sActions = Replace(sActions, "Deflect,MakeCall(Deflect);", "")
        End If
        If IsFalse(m_Capabilities.Value("Hold", "Yes")) Then
            sActions = Replace(Replace(sActions, "Hold;", ""), "Unhold;", "")
        End If

        ' For "Consult,MakeCall(Consult)" with sId C1 and no held call, this gives Text "Consult"
        ' and Action "MakeCall(Consult,ConnectionId=C1)". For "Make call" it gives
        ' "Makecall(,ConnectionId=C1)".
        For Each sAction In sActions.Split(";"c)
            ' Empty segments come from trailing semicolons and from removed entries.
            If Len(sAction) = 0 Then Continue For
            vAction = New UCClient.dbPacket("Action")
            If InStr(sAction, ",") > 0 Then
                sParams = Mid(sAction, InStr(sAction, ",") + 1)
                sAction = Left(sAction, InStr(sAction, ",") - 1)
                sParams = Replace(sParams, ")", ",ConnectionId=" & sId & sHeld & ")")
            Else
                sParams = Replace(sAction, " ", "") & "(,ConnectionId=" & sId & sHeld & ")"
            End If
            vAction.Value("Text") = sAction
            vAction.Value("Picture") = Common.Proper(sAction, False) & "16"
            vAction.Value("Action") = sParams
            vBaseAction.Append(vAction)
        Next

        'Make sure we can hangup the correct connection.
        vBaseAction.Value("HangupConnectionId") = IIf(Len(m_ConnectedConnectionId) > 0, m_ConnectedConnectionId, IIf(m_RingingConnectionId = m_ActiveConnectionId, "", m_ActiveConnectionId))
        'We can always unhold a held connection ? set unhold to held
        vBaseAction.Value("HoldConnectionId") = m_ConnectedConnectionId
        vBaseAction.Value("UnholdConnectionId") = m_HeldConnectionId
        vBaseAction.Value("AnswerConnectionId") = m_RingingConnectionId
        ' The finished Actions subpacket is attached under the name Actions.
        xPacket.SubPacket("Actions", False) = vBaseAction

        Return

Err_:
        DealError(Err.Description & " @ Device.AddCallActions")
        Resume Next

    End Sub
    ''' <summary>
    ''' Peer events share the connection event counter, so both kinds form one numbered sequence.
    ''' </summary>
    Private Sub PostPeerEvent(ByVal sId As String, ByVal sShortName As String, ByVal sName As String, ByVal sState As String, Optional ByVal Vars As UCClient.dbPacket = Nothing)

        On Error GoTo Err_

        If Vars Is Nothing Then Vars = New UCClient.dbPacket("Packet")
        SyncLock syncDeviceEvent
            EventNo = IIf(EventNo = 100000, 1, EventNo + 1)
            Vars.Value("EventNo") = EventNo
        End SyncLock
        Vars.Value("Event") = "PEERUPDATE"
        ' A '+' in the id becomes '_', so "+44" is posted as "_44".
        Vars.Value("Id") = Replace(sId, "+", "_")
        Vars.Value("ShortName") = sShortName
        Vars.Value("Name") = sName
        Vars.Value("State") = UCase(sState)

        If Len(Vars.Value("AccountId")) = 0 Then Vars.Value("AccountId") = m_Id

        SyncLock syncDeviceEvent
            RaiseEvent PeerEvent(Vars)
        End SyncLock

        Return

Err_:
        DealError(Err.Description & " @ PostPeerEvent")
        Resume Next

    End Sub
    ''' <summary>
    ''' Pending results carry the pending id with RequestId blanked, and get no EventNo.
    ''' </summary>
    Private Sub PostPendingEvent(ByVal sPendingId As String, Optional ByVal Result As UCClient.dbResult = Nothing)

        On Error GoTo Err_

        If Result Is Nothing Then Result = New UCClient.dbResult
        Result.Packet.Value("PendingId") = sPendingId
        Result.Packet.Value("RequestId") = ""

        If Len(Result.Packet.Value("AccountId")) = 0 Then Result.Packet.Value("AccountId") = m_Id

        SyncLock syncDeviceEvent
            RaiseEvent PendingEvent(Result)
        End SyncLock

        Return

Err_:
        DealError(Err.Description & " @ PostPendingEvent")
        Resume Next

    End Sub
    ''' <summary>
    ''' Scans every slot. A later CONNECTED or RINGING slot overrides an earlier one, HELDXFER
    ''' overrides HELD, and any other state is kept only for the first such slot. The active id
    ''' prefers ringing, then connected, then the other slot, then held. For example, A CONNECTED
    ''' and B RINGING make B active.
    ''' </summary>
    Private Sub SetActiveConnection()
        Dim sHeldId As String
        Dim conn As Connection
        Dim sOtherId As String
        Dim sRingingId As String
        Dim sConnectedId As String

        On Error GoTo Err_

        sHeldId = ""
        sOtherId = ""
        sRingingId = ""
        sConnectedId = ""

        SyncLock m_ConnectionsLock
            'First, set the held and active ids
            For Each conn In Connections
                If conn Is Nothing Then Continue For
                Select Case conn.State
                    Case "CONNECTED"
                        sConnectedId = conn.Id
                    Case "RINGING"
                        sRingingId = conn.Id
                    Case "HELDXFER"
                        sHeldId = conn.Id
                    Case "HELD"
                        If Len(sHeldId) = 0 Then sHeldId = conn.Id
                    Case Else
                        If Len(sOtherId) = 0 Then sOtherId = conn.Id
                End Select
            Next

        End SyncLock
        'The active id is the primary focus of attention.
        'Here we try to figure out what that is.
        'If there is a connected call its the active one
        If Len(sConnectedId) > 0 Then sOtherId = sConnectedId
        'If there is a ringing call its the active one
        If Len(sRingingId) > 0 Then sOtherId = sRingingId

        ' These fields are written after the connections lock is released.
        m_RingingConnectionId = sRingingId
        m_HeldConnectionId = sHeldId
        m_ConnectedConnectionId = sConnectedId
        m_ActiveConnectionId = sOtherId

        ' With only held calls left, the held one becomes active, so AddCallActions still has a
        ' target.
        If Len(m_ActiveConnectionId) = 0 Then m_ActiveConnectionId = m_HeldConnectionId
        Return

Err_:
        DealError(Err.Description & "  @  Device.SetActiveConnection")
        Resume Next

    End Sub
End Class
