' Handles local contacts for the device. DoAction1 opens a contact form to show or prefill a
' contact. SaveLocal adds search fields to a contact, stores it in m_Contacts under "Id" plus its
' id, writes the whole set to m_ContactFile and tells listeners and connections.
' GetLocalContactData reads an entry back by the same key. AddContact1 and FirstAddContact fill a
' call's Call\<type>Contact sub-packet with tel, name and display values. Most methods use On
' Error GoTo L0, which reports through DealError and then resumes at the statement after the one
' that failed.
Imports UCClient

Imports System.Management
Imports Microsoft.Win32

Partial Public Class Device
    Implements Interfaces.IDeviceTelephony, Interfaces.IDeviceMessaging, Interfaces.IDevicePeers, Interfaces.IDeviceContacts, Interfaces.IDeviceVideo, PortSIP.SIPCallbackEvents, Interfaces.IDevice
    ''' <summary>
    ''' Declared WithEvents so that Handles clauses in this class can receive the watcher's events.
    ''' </summary>
    Private WithEvents m_MediaConnectWatcher As System.Management.ManagementEventWatcher

    ''' <summary>
    ''' SHOWCONTACT needs a non-empty id and otherwise returns FAILURE/MISSINGPARAMETER.
    ''' CREATECONTACT starts an empty packet and prefills it from xValues. Any other action goes to
    ''' DoAction1Custom before a form is shown.
    ''' </summary>
    Private Function DoAction1(sAction As String, sContactId As String, xValues As dbPacket) As dbResult
        On Error GoTo L0
        Dim frmC As New frmContact
        Dim sTel As String

        frmC.m_Translate = m_Translate
        Select Case UCase(sAction)
            Case "SHOWCONTACT"
                If Len(sContactId) = 0 Then Return New dbResult("FAILURE", "MISSINGPARAMETER")
                frmC.m_device = Me
                frmC.Id = sContactId
                frmC.Packet = xValues
            Case "CREATECONTACT"
                frmC.m_device = Me
                frmC.Packet = New dbPacket
                If xValues IsNot Nothing Then
                    sTel = Trim(xValues.Value("DisplayTel"))
                    ' The formatted DisplayTel is used only when it has no "+" and is not blank.
                    ' For example, "+1 555" falls back to the raw Tel value.
                    If InStr(sTel, "+") > 0 Or Len(sTel) = 0 Then sTel = xValues.Value("Tel")
                    frmC.Packet.Value("Telephone\Phone1") = sTel
                    ' The town is copied only when the caller's area is not marked non-geographic.
                    If IsFalse(xValues.Value("Location\Area\NonGeographic")) Then
                        frmC.Packet.Value("Address\Main\Town") = xValues.Value("Location\Area\Name")
                    End If
                End If
            Case Else
                Return DoAction1Custom(sAction, sContactId, xValues)
        End Select
        frmC.Show()
        ' Setting TopMost on and then off raises the form above other windows once, without
        ' keeping it pinned on top.
        frmC.TopMost = True
        frmC.TopMost = False
        frmC.BringToFront()
        Return New dbResult("SUCCESS")
