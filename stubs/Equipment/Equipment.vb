' Stands in for equBroadsoft3.dll, the product's BroadWorks PBX driver that devEquipment loads as
' equBroadsoft3.Equipment through UCClient.Interfaces.IEquipment (not in the repo).
' A small PBX in the process: the extensions, agents and location number in equBroadsoft3.xml beside this
' DLL; calls between them and to outside numbers that progress as a PBX reports them (EquipmentEvent
' packets EQUIPMENT / DEVICE / CONNECTION for the monitored lines); features, agents and an address book.
Imports System.IO

Public Class Equipment
    Implements IEquipment

    Public Event EquipmentEvent(Packet As dbPacket) Implements IEquipment.EquipmentEvent

    Private Class Leg
        Public Id As String, Party As String, State As String, CallOf As PbxCall
    End Class
    Private Class PbxCall
        Public No As Integer, Caller As String, Called As String, Digits As String = "", Start As Date = Now
        Public ReadOnly Legs As New List(Of Leg)
    End Class

    Private m_Config As dbPacket = Nothing
    Private ReadOnly m_Pbx As dbPacket
    Private m_Connected As Boolean
    Private ReadOnly m_Monitored As New List(Of String)
    Private ReadOnly m_Legs As New List(Of Leg)
    Private m_CallNo As Integer
    Private ReadOnly m_Props As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly m_Book As New dbPacket("Contacts")
    Private ReadOnly m_History As New dbPacket("History")
    Private ReadOnly m_Agents As New dbPacket("AgentStates")

    Public Sub New()
        Dim sFile As String = Path.Combine(Path.GetDirectoryName(GetType(Equipment).Assembly.Location), "equBroadsoft3.xml")
        m_Pbx = UCDatabase.StringToPacket(File.ReadAllText(sFile))
    End Sub

    Public Function Initialize(Config As dbPacket) As dbResult Implements IEquipment.Initialize
        m_Config = Config.Clone("")
        Return New dbResult("SUCCESS")
    End Function

    Public Function Connect() As dbResult Implements IEquipment.Connect
        If m_Config Is Nothing Then Return New dbResult("FAILURE", "NOSESSION")
        m_Connected = True
        Raise("EQUIPMENT", "UPDATE", "Values\State", "CONNECTED")
        Raise("EQUIPMENT", "READY", "ShortName", m_Config.Value("Device"))
        Return New dbResult("SUCCESS")
    End Function

    Public Function Disconnect() As dbResult Implements IEquipment.Disconnect
        If Not m_Connected Then Return New dbResult("FAILURE", "NOSESSION")
        m_Connected = False
        m_Monitored.Clear()
        Raise("EQUIPMENT", "UPDATE", "Values\State", "DISCONNECTED")
        Return New dbResult("SUCCESS")
    End Function

    Public Function GetDirectory() As dbResult Implements IEquipment.GetDirectory
        If Not m_Connected Then Return New dbResult("FAILURE", "NOSESSION")
        Dim p As New dbPacket("Directory")
        Dim x As dbPacket = p.SubPacket("Extensions", True)
        For Each e As dbPacket In m_Pbx.SubPacket("Extensions").SubPackets
            Dim c As dbPacket = e.Clone("")
            c.Value("State") = LineState(e.Value("ShortName"))
            x.Append(c)
        Next
        Return New dbResult("SUCCESS", p)
    End Function

    Public Function Configure(Device As dbPacket) As dbResult Implements IEquipment.Configure
        If Not IsLine(Device.Value("Device")) Then Return New dbResult("FAILURE", "NOENTITY")
        Return New dbResult("SUCCESS", m_Pbx.SubPacket("Extensions").SubPacket("E" & CStr(Device.Value("Device"))).Clone(""))
    End Function

    Public Function Monitor(sDevice As String, sType As String, Optional sOptions As String = "") As dbResult Implements IEquipment.Monitor
        If Not m_Connected Then Return New dbResult("FAILURE", "NOSESSION")
        If Not IsLine(sDevice) Then Return New dbResult("FAILURE", "NOENTITY")
        If Not m_Monitored.Contains(sDevice) Then m_Monitored.Add(sDevice)
        Return New dbResult("SUCCESS")
    End Function

    Public Function Unmonitor(sDevice As String, sOptions As String) As dbResult Implements IEquipment.Unmonitor
        If Not m_Monitored.Remove(sDevice) Then Return New dbResult("FAILURE", "NOENTITY")
        Return New dbResult("SUCCESS")
    End Function

    ''' <summary>Reports the line's state and each of its calls (for a monitored line).</summary>
    Public Function Snapshot(sDevice As String) As dbResult Implements IEquipment.Snapshot
        If Not m_Connected Then Return New dbResult("FAILURE", "NOSESSION")
        If Not IsLine(sDevice) Then Return New dbResult("FAILURE", "NOENTITY")
        ReportLine(sDevice)
        For Each l As Leg In m_Legs.ToArray
            If l.Party = sDevice Then ReportLeg(l)
        Next
        Return New dbResult("SUCCESS")
    End Function

    Public Function ConnectionCommand(Packet As dbPacket) As dbResult Implements IEquipment.ConnectionCommand
        If Not m_Connected Then Return New dbResult("FAILURE", "NOSESSION")
        Dim sDev As String = Packet.Value("Device"), sDest As String = Packet.Value("Destination")
        Dim sCmd As String = UCase(Packet.Value("Command"))
        If sCmd = "MAKECALL" Then
            If Len(sDest) = 0 Then Return New dbResult("FAILURE", "NODESTINATION")
            Return LegResult(NewCall(sDev, sDest))
        End If
        If sCmd = "PICKUP" Then
            Dim r As Leg = m_Legs.Find(Function(x) x.Party = sDest And x.State = "RINGING")
            If r Is Nothing Then Return New dbResult("FAILURE", "NOENTITY")
            Dim n As Leg = AddLeg(r.CallOf, sDev, "CONNECTED")
            RemoveLeg(r)
            SetCallState(n.CallOf, "CONNECTED")
            Return LegResult(n)
        End If
        Dim l As Leg = m_Legs.Find(Function(x) x.Id = Packet.Value("Connection") And x.Party = sDev)
        If l Is Nothing Then Return New dbResult("FAILURE", "NOENTITY")
        Dim c As Leg = m_Legs.Find(Function(x) x.Id = Packet.Value("Consultation") And x.Party = sDev)
        Select Case sCmd
            Case "ANSWER"
                If l.State <> "RINGING" Then Return New dbResult("FAILURE", "INVALIDSTATE")
                SetCallState(l.CallOf, "CONNECTED")
            Case "HANGUP"
                RemoveLeg(l)
            Case "HOLD", "UNHOLD"
                If l.State <> IIf(sCmd = "HOLD", "CONNECTED", "HELD") Then Return New dbResult("FAILURE", "INVALIDSTATE")
                SetLeg(l, IIf(sCmd = "HOLD", "HELD", "CONNECTED"))
            Case "TRANSFERBLIND", "DEFLECT"
                If Len(sDest) = 0 Then Return New dbResult("FAILURE", "NODESTINATION")
                If sCmd = "DEFLECT" And l.State <> "RINGING" Then Return New dbResult("FAILURE", "INVALIDSTATE")
                Dim pc As PbxCall = l.CallOf
                RemoveLeg(l, False)
                Dim d As Leg = AddLeg(pc, sDest, IIf(IsLine(sDest), "RINGING", "CONNECTED"))
                If IsLine(sDest) Then SetCallState(pc, "RINGBACK", d) Else SetCallState(pc, "CONNECTED")
            Case "SETUPTRANSFER"
                If Len(sDest) = 0 Then Return New dbResult("FAILURE", "NODESTINATION")
                If l.State = "CONNECTED" Then SetLeg(l, "HELD")
                Return LegResult(NewCall(sDev, sDest))
            Case "TRANSFERCOMPLETE", "CONFERENCECOMPLETE", "TRANSFERCANCEL"
                If c Is Nothing Then Return New dbResult("FAILURE", "NOENTITY")
                If sCmd = "TRANSFERCANCEL" Then
                    RemoveLeg(c)
                    SetLeg(l, "CONNECTED")
                Else
                    ' The consultation's other parties join the held call.
                    Dim pc As PbxCall = c.CallOf
                    RemoveLeg(c, False)
                    For Each o As Leg In pc.Legs.ToArray
                        pc.Legs.Remove(o) : o.CallOf = l.CallOf : l.CallOf.Legs.Add(o)
                    Next
                    If sCmd = "TRANSFERCOMPLETE" Then RemoveLeg(l) Else SetLeg(l, "CONNECTED")
                    For Each o As Leg In l.CallOf.Legs.ToArray
                        ReportLeg(o)
                    Next
                End If
            Case "SENDDTMF"
                If l.State <> "CONNECTED" Then Return New dbResult("FAILURE", "INVALIDSTATE")
                l.CallOf.Digits &= Packet.Value("DTMF")
                ReportLeg(l)
            Case "RECORDSUSPEND", "RECORDRESUME"
                Dim p As New dbPacket("Packet")
                p.Value("Entity") = "DEVICE" : p.Value("Event") = IIf(sCmd = "RECORDSUSPEND", "RECORDINGPAUSED", "RECORDINGRESUMED")
                p.Value("Device") = sDev : p.Value("Connection") = l.Id
                RaiseEvent EquipmentEvent(p)
            Case Else
                Return New dbResult("FAILURE", "COMMANDNOTSUPPORTED")
        End Select
        Return LegResult(l)
    End Function

    Public Function FeatureCommand(Filter As dbPacket) As dbResult Implements IEquipment.FeatureCommand
        If Not m_Connected Then Return New dbResult("FAILURE", "NOSESSION")
        Dim r As New dbPacket("Result")
        Dim ents As dbPacket = r.SubPacket("Entities", True)
        Select Case UCase(Filter.Value("Feature"))
            Case "SAVE"
                Dim sId As String = Filter.Value("Id", Guid.NewGuid.ToString("N"))
                Dim v As dbPacket = Filter.SubPacket("Values").Clone("C" & sId)
                v.Value("Id") = sId
                m_Book.SubPacket("C" & sId, True) = v
                ents.Append(v.Clone(""))
            Case "DELETE"
                If Not m_Book.HasSubPacket("C" & Filter.Value("Id")) Then Return New dbResult("FAILURE", "NOENTITY")
                m_Book.Remove("C" & Filter.Value("Id"))
            Case "CALLHISTORY"
                For Each h As dbPacket In m_History.SubPackets
                    If h.Value("Device") = Filter.Value("Device") Then ents.Append(h.Clone(""))
                Next
            Case "SEARCH", "SHOWCONTACT", "CREATECONTACT"
                ' By Id, or every contact whose text holds Who (any case).
                For Each v As dbPacket In m_Book.SubPackets
                    If v.Value("Id") = Filter.Value("Filter\Id") OrElse (Len(Filter.Value("Filter\Id")) = 0 AndAlso InStr(v.InnerText, Filter.Value("Filter\Who"), CompareMethod.Text) > 0) Then ents.Append(v.Clone(""))
                Next
                If ents.Count = 0 Then Return New dbResult("FAILURE", "NODATA")
            Case Else
                ' A line feature (DND, forwarding, availability): kept per line and reported on it.
                Dim sDev As String = Filter.Value("Device")
                If Not IsLine(sDev) Then Return New dbResult("FAILURE", "NOENTITY")
                Dim sName As String = Filter.Value("Feature")
                m_Pbx.Value("Features\L" & sDev & "\" & sName) = Filter.Value("State", Filter.Value(sName))
                Dim p As New dbPacket("Packet")
                p.Value(sName) = m_Pbx.Value("Features\L" & sDev & "\" & sName)
                ReportLine(sDev, p)
        End Select
        Return New dbResult("SUCCESS", r)
    End Function

    Public Function AgentCommand(Packet As dbPacket) As dbResult Implements IEquipment.AgentCommand
        If Not m_Connected Then Return New dbResult("FAILURE", "NOSESSION")
        Dim sAgent As String = Packet.Value("Agent")
        Dim xAgent As dbPacket = Nothing
        For Each a As dbPacket In m_Pbx.SubPacket("Agents").SubPackets
            If a.Value("Agent") = sAgent Then xAgent = a
        Next
        If xAgent Is Nothing Then Return New dbResult("FAILURE", "NOENTITY")
        Dim sState As String
        Select Case UCase(Packet.Value("Command"))
            Case "AGENTLOGIN"
                If Packet.Value("Pin") <> xAgent.Value("Pin") Then Return New dbResult("FAILURE", "NOPERMISSION")
                If Len(Packet.Value("AcdGroup")) > 0 AndAlso Packet.Value("AcdGroup") <> xAgent.Value("AcdGroup") Then Return New dbResult("FAILURE", "NOENTITY")
                sState = "READY"
            Case "AGENTCHANGESTATE", "AGENTLOGOUT"
                If Len(m_Agents.Value(sAgent)) = 0 Then Return New dbResult("FAILURE", "INVALIDSTATE")
                sState = IIf(UCase(Packet.Value("Command")) = "AGENTLOGOUT", "", UCase(Packet.Value("AgentState")))
            Case Else
                Return New dbResult("FAILURE", "COMMANDNOTSUPPORTED")
        End Select
        m_Agents.Value(sAgent) = sState
        Dim p As New dbPacket("Packet")
        p.Value("Agent") = sAgent
        p.Value("AgentState") = IIf(sState = "", "LOGGEDOUT", sState)
        ReportLine(Packet.Value("Device"), p)
        Return New dbResult("SUCCESS", p)
    End Function

    Public Function GetProperty(sProperty As String) As Object Implements IComponent.GetProperty
        Select Case UCase(sProperty)
            Case "LOCATIONNUMBER"
                Return m_Pbx.Value("LocationNumber")
            Case "STATUS"
                Return IIf(m_Connected, "Connected", "Disconnected")
            Case "CAPABILITIES"
                Return New dbPacket("Capabilities", "Answer=Yes,Hold=Yes,BlindTransfer=Yes,Consult=Yes,Conference=Yes,Deflect=Yes,DTMF=Yes,CallFeature=No")
            Case "ACDGROUPS"
                Dim p As New dbPacket("AcdGroups")
                For Each a As dbPacket In m_Pbx.SubPacket("Agents").SubPackets
                    p.Value("G" & a.Value("AcdGroup")) = a.Value("AcdGroup")
                Next
                Return p
        End Select
        If m_Props.ContainsKey(sProperty) Then Return m_Props(sProperty)
        Return Nothing
    End Function

    Public Sub SetProperty(sProperty As String, value As Object) Implements IComponent.SetProperty
        m_Props(sProperty) = value
    End Sub

    ''' <summary>The outside world: a call from an outside number sFrom to line sTo rings there.</summary>
    Public Function Ring(sFrom As String, sTo As String) As String
        If Not IsLine(sTo) Then Return ""
        Return NewCall(sFrom, sTo, True).Id
    End Function

