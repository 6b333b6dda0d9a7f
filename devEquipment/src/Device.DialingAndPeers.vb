' Computes a device's combined call state from the shared connection list and publishes it to the
' directory and to peer listeners. It also converts dialed numbers into the form the line must
' dial, using either country-specific rules or TAPI address translation. The file implements the
' IDeviceAll members for contact actions, recording control and peer monitoring. RecalcState reads
' m_AllConnections under m_AllConnectionsLock and writes both m_Data (for this object's own device
' only) and the Dev-prefixed directory packets that GetPeer, GetPeers, MonitorPeer and
' UnmonitorPeer later read. When the DeviceAb branding value is set, contact actions and lookups
' go through m_Equipment.FeatureCommand instead of local data.
Option Strict Off
Option Explicit On
Imports System.Data
Imports System.Drawing
Imports System.Threading

Partial Public Class Device
    Implements UCClient.Interfaces.IDeviceAll
    Implements UCClient.Interfaces.IDevice

    ''' <summary>
    ''' Size of the fixed part of the translate-output structure; ExternalNoTapi uses it both to
    ''' size the buffer and to turn reported offsets into positions within mem.
    ''' </summary>
    Private Const LINETRANSLATEOUTPUT_FIXEDSIZE As Integer = 40

    ''' <summary>
    ''' Takes the state, direction and contact of the highest-weighted connection for the device
    ''' (RINGING 4, HELD 3, OFFHOOK 2, anything else 1). With no counted connection the device is
    ''' ONHOOK with empty direction and contact. Only a strictly greater weight replaces the current
    ''' pick, so on a tie the first connection found wins. Example: one OFFHOOK and one RINGING
    ''' connection give RINGING.
    ''' </summary>
    Public Sub RecalcState(ByVal sDevice As String)
        On Error GoTo DoError

        'Calculate from the data in the local m_AllConnections array that holds all entries
        'from all devices
        Dim i As Integer
        Dim iWeight As Integer
        Dim sDeviceState As String
        Dim sDirectionState As String
        Dim sContactState As String

        sDeviceState = "ONHOOK"
        sDirectionState = ""
        sContactState = ""
        iWeight = 0

        ' A device of % returns before any state is computed or any event is posted.
        If sDevice = "%" Then Exit Sub
        ' Cuts at the first @, so 201@host and 201 match the same connections; the appended @
        ' makes this a no-op when there is none.
        sDevice = Left(sDevice, InStr(sDevice & "@", "@") - 1)

        SyncLock m_AllConnectionsLock
            For Each clsConx As clsConnection In m_AllConnections
                ' Only entries with a non-empty Connection value count toward the state.
                If (Not clsConx Is Nothing) AndAlso (Len(clsConx.Connection) <> 0) Then
                    If clsConx.Device = sDevice Then
                        Select Case clsConx.DeviceState
                            Case "RINGING"
                                i = 4
                            Case "HELD"
                                i = 3
                            Case "OFFHOOK"
                                i = 2
                            Case Else
                                i = 1
                        End Select

                        If i > iWeight Then
                            sDeviceState = clsConx.DeviceState
                            iWeight = i
                            sDirectionState = clsConx.DirectionState
                            sContactState = clsConx.ContactState
                        End If
                    End If
                End If
            Next clsConx
        End SyncLock

        Dim xDevice As UCClient.dbPacket = m_Directory.SubPacket("Dev" & sDevice, True)

        ' Only the device this object owns raises a state event and updates m_Data; every device,
        ' its own included, is written to its directory packet below.
        If sDevice = m_Device Then
            PostStateEvent(sDeviceState, "")
            m_Data.Value("DirectionState") = sDirectionState
            m_Data.Value("ContactState") = sContactState
        End If

        ' On BroadSoft equipment any non-empty direction is reduced to N, but only in the
        ' directory copy, because m_Data above has already received the original value.
        If UCase(m_Config.Value("Equipment")) = "EQUBROADSOFT" Then
            If Len(sDirectionState) > 0 Then
                sDirectionState = "N"
            End If
        End If

        xDevice.Value("DirectionState", True) = sDirectionState
        xDevice.Value("ContactState", True) = sContactState

        ' Or evaluates both sides, so the peer event is posted when the stored State differs or
        ' when the packet's Count is above zero. State is written before cloning so listeners see
        ' the new value.
        If xDevice.Value("State", Nothing) <> sDeviceState Or xDevice.Count > 0 Then
            xDevice.Value("State") = sDeviceState
            PostPeerEvent("Dev" & sDevice, sDevice, CStr(xDevice.Value("Name")), sDeviceState, xDevice.Clone(""))
        End If

        Exit Sub

DoError:
        DealError(Err.Description & "  @  devEquipment.RecalcState")

        Resume Next
    End Sub

    ''' <summary>
    ''' Differs from ExternalNo: it does not rewrite the international access code to + form, call
    ''' FixInternational, cut x or comma suffixes, or apply the country rules for an empty access
    ''' prefix. Numbers no longer than m_MaxExtLength and * codes are returned unchanged.
    ''' </summary>
    Private Function ExternalNo_Old(ByVal sDest As String) As String
        On Error GoTo DoError

        'Convert the destination number into the external number required by this device
        If Len(sDest) > m_MaxExtLength Then
            If Left(sDest, 1) <> "*" Then 'If this is an FAC then dont process it
                If Left(sDest, 1) = "+" Then
                    sDest = m_InternationalAccess & Mid(sDest, 2)
                End If

                sDest = DigitsOnly(sDest, False)

                'Africa does not use the trunk prefix in domestic calls, so if this is a domestic call, remove the
                'trunk prefix (if present) or add the standard access prefix
                If Left(sDest, Len(m_InternationalAccess & m_CountryCode)) = m_InternationalAccess & m_CountryCode Then
                    'Drop international access code and country code  leaving just the area code and trunc
                    sDest = Mid(sDest, Len(m_InternationalAccess & m_CountryCode) + 1)
                    If Left(sDest, Len(m_StdAccess)) <> m_StdAccess Then
                        sDest = m_StdAccess & sDest
                    End If
                End If

                ' The number is treated as carrying the standard access code unless it begins with
                ' the international access code.
                Dim sInt As String = m_StdAccess

                'Se decide si es std o internattional
                If Left(sDest, Len(m_InternationalAccess)) = m_InternationalAccess Then
                    sInt = m_InternationalAccess
                End If

                ' On every path below the result ends up starting with the trunk code; when the
                ' trunk code is the start of the chosen access code, trunk plus international
                ' access also counts as already present.
                If m_TrunkAccess = Left(sInt, Len(m_TrunkAccess)) Then
                    If Left(sDest, Len(m_TrunkAccess & m_InternationalAccess)) <> m_TrunkAccess & m_InternationalAccess Then
                        sDest = m_TrunkAccess & sDest
                    End If
                ElseIf Left(sDest, Len(m_TrunkAccess)) <> m_TrunkAccess Then
                    sDest = m_TrunkAccess & sDest
                End If


            End If
        End If

        ExternalNo_Old = sDest

        Exit Function