' After logging, Resume Next continues with the next statement, so a failure does not stop the
' function by itself.
L0:
        DealError(Err.Description & " @ DoAction1")
        Resume Next
    End Function
    Private Function SaveLocal(sType As String, sEntityId As String, xValues As dbPacket)
        'xValues contains the new contact data
        'save the contact into the xml file
        On Error GoTo L0
        Dim sAll, sTel As String
        Dim xtel As dbPacket
        Dim eConn As Connection

        If UCase(sType) <> "CONTACT" Then Return New dbResult("FAILURE", "WRONGTYPE")

        ' TelSearch becomes a comma-bounded list such as ",a,b,", one entry per telephone
        ' sub-packet after DigitsOnly. Each number has a comma on both sides, and a contact with
        ' no telephones gives ",".
        sAll = ","
        For Each xtel In xValues.SubPacket("Telephone").SubPackets
            sTel = xtel.InnerText
            sAll = sAll & DigitsOnly(sTel, False) & ","
        Next
        xValues.Value("TelSearch") = sAll
        xValues.Value("WordSearch") = WordsOnly(xValues.Value("Contact") & "," & xValues.Value("Company") & "," & xValues.Value("Address\Main\Street") & "," & xValues.Value("Address\Main\Town") & "," & xValues.Value("Address\Main\PostalCode") & "," & xValues.Value("Notes"), True)

        ' An empty id means a new contact, so a GUID is generated as its key.
        If Len(sEntityId) = 0 Then 'create Id
            sEntityId = GetGuid(False)
        End If
        xValues.Value("Id") = sEntityId

        ' This uses the same "Id" key that GetLocalContactData reads, so saving an existing id
        ' replaces that entry.
        m_Contacts.SubPacket("Id" & sEntityId, True) = xValues.Clone("")
        ' Inline error checking is used for the write, so a disk failure returns
        ' FAILURE/UNDERLYING instead of resuming past it. The whole contact set overwrites the
        ' file.
        On Error Resume Next
        My.Computer.FileSystem.WriteAllText(m_ContactFile, m_Contacts.OuterXml, False)
        If Err.Number <> 0 Then
            DealError(Err.Description & " @ SaveLocal")
            Return New dbResult("FAILURE", "UNDERLYING", Err.Description)
        End If
        On Error GoTo L0

        xValues.Value("Id") = sEntityId 'reset for event

        PostEvent("CONTACTUPDATE", xValues)

        ' Connection slots may be Nothing. The connections are locked so they are not changed
        ' while the refresh is sent.
        SyncLock m_ConnectionsLock
            For Each eConn In Connections
                If eConn Is Nothing Then Continue For
                ' Each live connection gets a Refresh=1 event carrying its current State.
                PostConnectionEvent(eConn.Id, eConn.Value("State"), New dbPacket("", "Refresh=1"))
            Next
        End SyncLock

        Return New dbResult("SUCCESS", xValues)
L0:
        DealError(Err.Description & " @ SaveLocal")
        Resume Next
    End Function
    Private Function GetLocalContactData(sType As String, sContactId As String) As dbResult
        On Error GoTo L0
        Dim xPacket As dbPacket
        xPacket = m_Contacts.SubPacket("Id" & sContactId).Clone("")
        ' A missing entry or an empty packet both give FAILURE/NODATA.
        If xPacket Is Nothing OrElse xPacket.Count = 0 Then
            GetLocalContactData = New dbResult("FAILURE", "NODATA")
            Exit Function
        End If
        GetLocalContactData = New dbResult("SUCCESS", xPacket)
        Exit Function