#Region "The PBX"
    Private Function IsLine(sDevice As String) As Boolean
        Return Len(sDevice) > 0 AndAlso m_Pbx.SubPacket("Extensions").HasSubPacket("E" & sDevice)
    End Function

    Private Function LineState(sDevice As String) As String
        Dim s As String = "IDLE"
        For Each l As Leg In m_Legs
            If l.Party = sDevice Then s = IIf(l.State = "RINGING" And s = "IDLE", "RINGING", "BUSY")
        Next
        Return s
    End Function

    ''' <summary>A new call from sFrom to sTo; returns the caller's leg (the callee's for an outside caller).</summary>
    Private Function NewCall(sFrom As String, sTo As String, Optional bOutside As Boolean = False) As Leg
        m_CallNo += 1
        Dim pc As New PbxCall With {.No = m_CallNo, .Caller = sFrom, .Called = sTo}
        Dim a As Leg = AddLeg(pc, sFrom, "DIALING")
        Dim b As Leg = AddLeg(pc, sTo, IIf(IsLine(sTo), "RINGING", "RINGBACK"))
        SetLeg(a, "RINGBACK")
        Return IIf(bOutside, b, a)
    End Function

    Private Function AddLeg(pc As PbxCall, sParty As String, sState As String) As Leg
        Dim l As New Leg With {.Id = "C" & pc.No & "." & sParty, .Party = sParty, .State = sState, .CallOf = pc}
        pc.Legs.Add(l)
        m_Legs.Add(l)
        ReportLeg(l)
        Return l
    End Function

    Private Sub SetLeg(l As Leg, sState As String)
        l.State = sState
        ReportLeg(l)
    End Sub

    ''' <summary>Every leg of the call but the held ones (and but one) goes to sState.</summary>
    Private Sub SetCallState(pc As PbxCall, sState As String, Optional but As Leg = Nothing)
        For Each l As Leg In pc.Legs.ToArray
            If l IsNot but AndAlso l.State <> "HELD" Then SetLeg(l, sState)
        Next
    End Sub

    ''' <summary>The party leaves the call; with one party left (bClear) the call clears.</summary>
    Private Sub RemoveLeg(l As Leg, Optional bClear As Boolean = True)
        l.CallOf.Legs.Remove(l)
        m_Legs.Remove(l)
        Report("REMOVE", l)
        If IsLine(l.Party) Then
            Dim h As dbPacket = m_History.SubPacket("H" & l.Id.Replace(".", "_"), True)
            h.Value("Device") = l.Party : h.Value("Connection") = l.Id : h.Value("Start") = l.CallOf.Start
            h.Value("CallerTel") = l.CallOf.Caller : h.Value("CalledTel") = l.CallOf.Called
            h.Value("Duration") = CInt(DateDiff(DateInterval.Second, l.CallOf.Start, Now))
        End If
        If bClear AndAlso l.CallOf.Legs.Count = 1 Then RemoveLeg(l.CallOf.Legs(0))
    End Sub

    Private Sub ReportLeg(l As Leg)
        Report("UPDATE", l)
    End Sub

    Private Sub Report(sEvent As String, l As Leg)
        If Not m_Monitored.Contains(l.Party) Then Return
        Dim p As New dbPacket("Packet")
        p.Value("Entity") = "CONNECTION" : p.Value("Event") = sEvent
        p.Value("Connection") = l.Id : p.Value("Device") = l.Party
        If sEvent = "UPDATE" Then
            p.Value("State") = l.State
            p.Value("CallerTel") = l.CallOf.Caller : p.Value("CalledTel") = l.CallOf.Called
            p.Value("Direction") = IIf(l.Party = l.CallOf.Caller, "Outbound", "Inbound")
            If Len(l.CallOf.Digits) > 0 Then p.Value("Digits") = l.CallOf.Digits
        End If
        RaiseEvent EquipmentEvent(p)
        If IsLine(l.Party) Then ReportLine(l.Party)
    End Sub

    Private Sub ReportLine(sDevice As String, Optional xExtra As dbPacket = Nothing)
        If Not m_Monitored.Contains(sDevice) Then Return
        Dim p As New dbPacket("Packet")
        p.Value("Entity") = "DEVICE" : p.Value("Event") = "UPDATE" : p.Value("Device") = sDevice
        p.Value("Name") = m_Pbx.Value("Extensions\E" & sDevice & "\Name")
        p.Value("State") = LineState(sDevice)
        If xExtra IsNot Nothing Then p.Merge(xExtra)
        RaiseEvent EquipmentEvent(p)
    End Sub

    Private Sub Raise(sEntity As String, sEvent As String, sName As String, sValue As String)
        Dim p As New dbPacket("Packet")
        p.Value("Entity") = sEntity : p.Value("Event") = sEvent : p.Value(sName) = sValue
        RaiseEvent EquipmentEvent(p)
    End Sub

    Private Shared Function LegResult(l As Leg) As dbResult
        Return New dbResult("SUCCESS", New dbPacket("Packet", "Connection=" & l.Id & ",State=" & l.State))
    End Function
#End Region
End Class