DoError:
        DealError(Err.Description & "  @  ExternalNo")

        Resume Next
    End Function

    ''' <summary>
    ''' Short internal numbers (up to m_MaxExtLength) and * feature codes pass through unchanged.
    ''' Other numbers are put in + form for FixInternational, returned to access-code form, cut at
    ''' suffixes and passed through DigitsOnly. Country-specific prefix rules then decide the final
    ''' digits.
    ''' </summary>
    Public Function ExternalNo(ByVal sDest As String) As String
        On Error GoTo DoError

        ' With TapiRules set, none of the rules below run and TAPI translation alone decides the
        ' result.
        If Not m_Branding2 Is Nothing Then
            If IsTrue(m_Branding2.GetInteger("TapiRules", 0)) Then
                Return ExternalNoTapi(sDest)
            End If
        End If

        'Convert the destination number into the external number required by this device
        If Len(sDest) > m_MaxExtLength Then
            If Left(sDest, 1) <> "*" Then 'If this is an FAC then dont process it

                ' The length check matters because Left with length 0 matches every number.
                ' Example: with code 011, 01144207 becomes +44207, so FixInternational always sees
                ' one form.
                If Len(m_InternationalAccess) > 0 Then
                    If Left(sDest, Len(m_InternationalAccess)) = m_InternationalAccess Then
                        sDest = "+" & Mid(sDest, Len(m_InternationalAccess) + 1)
                    End If
                End If

                If Left(sDest, 1) = "+" Then
                    sDest = FixInternational(sDest)
                End If

                If Left(sDest, 1) = "+" Then
                    sDest = m_InternationalAccess & Mid(sDest, 2)
                End If

                ' Keeps text up to and including the first x (in any case), then the first comma,
                ' which drops what follows such as an extension. With no marker, the appended
                ' sentinel makes InStr point past the end, so the whole string is kept.
                sDest = Left(sDest, InStr(sDest & "x", "x", CompareMethod.Text))
                sDest = Left(sDest, InStr(sDest & ",", ","))

                sDest = DigitsOnly(sDest, False)

                'Africa does not use the trunk prefix in domestic calls, so if this is a domestic call, remove the
                'trunk prefix (if present) or add the standard access prefix
                If Left(sDest, Len(m_InternationalAccess & m_CountryCode)) = m_InternationalAccess & m_CountryCode Then
                    'Drop international access code and country code  leaving just the area code and trunc
                    sDest = Mid(sDest, Len(m_InternationalAccess & m_CountryCode) + 1)
                    If Left(sDest, Len(m_StdAccess)) <> m_StdAccess Then
                        sDest = m_StdAccess & sDest
                    End If
                End If

                Dim sInt As String = m_StdAccess
                'Se decide si es std o internattional
                If Left(sDest, Len(m_InternationalAccess)) = m_InternationalAccess Then
                    sInt = m_InternationalAccess
                End If


                ' sInt is empty only when the standard access code is empty and the number did not
                ' start with the international code. After whichever country rule runs, the trunk
                ' code is prepended.
                If Len(sInt) = 0 Then 'Implies country code is x
                    If m_CountryCode = "x" Then
                        If Len(m_TrunkAccess) > 0 Then
                            If Left(sDest, Len(m_TrunkAccess)) = m_TrunkAccess Then
                                sDest = Mid(sDest, Len(m_TrunkAccess) + 1)
                            End If
                        End If
                        ' For country x, a number that is 10 digits long after trunk stripping
                        ' gets a leading 1.
                        If Len(sDest) = 10 Then sDest = "1" & sDest
                    ElseIf m_CountryCode = "1" Then


                        If Not Len(m_TrunkAccess) = 0 Then
                            If Left(sDest, Len(m_TrunkAccess)) = m_TrunkAccess Then
                                ' The trunk code is removed only if at least 10 digits remain.
                                ' Example: with trunk 9, 92125551234 (11 characters) becomes
                                ' 2125551234.
                                If Len(sDest) >= Len(m_TrunkAccess) + 10 Then sDest = Mid(sDest, Len(m_TrunkAccess) + 1)
                            End If
                        End If

                        If Len(sDest) = 10 Then
                            ' For 10-digit numbers, sInt is reused as a marker for the dialing
                            ' decision that follows.
                            sInt = ""

                            ' A * here means every 10-digit number is dialed as is.
                            If m_LocalAreas = "*" Then

                                'Next Priority: Check and mark if it is a regional rated area
                            ElseIf Len(m_LocalAreas) > 0 Then

                                Dim sArea As String

                                ' m_LocalAreas is a comma-separated list of prefixes, and empty
                                ' items are skipped. The first match marks the call local and,
                                ' when m_DialingRule starts with 7, drops the first three digits.
                                ' With no match the number gets a leading 1.
                                For Each sArea In m_LocalAreas.Split(",")
                                    If Len(sArea) Then
                                        If Left(sDest, Len(sArea)) = sArea Then
                                            sInt = "L" 'for later use

                                            'Remove Area Code from Dest No if it is Local Dial Rule
                                            If Left(m_DialingRule, 1) = "7" Then sDest = Mid(sDest, 4)
                                            Exit For
                                        End If
                                    End If
                                Next sArea

                                If Len(sInt) = 0 Then
                                    sDest = "1" & sDest
                                End If

                            Else
                                'Check and mark if home area code
                                If Left(sDest, 3) = m_AreaCode Then
                                    ' m_DialingRule gives the rule for the home area in its first
                                    ' character and for overlay codes in its second. Example: with
                                    ' rule 7D and area 212, 2125551234 becomes 5551234. A matching
                                    ' overlay number keeps all 10 digits, and any other number
                                    ' gets a leading 1.
                                    sInt = Left(m_DialingRule, 1)

                                ElseIf InStr(m_OverlayCode, Left(sDest, 3)) > 0 Then
                                    sInt = Mid(m_DialingRule, 2, 1)
                                End If
                                Select Case sInt
                                Case "7"
                                    sDest = Mid(sDest, 4) 'Remove Area Code from Dest No
                                Case "D"
                                Case Else
                                    sDest = "1" & sDest
                                End Select
                            End If
                        End If
                    ElseIf m_CountryCode = "7" Then
                        ' For country 7, the trunk code is removed, a leading 88 is cut to one 8,
                        ' and the home area code is stripped; anything still longer than 7 digits
                        ' gets a leading 8. Example: with area 495, 4951234567 becomes 1234567.
                        If Not Len(m_TrunkAccess) = 0 Then
                            If Left(sDest, Len(m_TrunkAccess)) = m_TrunkAccess Then
                                sDest = Mid(sDest, Len(m_TrunkAccess) + 1)
                            End If
                        End If
                        If Left(sDest, 2) = "88" Then sDest = Mid(sDest, 2)
                        If Left(sDest, Len(m_AreaCode)) = m_AreaCode Then sDest = Mid(sDest, Len(m_AreaCode) + 1)
                        If Len(sDest) > 7 Then sDest = "8" & sDest
                    End If
                    sDest = m_TrunkAccess & sDest
                ElseIf m_TrunkAccess = Left(sInt, Len(m_TrunkAccess)) And Len(m_TrunkAccess) > 0 Then
                    If Left(sDest, Len(m_TrunkAccess & m_InternationalAccess)) <> m_TrunkAccess & m_InternationalAccess Then
                        sDest = m_TrunkAccess & sDest
                    End If
                ElseIf Left(sDest, Len(m_TrunkAccess)) <> m_TrunkAccess Then
                    sDest = m_TrunkAccess & sDest
                ElseIf m_TrunkAccess = "0" And m_CountryCode = "39" Then
                    'Italy trunk coding
                    sDest = m_TrunkAccess & sDest
                End If
            End If
        End If

        Return sDest

