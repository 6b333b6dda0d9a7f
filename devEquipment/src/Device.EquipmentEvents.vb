Option Strict Off
Option Explicit On

Imports UCClient.Interfaces
Imports System.Xml

Partial Public Class Device
    Implements IDeviceAll


    ''' <summary>
    ''' Handles every equipment packet by switching on the upper-cased Entity and then Event values,
    ''' so matching ignores case. A runtime error in any step goes to vbErrorHandler, which logs it
    ''' through DealError and resumes at the following statement, so one failing lookup does not
    ''' abort the rest of the branch.
    ''' </summary>
    Private Sub m_Equipment_EquipmentEvent(ByVal Packet As UCClient.dbPacket) Handles m_Equipment.EquipmentEvent
        On Error GoTo vbErrorHandler
        Select Case UCase(Packet.Value("Entity"))
            Case "EQUIPMENT"
                Select Case UCase(Packet.Value("Event"))
                    Case "INFORMATION"
                        AppendLog(Packet.Value("Values\Text"))
                    Case "READY"
                        If (Len(m_Device) = 0) Or (m_Device = "%") Then
                            'No Expected Device
                            'So take current
                            m_Device = Packet.Value("ShortName")
                        End If
                        ' m_Ready is set before the migration and license checks and stays True
                        ' even when the license check below exits early; the DIRECTORY case reads
                        ' it to decide whether to repost READY.
                        m_Ready = True
                        ' The migration dialog runs only when contacts exist, the branding
                        ' DeviceAb flag is true and the registry value Migration under
                        ' HKCU\Software\UC reads as 0. A missing value uses the default "0", and
                        ' Val of a non-numeric value also gives 0.
                        If (m_Contacts.Count > 0) Then
                            If IsTrue(m_Branding2.GetInteger("DeviceAb", 0)) Then
                                If Val(My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\UC", "Migration", "0")) = 0 Then
                                    Dim frmMigrate As New devEquipment.frmMigrate
                                    frmMigrate.frmInvoke = UCClientUI.UCClientUi.gfrmDial 'this form is just used as the invoke target no Form is shown
                                    frmMigrate.m_device = Me
                                    frmMigrate.ShowDialogInvoke() 'this causes the function to sit here and wait for the migration to finish
                                End If
                            End If
                        End If
                        Dim Loc As String
                        ' The equipment's LocationNumber is resolved by Areas into a location
                        ' packet that supplies the country and area values logged below.
                        Loc = m_Equipment.GetProperty("LocationNumber")
                        Dim xLoc As dbPacket
                        xLoc = Areas.GetLocationFromTel(Loc)

                        ' Only when m_DeviceLocation is set are the dialing fields (country, area,
                        ' access codes, dialing rule, overlay and local areas) copied from the
                        ' location packet. Otherwise the location is only logged.
                        If m_DeviceLocation Then
                            '- Init All Location specific codes... So they work!
                            m_LocationId = xLoc.Value("Area\Id") 'Now set before create call.
                            Areas.AddLocation(m_LocationId)

                            ' DisplayTel is taken from the entry Areas returns for this number and
                            ' m_LocationId, so AddLocation must run first.
                            xLoc.Value("DisplayTel") = Areas.GetLocation(Loc, m_LocationId, False).Value("DisplayTel")

                            m_Location = xLoc

                            m_CountryCode = xLoc.Value("Country\Code")
                            m_AreaCode = xLoc.Value("LocationArea")
                            m_InternationalAccess = xLoc.Value("Country\InternationalAccess", "")
                            m_StdAccess = xLoc.Value("Country\StdAccess", "")
                            m_DialingRule = xLoc.Value("Area\DialingRule", "")
                            m_OverlayCode = xLoc.Value("Area\OverlayCode", "")
                            m_LocalAreas = xLoc.Value("Area\LocalAreas", "")
                            AppendLog(QT("Number:") & " " & xLoc.Value("DisplayTel"))
                        End If
                        ' The whole "Location:" plus country name string goes through QT as a
                        ' single text, not just the label.
                        AppendLog(QT("Country:") & " " & xLoc.Value("Country\Code") & " - " &
                                   QT("Location:" & xLoc.Value("Country\Name")))

                        ' The area line is logged only when the location has a non-empty
                        ' LocationArea.
                        If Len(xLoc.Value("LocationArea")) > 0 Then
                            AppendLog(QT("Area code:") & " " & " " &
                                       xLoc.Value("LocationArea") & " - " &
                                       QT("Location:" & xLoc.Value("Area\Name")))
                        End If

                        ' The license check runs only when the branding Licensing text equals
                        ' "SERVICECHECK", the same text that is passed as the second argument.
                        If m_Branding2.GetText("Licensing", "SERVICECHECK") = "SERVICECHECK" Then
                            'Check License
                            Dim sError As String = ""
                            ' A non-empty Serial in the registry selects the online ServiceCheck.
                            ' Otherwise the local trial check through LicenseCheck is used.
                            If Len(My.Computer.Registry.GetValue(RegistryKey, "Serial", "")) > 0 Then
                                Dim xResponse As dbResult = ServiceCheck()
                                If xResponse.Success Then
                                    If InStr(Command(), "-licove", vbTextCompare) > 0 Then 'LicenseOverride
                                        m_Config.Value("LicenseAllocated") = m_Config.Value("LicenseRequired")
                                    End If

                                    Dim sDate As String = xResponse.Value("ExpiryDate")
                                    If Len(sDate) > 0 Then
                                        Dim xDate As Date = Nothing
                                        ' With Option Strict Off the string converts implicitly.
                                        ' If conversion fails, the error handler resumes at the
                                        ' next line with xDate still Nothing, so the expiry test
                                        ' is skipped.
                                        xDate = sDate
                                        If xDate <> Nothing Then
                                            ' A past expiry stops startup through licerror.
                                            ' Otherwise, an expiry 5 days away gives DateDiff 5,
                                            ' which is within 7, so a warning is posted and
                                            ' startup continues.
                                            If Now > xDate Then
                                                sError = QT("The license has expired.") & " " & QT("Please obtain a license for continued use.")
                                                GoTo licerror
                                            ElseIf DateDiff(DateInterval.Day, Now, xDate) <= 7 Then
                                                PostEventError(QT("The license expires on <1>", False, xDate))
                                            End If
                                        End If
                                    End If
                                    If Len(xResponse.Value("LicenseAllocated")) > 0 Then
                                        m_Config.Value("LicenseAllocated") = xResponse.Value("LicenseAllocated")
                                    End If
                                Else
                                    ' On a failed service check, -licove both grants the required
                                    ' license count and suppresses the error.
                                    If InStr(Command(), "-licove", vbTextCompare) > 0 Then 'LicenseOverride
                                        m_Config.Value("LicenseAllocated") = m_Config.Value("LicenseRequired")
                                    Else
                                        ' The service's ErrorText is used as the QT template, with
                                        ' the application display name as its substitution value.
                                        sError = QT(xResponse.ErrorText, False,
                                                m_Branding2.GetText("ApplicationDisplayName", ""))
                                    End If

                                End If
                            Else
                                ' LicenseCheck returning -1 reports that a trial could not be
                                ' issued. Returning 1 jumps to licerror with sError still empty,
                                ' so nothing happens. Any other value falls through to the
                                ' trial-expired message.
                                Select Case LicenseCheck()
                                    Case -1
                                        sError = QT("Could not issue trial.") & " " & QT("Trying running as an administrator.")
                                        GoTo licerror
                                    Case 1
                                        GoTo licerror 'License OK
                                End Select

                                sError = QT("The trial has expired.") & " " & QT("Please obtain a license for continued use.")
                            End If
' Reached both by falling through and by GoTo; an empty sError means the license passed.
licerror:                   If Len(sError) > 0 Then
                                AppendLog(sError)
                                ' NOLICENSE and FAILED are posted before m_State becomes
                                ' NOLICENSE. The ERROR and disconnect branches test that state so
                                ' later events do not replace the license failure. Exit Sub skips
                                ' the READY event.
                                PostStateEvent("NOLICENSE")
                                PostStateEvent("FAILED")
                                m_State = "NOLICENSE"
                                m_Equipment.Disconnect()
                                PostEventError(sError)
                                Exit Sub
                            End If
                        End If
                        ' READY is posted only when the license passed or the check is disabled by
                        ' branding.
                        PostEvent("READY")
                    Case "DIRECTORY"
                        ' Extensions and Agents are merged separately; AddDirectory returns at
                        ' once for a missing sub-packet.
                        AddDirectory(Packet.SubPacket("Extensions"))
                        AddDirectory(Packet.SubPacket("Agents"))
                        ' READY is reposted only after the equipment has reported READY, so
                        ' listeners pick up the changed directory.
                        If m_Ready Then
                            PostEvent("READY")
                        End If
                    Case "ERROR"
                        ' After a license failure, equipment errors are dropped so the license
                        ' error remains the last one reported.
                        If m_State = "NOLICENSE" Then Exit Sub
                        RaiseDeviceEvent(Packet)
                    Case "UPDATE"
                        If Packet.HasValue("Values\State") Then
                            Dim bConnected As Boolean = (UCase(Packet.Value("Values\State")) = "CONNECTED")
                            ' Only a change from disconnected to connected reloads the directory
                            ' and starts monitoring; repeated CONNECTED updates do nothing here.
                            If bConnected And (Not m_Connected) Then
                                Dim xDirectory As dbResult = m_Equipment.GetDirectory()
                                If xDirectory.Success Then
                                    ' A fresh Directory packet replaces the old one only when
                                    ' GetDirectory succeeds, dropping stale entries. This path
                                    ' loads Extensions only.
                                    m_Directory = New dbPacket("Directory")
                                    AddDirectory(xDirectory.Packet.SubPacket("Extensions"))
                                End If
                                SetEquipConnected(bConnected)
                                m_Capabilities = GetProperty("Capabilities")

                                ' The configured device is monitored and snapshotted first, then
                                ' each comma-separated peer. Empty items, as in "A,,B" or a
                                ' trailing comma, have zero length and are skipped.
                                m_Equipment.Monitor(m_Config.Value("Device"), "DE")
                                m_Equipment.Snapshot(m_Config.Value("Device"))
                                For Each sDev As String In m_PeerMonitors.Split(","c)
                                    If Len(sDev) Then
                                        m_Equipment.Monitor(sDev, "DE")
                                        m_Equipment.Snapshot(sDev)
                                    End If
                                Next
                            ElseIf Not bConnected Then
                                SetEquipConnected(bConnected)
                                If (m_State <> "NOLICENSE") Then 'Don't override licesne fail status
                                    PostStateEvent("FAILED")
                                End If
                            End If
                        End If
                End Select
            Case "DEVICE"
                Select Case UCase(Packet.Value("Event"))
                    Case "UPDATE"
                        Dim sDevice As String = Packet.Value("Device")
                        ' Updates for the "%" device are ignored.
                        If sDevice <> "%" Then
                            ' For the own device, the partial update is merged into m_Data and
                            ' posted. Packet is then replaced with a clone of the accumulated
                            ' data, so the directory and peer event below carry the full record.
                            If m_Device = sDevice Then
                                m_Data.Merge(Packet)
                                If Packet.HasValue("State") Then PostStateEvent(Packet.Value("State"))
                                PostEvent("ACCOUNTUPDATE", Packet) 'this is new
                                Packet = m_Data.Clone
                            End If

                            ' The directory key is built as in AddDirectory, for example "+441"
                            ' gives "Dev_441". The $OCI device's state is not stored.
                            If Packet.HasValue("State") And sDevice <> "$OCI" Then m_Directory.Value("Dev" & Replace(sDevice, "+", "_") & "\State") = Packet.Value("State")
                            PostPeerEvent("Dev" & sDevice, sDevice, Packet.Value("Name"), Packet.Value("State"), Packet)

                        End If

                    Case "RECORDINGPAUSED", "RECORDINGRESUMED"
                        RaiseDeviceEvent(Packet)
                End Select

            Case "CONNECTION"
                Select Case UCase(Packet.Value("Event"))
                    Case "UPDATE"
                        ' Direction is cut to its first letter, for example "Incoming" becomes
                        ' "I", matching the single letters used below.
                        Packet.Value("Direction") = Left(Packet.Value("Direction"), 1)
                        '-Remove the Call details, don't want that here.
                        SyncLock m_AllConnectionsLock
                            ' m_AllConnectionsLock serialises this array search with the REMOVE
                            ' branch, which clears slots under the same lock.
                            Packet.Remove("Call")
                            FirstAddContact(Packet, "Caller")
                            FirstAddContact(Packet, "Called")
                            Dim i As Integer
                            ' iNext records the first empty slot met during the search, or stays
                            ' -1 if there is none.
                            Dim iNext As Integer = -1

                            For i = 0 To UBound(m_AllConnections)
                                If m_AllConnections(i) Is Nothing Then
                                    If iNext = -1 Then iNext = i
                                Else
                                    ' For a known connection id, the stored start time (or now, if
                                    ' it has none) and the stored direction are kept, then the
                                    ' stored entry takes the packet's content. Exit For leaves i
                                    ' at that slot.
                                    If (m_AllConnections(i).Value("Connection") = Packet.Value("Connection")) Then
                                        'Identical Connections
                                        Packet.Value("Call\Start") = m_AllConnections(i).Value("Call\Start", Now.ToUniversalTime) 'Now updating from the MC.
                                        Packet.Value("Direction") = m_AllConnections(i).Value("Direction")
                                        m_AllConnections(i).XmlElement("") = Packet.XmlElement("")
                                        Exit For
                                    End If
                                End If
                            Next
                            ' i passes UBound only when the loop ends without a match. With no
                            ' free slot the array grows by ten: if UBound is 9, then i is 10, the
                            ' ReDim gives UBound 19 and the entry goes into slot 10. Otherwise the
                            ' first gap is reused.
                            If i > UBound(m_AllConnections) Then
                                If iNext = -1 Then
                                    ReDim Preserve m_AllConnections(i + 9)
                                    iNext = i
                                Else
                                    i = iNext
                                End If
                                ' A new connection starts now (UTC) and counts as missed until a
                                ' CONNECTED state clears the flag below.
                                Packet.Value("Call\Start") = Now.ToUniversalTime
                                Packet.Value("Missed") = "1"
                                Packet.Value("Call\Missed") = "1" ' we assume we have missed the connection
                                m_AllConnections(iNext) = New clsConnection
                                m_AllConnections(iNext).XmlElement("") = Packet.XmlElement("")
                            End If
                            ' Direction is inferred only if still missing. Ringing means incoming,
                            ' and dialing, dial tone, network or ringback mean outgoing. For other
                            ' states the device is compared with the called and caller numbers,
                            ' and an empty string is stored when neither matches.
                            If m_AllConnections(i).HasValue("Direction") = False Then
                                Dim xdir As String = ""
                                Select Case UCase(m_AllConnections(i).Value("State"))
                                    Case "RINGING"
                                        xdir = "I"
                                    Case "DIALING", "DIALTONE", "NETWORK", "RINGBACK"
                                        xdir = "O"
                                    Case Else
                                        If m_AllConnections(i).Value("CalledTel") = Packet.Value("Device") Then
                                            xdir = "I"
                                        ElseIf m_AllConnections(i).Value("CallerTel") = Packet.Value("Device") Then
                                            xdir = "O"
                                        End If
                                End Select
                                m_AllConnections(i).Value("Direction") = xdir
                            End If
                        End SyncLock

                        If Packet.Value("State") = "CONNECTED" Then
                            Packet.Value("Missed") = "0"
                            Packet.Value("Call\Missed") = "0" ' we have made the connection
                        End If
                        ' Only the own device's connections are posted. Duration is in seconds
                        ' from Call\Start to now, both UTC: a start at 10:00:00 with now at
                        ' 10:01:30 gives 90.
                        If Packet.Value("Device") = m_Device Then
                            SyncLock mrSync
                                Packet.Value("Call\DurationTotal") = DateDiff(DateInterval.Second, CDate(Packet.Value("Call\Start", Now.ToUniversalTime)), Now.ToUniversalTime)
                                Packet.Value("Call\External") = "1"
                                PostConnectionEvent(Packet.Value("Connection"), Packet.Value("State"), Packet)
                            End SyncLock
                        End If
                    Case "REMOVE"
                        SyncLock m_AllConnectionsLock
                            ' The matching slot is set to Nothing and left as a gap for the UPDATE
                            ' branch to reuse; the array never shrinks.
                            For i As Integer = 0 To UBound(m_AllConnections)
                                If m_AllConnections(i) Is Nothing Then Continue For
                                If (m_AllConnections(i).Value("Connection") = Packet.Value("Connection")) Then
                                    m_AllConnections(i) = Nothing
                                    Exit For
                                End If
                            Next
                        End SyncLock
                        If Packet.Value("Device") = m_Device Then
                            SyncLock mrSync
                                ' The own device is told the connection is CLEARED with no packet.
                                PostConnectionEvent(Packet.Value("Connection"), "CLEARED", Nothing)
                            End SyncLock
                        End If

                End Select
                ' State is recalculated for the packet's device after every CONNECTION event,
                ' including events for other devices.
                RecalcState(Packet.Value("Device"))
        End Select
        Exit Sub
vbErrorHandler:
        DealError(Err.Description & "  @  m_Equipment_EquipmentEvent")
        Resume Next

    End Sub

    ''' <summary>
    ''' Merges device entries into m_Directory, keyed as "Dev" plus ShortName with "+" replaced by
    ''' "_". Entries without a ShortName are skipped. New entries are added silently, and changed
    ''' ones replace the stored entry and raise a peer event. The own device's entry is also merged
    ''' into m_Data.
    ''' </summary>
    Public Sub AddDirectory(ByVal xDir As dbPacket)
        On Error GoTo vbErrorHandler
        If xDir Is Nothing Then Exit Sub
        For Each xDev As dbPacket In xDir.SubPackets
            If Len(xDev.Value("ShortName")) = 0 Then Continue For
            Dim id As String = "Dev" & Replace(xDev.Value("ShortName"), "+", "_")
            ' Id and CurrentTel are set before the comparison below, and stored entries received
            ' the same fields when they were added, so an unchanged device compares equal.
            xDev.Value("Id") = id
            xDev.Value("CurrentTel") = xDev.Value("ShortName")
            If m_Directory.HasValue(id) Then
                Dim old As String = m_Directory.SubPacket(id).InnerXml
                If old <> xDev.InnerXml Then
                    m_Directory.SubPacket(id) = xDev
                    PostPeerEvent(xDev.Id, xDev.Value("ShortName"), xDev.Value("Name"), "", xDev)
                End If
            Else
                m_Directory.SubPacket(id) = xDev
            End If
            If m_Device = xDev.Value("ShortName") Then
                m_Data.Merge(xDev)
            End If

        Next

        Exit Sub
vbErrorHandler:
        ' An error is logged and the loop resumes at the next statement, so one bad entry does not
        ' stop the rest.
        DealError(Err.Description & "  @  devEquipment.AddDirectory")
        Resume Next
    End Sub

End Class