L0:
        DealError(Err.Description & " @ GetLocalContactData")
        Resume Next
    End Function
    ''' <summary>
    ''' Reads &lt;type&gt;Tel and &lt;type&gt;Name, falling back to the Call\&lt;type&gt;Contact
    ''' values, and does nothing when no tel is found. A tel longer than m_MaxExtLength is marked
    ''' External and given a Location, and an empty name becomes "(" plus the location's display
    ''' name plus ")".
    ''' </summary>
    Private Sub AddContact1(xPacket As dbPacket, sType As String)
        On Error GoTo L0
        Dim sTel, sName As String
        Dim xContact As dbPacket
        sTel = xPacket.Value(sType & "Tel")
        sName = xPacket.Value(sType & "Name")
        If Len(sTel) = 0 Then sTel = xPacket.Value("Call\" & sType & "Contact\Tel")
        If Len(sName) = 0 Then sName = xPacket.Value("Call\" & sType & "Contact\Name")
        If Len(sTel) = 0 Then Exit Sub
        xContact = xPacket.SubPacket("Call\" & sType & "Contact", True)
        If Len(sTel) > m_MaxExtLength Then
            xContact.Value("External") = "1"
            xContact.SubPacket("Location", True) = GetLocation(sTel, m_LocationId, True)
            If Len(sName) = 0 Then sName = "(" & xContact.Value("Location\DisplayName") & ")"
        End If
        xContact.Value("Tel") = sTel
        xContact.Value("Name") = sName
        xContact.Value("DisplayTel") = xContact.Value("Location\DisplayTel", sTel)
        If Len(sName) > 0 Then
            xContact.Value("DisplayName") = sName
        Else
            xContact.Value("DisplayName") = xContact.Value("Location\DisplayName")
        End If
        Exit Sub
L0:
        DealError(Err.Description & " @ AddContact1")
        Resume Next
    End Sub
    ''' <summary>
    ''' The name comes first from m_Directory under "Dev" plus the tel without "+", which also
    ''' supplies the department. For example, "+123" is looked up at Dev123\Name. Without a
    ''' directory entry, a supplied name is cached under "Tmp" plus the number, or an earlier cached
    ''' name is reused.
    ''' </summary>
    Public Sub FirstAddContact(xPacket As dbPacket, sType As String)
        On Error GoTo L0
        Dim sTel, sName, sDepart, sLookup As String
        Dim xContact As dbPacket
        sTel = xPacket.Value(sType & "Tel")
        sName = xPacket.Value(sType & "Name")
        sDepart = ""
        If Len(sTel) = 0 Then sTel = xPacket.Value("Call\" & sType & "Contact\Tel")
        If Len(sName) = 0 Then sName = xPacket.Value("Call\" & sType & "Contact\Name")
        If Len(sTel) = 0 Then Exit Sub
        sLookup = Replace(sTel, "+", "")
        xContact = xPacket.SubPacket("Call\" & sType & "Contact", True)
        If Len(m_Directory.Value("Dev" & sLookup & "\Name")) > 0 Then
            sName = m_Directory.Value("Dev" & sLookup & "\Name")
            sDepart = m_Directory.Value("Dev" & sLookup & "\Department")
        Else
            If Len(sName) > 0 Then 'cache the name
                m_Directory.Value("Tmp" & sLookup) = sName
            Else
                sName = m_Directory.Value("Tmp" & sLookup)
            End If
        End If
        ' This length test counts digits only, unlike AddContact1, which counts the raw string
        ' length.
        If Len(DigitsOnly(sTel, False)) > m_MaxExtLength Then
            ' A tel starting with * or # is never marked External, even when it is long. sTel is
            ' non-empty here, so Left always returns one character.
            If InStr("*#", Left(sTel, 1)) Then

            Else
                xContact.Value("External") = "1"
                xContact.SubPacket("Location", True) = GetLocation(sTel, m_LocationId, True)
                If Len(sName) = 0 Then sName = "(" & xContact.Value("Location\DisplayName") & ")"
                ' When the location has no display name, the empty "()" is replaced by the
                ' translated "Unknown".
                If sName = "()" Then sName = "(" & QT("Unknown", False, "", "") & ")"
            End If
        End If
        xContact.Value("Tel") = sTel
        xContact.Value("Name") = sName
        xContact.Value("Department") = sDepart
        xContact.Value("DisplayTel") = xContact.Value("Location\DisplayTel", sTel)
        If Len(sName) > 0 Then
            xContact.Value("DisplayName") = sName
        Else
            xContact.Value("DisplayName") = xContact.Value("Location\DisplayName")
        End If
        Exit Sub
L0:
        DealError(Err.Description & "  @  dev.FirstAddContact")
        Resume Next
    End Sub
    Public Function Initialize(Config As dbPacket) As dbResult Implements Interfaces.IDevice.Initialize
        On Error GoTo L0
        ' All setup is delegated to InitializeBase with the given Config.
        Return InitializeBase(Config)
L0:
        DealError(Err.Description & " @ Initialize")
        Resume Next
    End Function
End Class