DoError:
        DealError(Err.Description & "  @  ExternalNo")

        Resume Next
    End Function

    ''' <summary>
    ''' Asks TAPI lineTranslateAddress for the displayable form of the number and returns it
    ''' trimmed; any non-zero result returns sDest unchanged.
    ''' </summary>
    Public Function ExternalNoTapi(ByVal sDest As String) As String
        On Error GoTo DoError

        Dim lpInfo As New LINETRANSLATEOUTPUT
        ' mem is the 200-character variable area after the fixed part, so the total size given is
        ' 40 + 200 = 240.
        lpInfo.mem = Space(200)
        lpInfo.dwTotalSize = 240

        Dim iResult As Integer = -1
        iResult = lineTranslateAddress(0, 0, &H20000, sDest, 0, 0, lpInfo)
        If iResult = 0 Then
            ' The reported offset counts from the start of the structure, so subtracting the fixed
            ' size and adding 1 gives the 1-based position in mem. Example: offset 40 reads from
            ' mem's first character.
            ExternalNoTapi = Trim(Mid(lpInfo.mem, lpInfo.dwDisplayableStringOffset - LINETRANSLATEOUTPUT_FIXEDSIZE + 1, lpInfo.dwDisplayableStringSize))
        Else
            ExternalNoTapi = sDest
        End If

        Exit Function

