' Carries out the device's call-control commands and its address-book list and edit operations.
' Each call-control method first checks its string arguments. It then asks GetConnection for the
' connection in the state the command needs, and only after that hands a packet to
' m_Equipment.ConnectionCommand, mostly through SendCommand. Results are dbResult values whose
' first field is "SUCCESS" or "FAILURE" and whose second gives a reason code, such as
' MISSINGPARAMETER, NODESTINATION, NOENTITY or COMMANDNOTSUPPORTED. Delete, Save and Search
' consult the "DeviceAb" branding value on every call to choose between equipment feature commands
' and local handlers. Runtime errors go to Common.DealError, and Resume Next then continues with
' the statement after the one that raised.
Imports System.Timers
Imports UCClient.Interfaces
Imports UCClient
Imports UCClientUI

Partial Public Class Device
    Implements IDeviceAll, IDevice


    ''' <summary>
    ''' Checks run in a fixed order: empty ConnectionId, then empty Number, then the connection
    ''' lookup. The first one that fails decides the reason code, and nothing reaches the equipment.
    ''' Len returns 0 for Nothing, so a null string counts as empty.
    ''' </summary>
    Public Function Deflect(ConnectionId As String, Number As String) As dbResult Implements IDevice.Deflect
        On Error GoTo EndSub
        If Len(ConnectionId) = 0 Then
            Deflect = New dbResult("FAILURE", "MISSINGPARAMETER")
            Exit Function
        End If
        If (Len(Number) = 0) Then
            Deflect = New dbResult("FAILURE", "NODESTINATION")
            Exit Function
        End If
        ' Deflect is only sent when GetConnection finds the connection under the "Ringing" state.
        ' Otherwise NOENTITY is returned.
        If GetConnection(ConnectionId, "Ringing") Is Nothing Then
            Return New dbResult("FAILURE", "NOENTITY")
        End If
        ' Number travels as the Destination field, and the Consultation field is sent empty.
        Deflect = SendCommand(m_Device, "Deflect", ConnectionId, "", Number)
        ' Exit Function keeps a normal run from falling through into the error handler below the
        ' label.
        Exit Function
EndSub:
        Common.DealError(Err.Description & " @ Deflect(" & Number & ")")
        Resume Next
    End Function

    ''' <summary>
    ''' Follows the same validation order as Deflect, but the connection must be found under
    ''' "Connected", the state an active call must be in before a consultation transfer starts.
    ''' </summary>
    Public Function SetupTransfer(ConnectionId As String, Number As String) As dbResult Implements IDevice.SetupTransfer
        On Error GoTo EndSub
        If Len(ConnectionId) = 0 Then
            SetupTransfer = New dbResult("FAILURE", "MISSINGPARAMETER")
            Exit Function
        End If
        If (Len(Number) = 0) Then
            SetupTransfer = New dbResult("FAILURE", "NODESTINATION")
            Exit Function
        End If
        If GetConnection(ConnectionId, "Connected") Is Nothing Then
            Return New dbResult("FAILURE", "NOENTITY")
        End If
        SetupTransfer = SendCommand(m_Device, "SetupTransfer", ConnectionId, "", Number)
        Exit Function
EndSub:
        Common.DealError(Err.Description & " @ SetupTransfer(" & Number & ")")
        Resume Next
    End Function

    ''' <summary>
    ''' Performs every check the transfer setup does. A request that passes them still ends in
    ''' COMMANDNOTSUPPORTED, so nothing is ever sent.
    ''' </summary>
    Public Function SetupConference(ConnectionId As String, Number As String) As dbResult Implements IDevice.SetupConference
        On Error GoTo EndSub
        If Len(ConnectionId) = 0 Then
            SetupConference = New dbResult("FAILURE", "MISSINGPARAMETER")
            Exit Function
        End If
        If (Len(Number) = 0) Then
            SetupConference = New dbResult("FAILURE", "NODESTINATION")
            Exit Function
        End If
        If GetConnection(ConnectionId, "Connected") Is Nothing Then
            Return New dbResult("FAILURE", "NOENTITY")
        End If
        ' This Return also keeps a normal run out of the handler, the role Exit Function plays
        ' elsewhere.
        Return New dbResult("FAILURE", "COMMANDNOTSUPPORTED")
EndSub:
        Common.DealError(Err.Description & " @ SetupConference(" & Number & ")")
        Resume Next
    End Function

    Public Function TransferCancel(ConnectionId As String, ConsultId As String) As dbResult Implements IDevice.TransferCancel
        On Error GoTo EndSub
        If Len(ConnectionId) = 0 Then
            TransferCancel = New dbResult("FAILURE", "MISSINGPARAMETER")
            Exit Function
        End If
        ' The state argument lists two states separated by a comma, "Held,HeldXfer". ConsultId is
        ' not checked here and is passed on even when empty.
        If GetConnection(ConnectionId, "Held,HeldXfer") Is Nothing Then
            Return New dbResult("FAILURE", "NOENTITY")
        End If
        TransferCancel = SendCommand(m_Device, "TransferCancel", ConnectionId, ConsultId, "")
        Exit Function
EndSub:
        Common.DealError(Err.Description & " @ TransferCancel")
        Resume Next
    End Function

    ''' <summary>
    ''' TransferComplete and ConferenceComplete both require ConsultId as well as ConnectionId, and
    ''' both report MISSINGPARAMETER for either one. The primary connection must be found under
    ''' "Held,HeldXfer".
    ''' </summary>
    Public Function TransferComplete(ConnectionId As String, ConsultId As String) As dbResult Implements IDevice.TransferComplete
        On Error GoTo EndSub
        If Len(ConnectionId) = 0 Then
            TransferComplete = New dbResult("FAILURE", "MISSINGPARAMETER")
            Exit Function
        End If
        If Len(ConsultId) = 0 Then
            TransferComplete = New dbResult("FAILURE", "MISSINGPARAMETER")
            Exit Function
        End If
        If GetConnection(ConnectionId, "Held,HeldXfer") Is Nothing Then
            Return New dbResult("FAILURE", "NOENTITY")
        End If
        TransferComplete = SendCommand(m_Device, "TransferComplete", ConnectionId, ConsultId, "")
        Exit Function
