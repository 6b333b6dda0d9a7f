' Reads and writes named properties and carries out call, feature and agent requests for a
' telephony Device through its IDeviceAll implementation. GetProperty dispatches on the property
' name before any colon. It builds packets from m_Config, m_Data, m_Location and the attached
' m_Equipment, reads country and area lists from the Areas.lib SQLite file, or creates
' configuration controls. SetProperty stores translation, branding, licence and telephony
' references and forwards availability changes to m_Equipment. Call and agent methods check
' session or connection state, then pass a command to SendCommand or to m_Equipment's
' FeatureCommand or AgentCommand. Every method logs errors through DealError and resumes at the
' following statement.
Imports UCClient
Imports UCClient.Interfaces
Imports System.IO.Ports
Imports System.Net.Mail
Imports System.Net.Sockets
Imports System.Web.HttpUtility
Imports System.Windows.Forms
Imports Mono.Data.Sqlite
Imports System.Web.Mail

Partial Public Class Device
    Implements IDeviceAll
    Implements IDevice

#Region "Equipment"
    ''' <summary>
    ''' The property name may carry an argument after a colon, as in Areas:44, and only the part
    ''' before the first colon selects the case, ignoring letter case. A name that matches no case
    ''' falls through to Exit Function, and the function returns Nothing.
    ''' </summary>
    Public Function GetProperty(ByVal sProperty As String) As Object Implements IDeviceAll.GetProperty
        On Error GoTo Failure
        ' Appending a colon means InStr always finds one, so a bare name is taken whole: for
        ' Icon16, InStr("Icon16:", ":") is 7 and Left$ keeps the first 6 characters.
        Select Case UCase(Left$(sProperty, InStr(sProperty & ":", ":") - 1))
            Case "ICON16"
                Return My.Resources.telephone16
            Case "ICON32"
                Return My.Resources.telephone32
            Case "CONFIGURATION"
                ' With no stored configuration an empty Configuration packet is returned.
                ' Otherwise the stored m_Config object itself is returned with Id refreshed from
                ' m_Id, so callers receive the same packet the device holds.
                If m_Config Is Nothing Then Return New dbPacket("Configuration")
                m_Config.Value("Id") = m_Id
                Return m_Config
            Case "SETTINGS"
                Return New dbPacket("Settings")
            Case "LOCALINFORMATION"
                Dim Info As dbPacket = m_Location
                ' Info refers to the same packet as m_Location, so the Status fetched from the
                ' equipment on each request is also written into m_Location.
                Info.Value("Status") = m_Equipment.GetProperty("Status")
                Return Info
            Case "FEATURES"
                Return New dbPacket("Features")
            Case "CAPABILITIES"
                If m_Equipment Is Nothing Then Return New dbPacket("Capabilities")
                ' Whatever capabilities the equipment reports are kept, and the flags set below
                ' overwrite those keys. Agents follows the ACD setting in the configuration.
                Dim Capabilities As dbPacket = m_Equipment.GetProperty("Capabilities")
                If Capabilities Is Nothing Then Capabilities = New dbPacket("Capabilities")
                Capabilities.Value("Configuration") = "Yes"
                Capabilities.Value("FirstParty") = "Yes"
                Capabilities.Value("LocalInfo") = "Yes"
                Capabilities.Value("Extensions") = "Yes"
                Capabilities.Value("Agents") = IIf(IsTrue(m_Config.Value("ACD")), "Yes", "No")
                Capabilities.Value("Recording") = "No"
                Capabilities.Value("Time") = "No"
                Capabilities.Value("History") = "Yes"
                Capabilities.Value("Messages") = "No"
                Return Capabilities
            Case "LOCKEDSTATES", "AVAILABILITYTEXT"
                ' With no equipment the text after the colon is echoed back, so LockedStates:abc
                ' returns abc.
                If m_Equipment Is Nothing Then Return Mid$(sProperty, InStr(sProperty & ":", ":") + 1)
                ' Concatenating an empty string turns a Nothing result from the equipment into an
                ' empty string.
                Return m_Equipment.GetProperty(sProperty) & ""
            Case "PEERTYPES"
                Dim Peers As New dbPacket("PeerTypes")
                Peers.Value("PeerType1\ShortName") = "Extension"
                Peers.Value("PeerType1\Name") = "Extension"
                Return Peers
            Case "LOG"
                Return m_Log
            Case "BRANDING"
                Return m_Branding2
            Case "CONNECTIONS"
                Dim Connections As New dbPacket("Connections")
                Dim DeviceDetails As dbPacket
                ' The lock is held for the whole loop, so other code that takes m_ConnectionsLock
                ' cannot change the connection list during enumeration.
                SyncLock (Me.m_ConnectionsLock)
                    For Each c As Connection In Me.Connections
                        If c IsNot Nothing AndAlso Len(c.Id) > 0 Then
                            ' Each connection with an Id is cloned, and AddCallActions adds to the
                            ' copy before it is appended. Entries that are Nothing or have no Id
                            ' are skipped.
                            DeviceDetails = c.Clone()
                            AddCallActions(DeviceDetails)
                            Connections.Append(DeviceDetails)
                        End If
                    Next
                End SyncLock
                Return Connections
            Case "USERSTATE"
                Return m_Data.Value("UserState", "OFFLINE")
            Case "AVAILABILITY"
                Return m_Data.Value("Availability", "AVAILABLE")
            Case "SHORTNAME"
                Return "devEquipment.Device"
            Case "TYPE"
                Return "Device"
            Case "NAME"
                Dim EquipmentName = UCase(m_Config.Value("Equipment"))
                Return "Telephony device"
            Case "ABNAME"
                Return QT("Contacts")
            Case "DISPLAYNAME"
                ' A device with a paired device id is always shown under the translated word
                ' Deskphone instead of its stored name.
                If Len(m_Config.Value("PairedDeviceId")) > 0 Then Return QT("Deskphone")
                Return m_Data.Value("Name", "Unknown")
            Case "ERROR"
                Return m_Error
            Case "CONFIGURATIONCONTROLS"
                Dim page As New dbPacket("ConfigurationControls")
                ' The page id names one of the CONFIGURATION1 to CONFIGURATION3 cases below. An
                ' EWS setting selects Configuration2, and a -Demo1 switch on the process command
                ' line then overrides the choice with Configuration3.
                page.Value("Page1\Id") = IIf(Len(m_Config.Value("EWS")) > 0, "Configuration2", "Configuration1")
                page.Value("Page1\Name") = "Configuration"
                If InStr(Command(), "-Demo1", CompareMethod.Text) > 0 Then page.Value("Page1\Id") = "Configuration3"
                Return page
            Case "CONFIGURATION1"
                ' Each control receives this device through m_Device so it can read and change its
                ' configuration.
                Return New ConfigControl With {.m_Device = Me}
            Case "CONFIGURATION2"
                Return New ConfigControl2 With {.m_Device = Me}
            Case "CONFIGURATION3"
                Return New ConfigControl3 With {.m_Device = Me}
            Case "CONFIGURATIONCONTROL"
                ' Order of precedence: the -Demo1 switch first, then any Licensing text in
                ' m_Branding2, then the default control.
                If InStr(Command(), "-Demo1", CompareMethod.Text) > 0 Then Return New ConfigControl3 With {.m_Device = Me}
                If Len(m_Branding2.GetText("Licensing")) > 0 Then Return New ConfigControl2 With {.m_Device = Me}
                Return New ConfigControl With {.m_Device = Me}
            Case "EQUIPMENT.DOMAIN", "EQUIPMENT.IP", "EQUIPMENT.PUBLICIP", "EQUIPMENT.TRUNKACCESS"
                Return ""
            Case "LICENSE"
                Return m_Data.Value("License", "")
            Case "SOFTPHONELICENSE"
                ' A licence already recorded in m_SoftphoneLicense succeeds at once, without
                ' consulting branding.
                If m_SoftphoneLicense Then Return New dbResult("SUCCESS")
                Select Case m_Branding2.GetText("Licensing", "SERVICECHECK")
                    Case "SERVICECHECK"
                        ' LicenseRequired is temporarily set to SOFTPHONE so ServiceCheck checks
                        ' that licence, then the previous value is put back. If ServiceCheck
                        ' raises an error, the handler resumes at the next statement, so the old
                        ' value is still restored and r stays Nothing.
                        Dim license As String = m_Config.Value("LicenseRequired")
                        m_Config.Value("LicenseRequired") = "SOFTPHONE"
                        Dim r = ServiceCheck()
                        m_Config.Value("LicenseRequired") = license
                        Return r
                    Case "SERVICEPACK"
                End Select
                ' SERVICEPACK and any other Licensing text reach this failure result.
                Return New dbResult("FAILURE", "NOPERMISSION", QT("The '<1>' license is required for this feature.", , "Softphone"))
            Case "DATA"
                ' The current m_State is copied into m_Data before it is returned, so callers see
                ' the live state.
                m_Data.Value("State") = m_State
                Return m_Data
            Case "COUNTRIES"
                Dim Countries As New dbPacket("Countries")
                Dim localdirectory As String = My.Application.Info.DirectoryPath & "\"
                Dim LocalConn As New SqliteConnection
                ' The connection string is also left in the shared gLocConn.
                If Environment.Is64BitProcess Then
                    ' FailIfMissing makes Open raise an error instead of creating an empty
                    ' database when Areas.lib is absent from the application directory.
                    gLocConn.ConnectionString = "Data Source=" & "" & localdirectory & "Areas.lib" & ";FailIfMissing=True"
                Else
                    gLocConn.ConnectionString = "Data Source=" & "" & localdirectory & "Areas.lib" & ";FailIfMissing=True"
                End If
                LocalConn.ConnectionString = gLocConn.ConnectionString
                LocalConn.Open()
                Dim Command As New SqliteCommand("SELECT * FROM Country order by name", LocalConn)
                Dim reader As SqliteDataReader = Command.ExecuteReader()
                Dim Value As dbPacket
                If reader IsNot Nothing Then
                    Do While reader.Read
                        Value = New dbPacket
                        Value.Value("Id") = reader.Item("Id")
                        ' Each row becomes a packet whose Name joins code and name, so code A with
                        ' name B shows as "A - B".
                        Value.Value("Name") = reader.Item("Code") & " - " & reader.Item("Name")
                        Countries.Append(Value)
                    Loop
                Else
                    PostEventError("Areas.lib not available")
                End If
                ' The reader is closed before its connection.
                If reader IsNot Nothing Then reader.Close()
                LocalConn.Close()
                Return Countries
            Case "AREAS"
                Dim Areas As New dbPacket("Areas")
                Dim localdirectory As String = My.Application.Info.DirectoryPath & "\"
                Dim LocalConn As New SqliteConnection
                ' Val reads the leading number after the colon, so Areas:44 queries country 44,
                ' while a missing or non-numeric suffix gives 0. Because the value is an Integer,
                ' only a number is placed into the query text.
                Dim iCountryId As Integer = Val(Mid$(sProperty, InStr(sProperty & ":", ":") + 1))
                If Environment.Is64BitProcess Then
                    gLocConn.ConnectionString = "Data Source=" & "" & localdirectory & "Areas.lib" & ";FailIfMissing=True"
                Else
                    gLocConn.ConnectionString = "Data Source=" & "" & localdirectory & "Areas.lib" & ";FailIfMissing=True"
                End If
                LocalConn.ConnectionString = gLocConn.ConnectionString
                LocalConn.Open()
                ' Only areas of the chosen country that are not flagged NonGeographic are listed,
                ' ordered by area name.
                Dim Command As New SqliteCommand("SELECT Area.* FROM Area inner join Country on Area.CountryId=Country.Id " & _
                "where Country.Id=" & iCountryId & " and not NonGeographic order by Area.Name", LocalConn)
                Dim reader As SqliteDataReader = Command.ExecuteReader()
                Dim Value As dbPacket
                If reader IsNot Nothing Then
                    Do While reader.Read
                        Value = New dbPacket
                        Value.Value("Id") = reader.Item("Id")
                        Value.Value("Name") = reader.Item("Code") & " - " & reader.Item("Name")
                        Areas.Append(Value)
                    Loop
                Else
                    PostEventError("Areas.lib not available")
                End If
                If reader IsNot Nothing Then reader.Close()
                LocalConn.Close()
                Return Areas
            Case "ACDGROUPS"
                Return m_Equipment.GetProperty("AcdGroups")
            Case "SERVICES"
                Return m_Equipment.GetProperty("Services")
            Case "FORWARDSTATE", "MESSAGESTATE", "DNDSTATE"
                ' The key passed to m_Data is sProperty with its original casing, not the
                ' upper-cased form used for matching.
                Return m_Data.Value(sProperty)
            Case "LOCATION"
                Return m_Location.Clone("Location")
            Case "DEVICE"
                Return QT("Deskphone")
        End Select
        Exit Function
Failure:
        ' Resume Next continues after the failing statement. When that statement was a Return,
        ' execution reaches Exit Function and the caller gets Nothing.
        DealError(Err.Description & " @ GetProperty")
        Resume Next
    End Function
    ''' <summary>
    ''' Unlike GetProperty, the whole name is upper-cased with no colon split, and names that match
    ''' no case are ignored.
    ''' </summary>
    Public Sub SetProperty(ByVal sProperty As String, ByVal value As Object) Implements IDeviceAll.SetProperty
        On Error GoTo Failure
        Select Case UCase(sProperty)

            Case "STATE"
            Case "TRANSLATION"
                m_Translate = value
            Case "BRANDING"
                m_Branding = value
            Case "BRANDING2"
                ' A Nothing value falls back to m_Branding, and so does a branding whose Id is
                ' BRANDNONE. BRANDING must therefore be set before BRANDING2 for the fallback to
                ' have a value.
                m_Branding2 = IIf(value Is Nothing, m_Branding, value)
                If m_Branding2 IsNot Nothing Then
                    If UCase(m_Branding2.Id) = "BRANDNONE" Then m_Branding2 = m_Branding
                End If
            Case "LICENSE"
                m_License = value
            Case "AVAILABILITY"
                ' Without equipment the request is dropped. Otherwise it is sent as an
                ' Availability feature command with the same Device and Feature keys that Feature
                ' builds.
                If m_Equipment Is Nothing Then Exit Sub
                Dim p As New dbPacket
                p.Value("Device") = m_Device
                p.Value("Feature") = "Availability"
                p.Value("Availability") = value
                m_Equipment.FeatureCommand(p)
            Case "ADUSER"
                If gAdUser IsNot Nothing Then gAdUser = value.clone()
            Case "TELEPHONYDEVICE"
                m_DevTelephony = value
        End Select
        Exit Sub
Failure:
        DealError(Err.Description & " @ SetProperty")
        Resume Next
    End Sub
    Public Function MakeCall(ByVal sNumber As String, Optional ByVal sCustom As String = "") As dbResult Implements IDeviceAll.MakeCall
        On Error GoTo Failure
        Dim Id = GetGuid()
        ' The session is checked before the destination, so an empty number on a disconnected
        ' device reports NOSESSION.
        If m_Connected = False Then Return New dbResult("FAILURE", "NOSESSION")
        If Len(sNumber) = 0 Then Return New dbResult("FAILURE", "NODESTINATION")
        ' The number is rewritten by ExternalNo before it is sent, and goes in the fifth
        ' SendCommand argument, the slot Pickup and TransferBlind also use for a number.
        sNumber = ExternalNo(sNumber)
        Return SendCommand(m_Device, "MakeCall", "", "", sNumber)
        Exit Function
Failure:
        DealError(Err.Description & " @ devEquipment.MakeCall(" & sNumber & ")")
        Resume Next
    End Function
    Public Function Feature(ByVal sCode As String, ByVal sState As String) As dbResult Implements IDeviceAll.Feature
        On Error GoTo Failure
        If m_Connected = False Then Return New dbResult("FAILURE", "NOSESSION")
        If Len(sCode) = 0 Then Return New dbResult("FAILURE", "NODESTINATION")
        Dim rCommand As New dbPacket("Packet")
        ' CALLSETTINGS opens a modal dialog that blocks until it is closed, and always reports
        ' success without contacting the equipment.
        If UCase(sCode) = "CALLSETTINGS" Then
            Dim frmDeviceFeatures As New frmFeatures
            frmDeviceFeatures.m_Device = Me
            frmDeviceFeatures.ShowDialog()
            Return New dbResult("SUCCESS")
        ElseIf UCase(sCode) = "CALLHISTORY" Then
            ' For CALLHISTORY the state string is parsed into the command packet itself, and State
            ' is then sent empty.
            rCommand = StringToPacket(sState)
            sState = ""
        End If

        ' These keys are written last, so they overwrite any Device, Feature or State values that
        ' came from a CALLHISTORY packet.
        rCommand.Value("Device") = m_Device
        rCommand.Value("Feature") = sCode
        rCommand.Value("State") = sState
        Return m_Equipment.FeatureCommand(rCommand)
        Exit Function
Failure:
        DealError(Err.Description & " @ Feature(" & sCode & ")")
        Resume Next
    End Function
    Public Function AgentLogin(ByVal sAgent As String, ByVal sGroup As String, ByVal sPassword As String) As dbResult Implements IDeviceAll.AgentLogin
        Dim rCommand As dbPacket
        On Error GoTo Failure
        If m_Connected = False Then Return New dbResult("FAILURE", "NOSESSION")
        ' AgentLogin, AgentChangeState and AgentLogout all build the same kind of packet, with
        ' Device, Agent and a Command name, for m_Equipment.AgentCommand. Here the password
        ' travels as Pin.
        rCommand = New dbPacket("Packet")
        rCommand.Value("Device") = m_Device
        rCommand.Value("Agent") = sAgent
        rCommand.Value("AcdGroup") = sGroup
        rCommand.Value("Pin") = sPassword
        rCommand.Value("Command") = "AgentLogin"
        Return m_Equipment.AgentCommand(rCommand)
        Exit Function
Failure:
        DealError(Err.Description & " @ AgentLogin(" & sAgent & ")")
        Resume Next
    End Function
    Public Function AgentChangeState(ByVal sAgent As String, ByVal sState As String) As dbResult Implements IDeviceAll.AgentChangeState
        On Error GoTo Failure
        If m_Connected = False Then Return New dbResult("FAILURE", "NOSESSION")
        Dim rCommand As New dbPacket("Packet")
        rCommand.Value("Device") = m_Device
        rCommand.Value("Agent") = sAgent
        ' Only the agent and the new state are sent; no ACD group is included.
        rCommand.Value("AgentState") = sState
        rCommand.Value("Command") = "AgentChangeState"
        Return m_Equipment.AgentCommand(rCommand)
        Exit Function
Failure:
        DealError(Err.Description & " @ AgentChangeState(" & sAgent & "=" & sState & ")")
        Resume Next
    End Function
    Public Function AgentLogout(ByVal sAgent As String, ByVal sGroup As String) As dbResult Implements IDeviceAll.AgentLogout
        Dim rCommand As dbPacket
        On Error GoTo Failure
        If m_Connected = False Then Return New dbResult("FAILURE", "NOSESSION")
        rCommand = New dbPacket("Packet")
        rCommand.Value("Device") = m_Device
        rCommand.Value("Agent") = sAgent
        rCommand.Value("AcdGroup") = sGroup
        rCommand.Value("Command") = "AgentLogout"
        Return m_Equipment.AgentCommand(rCommand)
        Exit Function
Failure:
        DealError(Err.Description & " @ AgentLogout(" & sAgent & ")")
        Resume Next
    End Function
    Public Function Pickup(ByVal sNumber As String) As dbResult Implements IDeviceAll.Pickup
        On Error GoTo Failure
        If m_Connected = False Then Return New dbResult("FAILURE", "NOSESSION")
        ' The number is passed unchanged, without the ExternalNo rewrite that MakeCall applies.
        If Len(sNumber) = 0 Then Return New dbResult("FAILURE", "NODESTINATION")
        Return SendCommand(m_Device, "Pickup", "", "", sNumber)
        Exit Function
Failure:
        DealError(Err.Description & " @ Pickup(" & sNumber & ")")
        Resume Next
    End Function

    Public Function Answer(ConnectionId As String) As dbResult Implements IDeviceAll.Answer
        On Error GoTo Failure
        If Len(ConnectionId) = 0 Then Return New dbResult("FAILURE", "MISSINGPARAMETER")
        ' GetConnection is asked for this id with the state Ringing. If nothing is returned,
        ' NOENTITY is reported and no command is sent.
        If GetConnection(ConnectionId, "Ringing") Is Nothing Then Return New dbResult("FAILURE", "NOENTITY")
        Return SendCommand(m_Device, "Answer", ConnectionId)
        Exit Function
Failure:
        DealError(Err.Description & " @ Answer")
        Resume Next
    End Function
    Public Function Hangup(ConnectionId As String) As dbResult Implements IDeviceAll.Hangup
        On Error GoTo Failure
        If Len(ConnectionId) = 0 Then Return New dbResult("FAILURE", "MISSINGPARAMETER")
        ' Hangup, Hold and TransferBlind look the connection up with the state Connected, and
        ' Unhold with Held, returning NOENTITY before anything is sent.
        If GetConnection(ConnectionId, "Connected") Is Nothing Then Return New dbResult("FAILURE", "NOENTITY")
        Return SendCommand(m_Device, "Hangup", ConnectionId)
        Exit Function
Failure:
        DealError(Err.Description & " @ Hangup")
        Resume Next
    End Function

    Public Function Hold(ConnectionId As String) As dbResult Implements IDeviceAll.Hold
        On Error GoTo Failure
        If Len(ConnectionId) = 0 Then Return New dbResult("FAILURE", "MISSINGPARAMETER")
        If GetConnection(ConnectionId, "Connected") Is Nothing Then Return New dbResult("FAILURE", "NOENTITY")
        Return SendCommand(m_Device, "Hold", ConnectionId)
        Exit Function
Failure:
        DealError(Err.Description & " @ Hold")
        Resume Next
    End Function

    Public Function Unhold(ConnectionId As String) As dbResult Implements IDeviceAll.Unhold
        On Error GoTo Failure
        If Len(ConnectionId) = 0 Then Return New dbResult("FAILURE", "MISSINGPARAMETER")
        If GetConnection(ConnectionId, "Held") Is Nothing Then Return New dbResult("FAILURE", "NOENTITY")
        Return SendCommand(m_Device, "Unhold", ConnectionId)
        Exit Function
Failure:
        DealError(Err.Description & " @ Unhold")
        Resume Next
    End Function

    Public Function TransferBlind(ConnectionId As String, Number As String) As dbResult Implements IDeviceAll.TransferBlind
        On Error GoTo Failure
        If Len(ConnectionId) = 0 Then Return New dbResult("FAILURE", "MISSINGPARAMETER")
        If Len(Number) = 0 Then Return New dbResult("FAILURE", "NODESTINATION")
        If GetConnection(ConnectionId, "Connected") Is Nothing Then Return New dbResult("FAILURE", "NOENTITY")
        ' The connection id goes in the third argument, the fourth is left at its default, and the
        ' target number goes in the fifth.
        Return SendCommand(m_Device, "TransferBlind", ConnectionId, , Number)
        Exit Function
Failure:
        DealError(Err.Description & " @ TransferBlind(" & Number & ")")
        Resume Next
    End Function

#End Region


End Class