DoError:
        DealError(Err.Description & "  @  ExternalNo")

        Resume Next
    End Function


    ' Returns the named picture through the two-argument overload, with no state.
    Public Function GetPicture(ByVal sPicture As String) As System.Drawing.Image Implements UCClient.Interfaces.IDeviceAll.GetPicture
        Return GetPicture(sPicture, "")
    End Function

    ''' <summary>
    ''' Caching is not supported, and all three cache members return FAILURE with
    ''' COMMANDNOTSUPPORTED.
    ''' </summary>
    Public Function CacheRecord() As UCClient.dbResult Implements UCClient.Interfaces.IDeviceAll.CacheRecord
        Return New UCClient.dbResult("FAILURE", "COMMANDNOTSUPPORTED")
    End Function

    Public Function CacheStart(ByVal sType As String) As UCClient.dbResult Implements UCClient.Interfaces.IDeviceAll.CacheStart
        Return New UCClient.dbResult("FAILURE", "COMMANDNOTSUPPORTED")
    End Function

    Public Function CacheStop() As UCClient.dbResult Implements UCClient.Interfaces.IDeviceAll.CacheStop
        Return New UCClient.dbResult("FAILURE", "COMMANDNOTSUPPORTED")
    End Function

    Public Function DoAction(ByVal sAction As String, ByVal sContactId As String) As UCClient.dbResult Implements UCClient.Interfaces.IDeviceAll.DoAction
        ' Passes an empty packet, not Nothing, to the three-argument overload.
        Return DoAction(sAction, sContactId, New UCClient.dbPacket)
    End Function

    ''' <summary>
    ''' With DeviceAb set, the caller's values are replaced by the first entity FeatureCommand
    ''' returns for this action and contact id, and only Tel is carried over. Either way
    ''' FirstDoAction performs the action.
    ''' </summary>
    Public Function DoAction(ByVal sAction As String, ByVal sContactId As String, ByVal xValues As UCClient.dbPacket) As UCClient.dbResult Implements UCClient.Interfaces.IDeviceAll.DoAction
        On Error GoTo DoError

        ' GetInteger's result is used as a Boolean here, so any non-zero value enables the lookup.
        If Not m_Branding2 Is Nothing AndAlso m_Branding2.GetInteger("DeviceAb", 0) Then
            Dim xFilter As New UCClient.dbPacket
            If xValues Is Nothing Then xValues = New UCClient.dbPacket
            ' Tel is read before xValues is replaced so the caller's number survives the swap.
            Dim sTel As String = xValues.Value("Tel")

            xFilter.Value("Feature") = sAction
            xFilter.Value("Filter\Id") = sContactId

            xValues = m_Equipment.FeatureCommand(xFilter).FirstEntity
            xValues.Value("Tel") = sTel
        End If

        Return FirstDoAction(sAction, sContactId, xValues)

DoError:
        DealError(Err.Description & "  @  dev.DoAction")

        Resume Next
    End Function

    ''' <summary>
    ''' With DeviceAb set, the equipment is asked for a Search filtered by contact id, and its first
    ''' entity is wrapped as SUCCESS; otherwise local contact data answers.
    ''' </summary>
    Public Function GetContactData(ByVal sType As String, ByVal sContactId As String) As UCClient.dbResult Implements UCClient.Interfaces.IDeviceAll.GetContactData
        On Error GoTo DoError

        If Not m_Branding2 Is Nothing AndAlso m_Branding2.GetInteger("DeviceAb", 0) Then
            Dim xFilter As New UCClient.dbPacket

            xFilter.Value("Feature") = "Search"
            xFilter.Value("Filter\Id") = sContactId

            Return New UCClient.dbResult("SUCCESS", m_Equipment.FeatureCommand(xFilter).FirstEntity)
        Else
            Return GetLocalContactData(sType, sContactId)
        End If

DoError:
        DealError(Err.Description & "  @  dev.GetContactData")

        Resume Next
    End Function

    ''' <summary>
    ''' Rejects an empty id with MISSINGPARAMETER and an id with no Connected connection with
    ''' NOENTITY; only then is the command sent for this object's own device.
    ''' </summary>
    Public Function RecordResume(ByVal ConnectionId As String) As UCClient.dbResult Implements UCClient.Interfaces.IDeviceAll.RecordResume
        On Error GoTo DoError

        If Len(ConnectionId) = 0 Then
            Return New UCClient.dbResult("FAILURE", "MISSINGPARAMETER")
        End If

        If GetConnection(ConnectionId, "Connected") Is Nothing Then
            Return New UCClient.dbResult("FAILURE", "NOENTITY")
        End If

        Return SendCommand(m_Device, "RecordResume", ConnectionId, "", "")

DoError:
        DealError(Err.Description & "  @  dev.RecordResume")

        Resume Next
    End Function

    ''' <summary>
    ''' Same checks as RecordResume, sending RecordSuspend instead.
    ''' </summary>
    Public Function RecordSuspend(ByVal ConnectionId As String) As UCClient.dbResult Implements UCClient.Interfaces.IDeviceAll.RecordSuspend
        On Error GoTo DoError

        If Len(ConnectionId) = 0 Then
            Return New UCClient.dbResult("FAILURE", "MISSINGPARAMETER")
        End If

        If GetConnection(ConnectionId, "Connected") Is Nothing Then
            Return New UCClient.dbResult("FAILURE", "NOENTITY")
        End If

        Return SendCommand(m_Device, "RecordSuspend", ConnectionId, "", "")