EndSub:
        Common.DealError(Err.Description & " @ TransferComplete")
        Resume Next
    End Function

    Public Function ConferenceComplete(ConnectionId As String, ConsultId As String) As dbResult Implements IDevice.ConferenceComplete
        On Error GoTo EndSub
        If Len(ConnectionId) = 0 Then
            ConferenceComplete = New dbResult("FAILURE", "MISSINGPARAMETER")
            Exit Function
        End If
        If Len(ConsultId) = 0 Then
            ConferenceComplete = New dbResult("FAILURE", "MISSINGPARAMETER")
            Exit Function
        End If
        If GetConnection(ConnectionId, "Held,HeldXfer") Is Nothing Then
            Return New dbResult("FAILURE", "NOENTITY")
        End If
        ConferenceComplete = SendCommand(m_Device, "ConferenceComplete", ConnectionId, ConsultId, "")
        Exit Function
EndSub:
        Common.DealError(Err.Description & " @ ConferenceComplete")
        Resume Next
    End Function

    Public Function SendDTMF(ConnectionId As String, DTMF As String) As dbResult Implements IDevice.SendDTMF
        On Error GoTo EndSub
        If Len(ConnectionId) = 0 Then
            SendDTMF = New dbResult("FAILURE", "MISSINGPARAMETER")
            Exit Function
        End If
        If Len(DTMF) = 0 Then
            SendDTMF = New dbResult("FAILURE", "MISSINGPARAMETER")
            Exit Function
        End If
        If GetConnection(ConnectionId, "Connected") Is Nothing Then
            Return New dbResult("FAILURE", "NOENTITY")
        End If
        ' SendDTMF builds its own packet rather than calling SendCommand, because it carries a
        ' "DTMF" field in place of Consultation and Destination.
        Dim xPacket As New dbPacket("Packet")

        With xPacket
            .Value("Device", Nothing) = m_Device
            .Value("Command", Nothing) = "SendDTMF"
            .Value("Connection", Nothing) = ConnectionId
            .Value("DTMF", Nothing) = DTMF
        End With
        SendDTMF = m_Equipment.ConnectionCommand(xPacket)
        Exit Function
EndSub:
        Common.DealError(Err.Description & " @ SendDTMF")
        Resume Next
    End Function

    ''' <summary>
    ''' Recording is not offered, so these two methods return COMMANDNOTSUPPORTED whatever their
    ''' arguments.
    ''' </summary>
    Public Function RecordStart(ConnectionId As String, Filename As String) As dbResult Implements IDevice.RecordStart
        Return New dbResult("FAILURE", "COMMANDNOTSUPPORTED")
    End Function

    Public Function RecordStop(ConnectionId As String) As dbResult Implements IDevice.RecordStop
        Return New dbResult("FAILURE", "COMMANDNOTSUPPORTED")
    End Function

    Public Function Configure(Config As dbPacket) As dbResult Implements IDevice.Configure
        On Error GoTo HandleError
        Dim F As New frmConfig
        ' ConfigTemp is set before the form opens, and its control gets a reference to this
        ' device. The method then returns whatever ConfigTemp holds after the dialog closes.
        ConfigTemp = Config
        F.ConfigControl1.m_Device = Me
        If Not m_Translate Is Nothing Then
            F.RightToLeft = m_Translate.RightToLeft
        End If
        If Not m_Translate Is Nothing Then
            ' The RightToLeft value is cast to an integer and then to a Boolean. A value of 0
            ' turns layout mirroring off, and any nonzero value, for example 1 or 2, turns it on.
            F.RightToLeftLayout = CBool(CInt(m_Translate.RightToLeft))
        End If
        ' ShowDialog blocks until the user closes the form, so Dispose and the return only run
        ' after that.
        F.ShowDialog()
        F.Dispose()

        Return New dbResult("SUCCESS", ConfigTemp)
        Exit Function
HandleError:
        Common.DealError(Err.Description & " @ Configure")
        Resume Next
    End Function

    Function Delete(ByVal sType As String, ByVal sEntityId As String) As UCClient.dbResult Implements UCClientUI.IList.Delete
        On Error GoTo HandleError
        ' A nonzero "DeviceAb" branding value sends address-book requests to the equipment as
        ' feature commands. Without branding, or with 0, the local DeleteLocal, SaveLocal or SearchLocal
        ' handles them.
        If Not m_Branding2 Is Nothing AndAlso m_Branding2.GetInteger("DeviceAb", 0) <> 0 Then
            ' In feature mode only the entity Id is sent with Feature "Delete". sType is not
            ' included in the packet.
            Dim cp As New dbPacket
            cp.Value("Feature", Nothing) = "Delete"
            cp.Value("Id", True) = sEntityId
            Return m_Equipment.FeatureCommand(cp)
        End If
        Return DeleteLocal(sType, sEntityId)

        Exit Function
HandleError:
        Common.DealError(Err.Description & " @ DeleteMessage")
        Resume Next
    End Function


    Public Function Save(ByVal sType As String, ByVal sEntityId As String, ByVal xValues As UCClient.dbPacket) As UCClient.dbResult Implements UCClientUI.IEdit.Save
        On Error GoTo HandleError
        If Not m_Branding2 Is Nothing AndAlso m_Branding2.GetInteger("DeviceAb", 0) <> 0 Then
            Dim cp As New dbPacket
            cp.Value("Feature", Nothing) = "Save"
            cp.Value("Id", True) = sEntityId
            ' The edited values go to the equipment as the "Values" subpacket.
            cp.SubPacket("Values", True) = xValues
            Dim r As UCClient.dbResult = m_Equipment.FeatureCommand(cp)
            ' The contact update and the refresh events that follow are posted whatever
            ' FeatureCommand returned, and that result is then handed back to the caller.
            PostEvent("CONTACTUPDATE", xValues)
            Dim oConn As Connection
            ' Connections is walked under m_ConnectionsLock so the loop holds the lock other
            ' users of Connections take. Empty slots are skipped. Each connection gets a
            ' "Refresh=1" event carrying its current State.
            SyncLock m_ConnectionsLock
                For Each oConn In Connections
                    If oConn Is Nothing Then Continue For
                    PostConnectionEvent(oConn.Id, CStr(oConn.Value("State", Nothing)), New dbPacket("", "Refresh=1"))
                Next
            End SyncLock
            Return r
        End If
        ' SaveLocal handles the save when branding is absent or "DeviceAb" is 0.
        Return SaveLocal(sType, sEntityId, xValues)

        Exit Function