DoError:
        DealError(Err.Description & "  @  dev.RecordSuspend")

        Resume Next
    End Function


    ''' <summary>
    ''' Accepting and requesting peers are not supported; AcceptPeer and RequestPeer both return
    ''' FAILURE with COMMANDNOTSUPPORTED.
    ''' </summary>
    Public Function AcceptPeer(ByVal sShortName As String, ByVal bAccept As Boolean) As UCClient.dbResult Implements UCClient.Interfaces.IDeviceAll.AcceptPeer
        On Error GoTo DoError

        Return New UCClient.dbResult("FAILURE", "COMMANDNOTSUPPORTED")

DoError:
        DealError(Err.Description & "  @  dev.AcceptPeer")

        Resume Next
    End Function

    ''' <summary>
    ''' Looks the id up first as given, then with the Dev prefix that RecalcState writes under, so
    ''' 201 and Dev201 find the same entry. Empty or unknown ids return Nothing.
    ''' </summary>
    Public Function GetPeer(ByVal sId As String) As UCClient.dbPacket Implements UCClient.Interfaces.IDeviceAll.GetPeer
        On Error GoTo DoError

        If Len(sId) = 0 Then Return Nothing

        Dim xDev As UCClient.dbPacket = m_Directory.SubPacket(sId)
        If Not xDev.Valid Then xDev = m_Directory.SubPacket("Dev" & sId)
        If Not xDev.Valid Then Return Nothing

        Return xDev.Clone("")

DoError:
        DealError(Err.Description & "  @  dev.AcceptPeer")

        Resume Next
    End Function

    Public Function GetPeers() As UCClient.dbPacket Implements UCClient.Interfaces.IDeviceAll.GetPeers
        On Error GoTo DoError

        Return GetPeers(New UCClient.dbFilter("All", ""))

DoError:
        DealError(Err.Description & "  @  dev.AcceptPeer")

        Resume Next
    End Function

    Public Function GetPeers(ByVal Filter As UCClient.dbPacket) As UCClient.dbPacket Implements UCClient.Interfaces.IDeviceAll.GetPeers
        On Error GoTo DoError

        Dim xPeers As New UCClient.dbPacket("Peers")
        ' Only Condition.Or\ShortName is used for matching. An empty value matches every entry,
        ' because InStr with an empty search string returns 1.
        Dim sFilter As String = Filter.Value("Condition.Or\ShortName")
        Dim sItem As String

        For Each xDev As UCClient.dbPacket In m_Directory.SubPackets
            ' The ,,, separators stop a filter from matching across the join of short name and
            ' name. The match is case-insensitive and can hit either field.
            sItem = xDev.Value("ShortName") & ",,," & xDev.Value("Name") & ",,,"

            If InStr(sItem, sFilter, CompareMethod.Text) Then
                ' Entries flagged Ignore are left out even when they match.
                If Not IsTrue(xDev.Value("Ignore")) Then
                    xPeers.Append(xDev.Clone(""))
                End If
            End If
        Next xDev

        Return xPeers