HandleError:
        Common.DealError(Err.Description & " @ Save")
        Resume Next
    End Function



    Function Search(ByVal sType As String, ByVal Filter As UCClient.dbPacket) As UCClient.dbResult Implements UCClientUI.IList.Search
        On Error GoTo HandleError
        If Not m_Branding2 Is Nothing AndAlso m_Branding2.GetInteger("DeviceAb", 0) <> 0 Then
            Dim cp As New dbPacket
            cp.Value("Feature", Nothing) = "Search"
            ' In feature mode the filter is sent as the "Filter" subpacket, and sType is not sent.
            cp.SubPacket("Filter", True) = Filter
            Return m_Equipment.FeatureCommand(cp)
        End If
        Return SearchLocal(sType, Filter)


        Exit Function
HandleError:
        Common.DealError(Err.Description & "  @  Search")
        Resume Next
    End Function

    ''' <summary>
    ''' No actions are offered for any entity, so callers always receive Nothing.
    ''' </summary>
    Function GetActions(ByVal oEntity As UCClient.dbPacket, ByVal sEntityType As String) As UCClient.dbPacket Implements IDevice.GetActions
        On Error GoTo HandleError
        Return Nothing
        Exit Function
HandleError:
        Common.DealError(Err.Description & "  @  basDevice.GetActions")
        Resume Next
    End Function

    Function ValidateDestination(ByVal sDestination As String, ByVal bStyleOnly As Boolean) As UCClient.Interfaces.ValidationResult _
        Implements UCClient.Interfaces.IDevice.ValidateDestination
        On Error GoTo HandleError

        ' When bStyleOnly is False, every destination is reported Invalid. Style checks apply only
        ' when it is True.
        If bStyleOnly Then
            ' An empty destination is accepted as Valid before any digit check runs.
            If Len(sDestination) = 0 Then Return Interfaces.ValidationResult.Valid
            ' The branch is taken when DigitsOnly returns the string unchanged. An all-digit
            ' string of 3 to 5 characters is a ShortNumber, so "1234" gives ShortNumber, while
            ' "12" or "123456" give Phone.
            If DigitsOnly(sDestination, False) = sDestination Then
                If Len(sDestination) > 2 And Len(sDestination) < 6 Then
                    Return Interfaces.ValidationResult.ShortNumber
                Else
                    Return Interfaces.ValidationResult.Phone
                End If

            Else
                ' A destination that DigitsOnly would change, such as one containing letters or
                ' symbols, is classed as Phone.
                Return Interfaces.ValidationResult.Phone
            End If
        Else
            Return Interfaces.ValidationResult.Invalid
        End If

        Exit Function
HandleError:
        Common.DealError(Err.Description & "  @  basDevice.ValidateDestination")
        Resume Next
    End Function

    ''' <summary>
    ''' Wraps a command in a "Packet" that always holds all five fields. The optional Consultation
    ''' and Destination default to empty strings, so the equipment receives empty values, never
    ''' missing keys. The command methods in this class pass m_Device as sDevice, and the function
    ''' returns whatever ConnectionCommand reports.
    ''' </summary>
    Public Function SendCommand(ByVal sDevice As String, ByVal sCommand As String, ByVal sConnId As String,
                                Optional ByVal sConsultId As String = "", Optional ByVal sDest As String = "") As dbResult
        On Error GoTo HandleError
        Dim xPacket As New dbPacket("Packet")

        With xPacket
            .Value("Device", Nothing) = sDevice
            .Value("Command", Nothing) = sCommand
            .Value("Connection", Nothing) = sConnId
            .Value("Consultation", Nothing) = sConsultId
            .Value("Destination", Nothing) = sDest
        End With
        SendCommand = m_Equipment.ConnectionCommand(xPacket)
        Exit Function
HandleError:
        Common.DealError(Err.Description & "  @  SendCommand")
        Resume Next
    End Function


End Class