DoError:
        DealError(Err.Description & "  @  dev.AcceptPeer")

        Resume Next
    End Function

    ''' <summary>
    ''' Monitors the peer by short name, takes a snapshot of it, and records it in the
    ''' comma-delimited m_PeerMonitors list that UnmonitorPeer trims.
    ''' </summary>
    Public Function MonitorPeer(ByVal sId As String) As UCClient.dbResult Implements UCClient.Interfaces.IDeviceAll.MonitorPeer
        On Error GoTo DoError

        Dim xDev As UCClient.dbPacket = GetPeer(sId)
        If xDev Is Nothing Then Return New UCClient.dbResult("FAILURE", "NOENTITY")

        m_Equipment.Monitor(xDev.Value("ShortName"), "DE", "")
        m_Equipment.Snapshot(xDev.Value("ShortName"))
        ' Removing any existing ,name, before appending keeps each name in the list once; the
        ' comparison is case-sensitive. Example: ,201,202, monitoring 201 again gives ,202,201,.
        m_PeerMonitors = Replace(m_PeerMonitors, "," & xDev.Value("ShortName") & ",", ",", 1, -1, CompareMethod.Binary) & xDev.Value("ShortName") & ","

        Return New UCClient.dbResult("SUCCESS")

DoError:
        DealError(Err.Description & "  @  dev.AcceptPeer")

        Resume Next
    End Function


    Public Function RequestPeer(ByVal sShortName As String, ByVal sMessage As String) As UCClient.dbResult Implements UCClient.Interfaces.IDeviceAll.RequestPeer
        On Error GoTo DoError

        Return New UCClient.dbResult("FAILURE", "COMMANDNOTSUPPORTED")

DoError:
        DealError(Err.Description & "  @  dev.AcceptPeer")

        Resume Next
    End Function

    Public Function UnmonitorPeer(ByVal sId As String) As UCClient.dbResult Implements UCClient.Interfaces.IDeviceAll.UnmonitorPeer
        On Error GoTo DoError

        Dim xDev As UCClient.dbPacket = GetPeer(sId)
        If xDev Is Nothing Then Return New UCClient.dbResult("FAILURE", "NOENTITY")

        m_Equipment.Unmonitor(xDev.Value("ShortName"), "")
        ' Replacing ,name, with a single comma keeps the delimiters around the neighbouring names.
        ' Example: removing 202 from ,202,201, gives ,201,.
        m_PeerMonitors = Replace(m_PeerMonitors, "," & xDev.Value("ShortName") & ",", ",", 1, -1, CompareMethod.Binary)

        Return New UCClient.dbResult("SUCCESS")

DoError:
        DealError(Err.Description & "  @  dev.AcceptPeer")

        Resume Next
    End Function

    'Implement the Following Interfaces as a part of the Circle's Pull Model for Rc and Vm
    'In most cases they are to be implemented by the BroadSoft Xsi and TVT Devices.
    Public Function GetMessages(ByVal Filter As UCClient.dbPacket, ByVal iMaxRows As Integer, ByVal iPageNo As Integer) As UCClient.dbResult Implements UCClient.Interfaces.IDeviceAll.GetMessages
        On Error GoTo DoError

        Return New UCClient.dbResult("SUCCESS", "NotWritten")

DoError:
        DealError(Err.Description & "  @  dev.GetMessages")

        Resume Next
    End Function

    Public Function GetThreads(ByVal Filter As UCClient.dbPacket, ByVal iMaxRows As Integer, ByVal iPageNo As Integer) As UCClient.dbResult Implements UCClient.Interfaces.IDeviceAll.GetThreads
        On Error GoTo DoError

        Return New UCClient.dbResult("SUCCESS", "NotWritten")

DoError:
        DealError(Err.Description & "  @  dev.GetThreads")

        Resume Next
    End Function

    Public Function SendMessage(ByVal Destination As String, ByVal Packet As UCClient.dbPacket) As UCClient.dbResult Implements UCClient.Interfaces.IDeviceAll.SendMessage
        On Error GoTo DoError

        Return New UCClient.dbResult("SUCCESS", "NotWritten")

DoError:
        DealError(Err.Description & "  @  dev.SendMessage")

        Resume Next
    End Function

    Public Function SetRead(ByVal sEntityType As String, ByVal sMessageId As String, ByVal bRead As Boolean) As UCClient.dbResult Implements UCClient.Interfaces.IDeviceAll.SetRead
        On Error GoTo DoError

        Return New UCClient.dbResult("SUCCESS", "NotWritten")

DoError:
        DealError(Err.Description & "  @  dev.SetRead")

        Resume Next
    End Function

End Class
