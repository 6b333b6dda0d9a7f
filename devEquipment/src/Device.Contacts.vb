' Keeps a local contact store in m_Contacts, one sub-packet per contact keyed "Id" plus its id,
' and rewrites it in full as XML to m_ContactFile after each save or delete. SaveLocal precomputes
' the WordSearch and TelSearch strings that SearchLocal later matches against, and SaveLocal and
' DeleteLocal post CONTACTUPDATE or CONTACTREMOVE events. DoAction1 opens frmContact to show or
' create a contact. AddContact1 and FirstAddContact fill a call packet's Call\<type>Contact node
' with number, name and location, and FirstAddContact also reads and caches names in m_Directory.
' Every routine sends runtime errors to DealError and resumes at the next statement.
Imports UCClient
Imports System.Threading

Partial Public Class Device
    Implements UCClient.Interfaces.IDeviceAll
    Implements UCClient.Interfaces.IDevice

    ''' <summary>
    ''' Returns either the single contact named by Filter's Id, or every contact that contains all
    ''' the Who, Where and What terms and matches the Telephone filter, sorted by DisplayName. Empty
    ''' terms always match, because InStr with an empty search string returns 1. For example,
    ''' Who="smith" with Where and What blank gives "smith,,", and only "smith" actually filters.
    ''' </summary>
    Private Function SearchLocal(ByVal sType As String, ByVal Filter As dbPacket) As dbResult
        Dim Contact As dbPacket
        Dim Result As dbPacket
        Dim Entities As dbPacket
        Dim Match As Boolean
        Dim sId As String
        Dim MaxRows As Integer
        Dim sWord As String, sNums As String
        Dim sTel As String
        Dim Search As String

        On Error GoTo Failed
        MaxRows = Filter.Value("MaxRows", 0)
        sId = Filter.Value("Id")
        Search = Filter.Value("Who") & "," & Filter.Value("Where") & "," & Filter.Value("What")
        sTel = Filter.Value("Telephone")

        Result = New dbPacket("Result")
        Contact = Nothing
        Entities = Result.SubPacket("Entities", True)

        'If looking for a particular Id then return it
        If Len(sId) > 0 Then
            ' Only the text after the first colon is used as the key, so "Local:abc" looks up
            ' "Idabc".
            If InStr(sId, ":") > 0 Then
                sId = Mid(sId, InStr(sId & ":", ":") + 1)
            End If
            ' The Id path skips word matching, the NODATA check and sorting.
            Entities.Append(m_Contacts.SubPacket("Id" & sId).Clone(""))
            Return New dbResult("SUCCESS", Result)
        End If

        'Otherwise search in the WordSearch node of the XML for a partial match
        For Each Contact In m_Contacts.SubPackets
            'If all words are found then 
            Match = True
            For Each sWord In Search.Split(",")
                ' Matching is a case-insensitive substring test against WordSearch joined with
                ' TelSearch, so a term may hit part of a word or part of a number.
                If InStr(Contact.Value("WordSearch") & "," & Contact.Value("TelSearch"), sWord, CompareMethod.Text) = 0 Then
                    Match = False
                    Exit For
                End If
            Next
            If Match Then
                ' Wrapping sTel in commas forces a whole-number match against TelSearch's
                ' ",123,456," form. So "456" matches, but "45" does not. sTel is compared exactly
                ' as given and is not reduced to digits here.
                If Len(sTel) = 0 OrElse InStr(Contact.Value("TelSearch"), "," & sTel & ",", CompareMethod.Text) <> 0 Then
                    ' ShowText and DisplayName are set on the result of Clone, not on the entry
                    ' held in m_Contacts.
                    Contact = Contact.Clone("")
                    Contact.Value("ShowText") = QT("Show contact", False, "", "")
                    Contact.Value("DisplayName") = GetDisplayName(Contact)
                    Entities.Append(Contact)
                End If
            End If
        Next

        ' An empty search result is reported as FAILURE/NODATA rather than as an empty success.
        If Entities.Count() = 0 Then
            Return New dbResult("FAILURE", "NODATA")
        End If
        Entities.Sort("DisplayName", True)
        Return New dbResult("SUCCESS", Result)

' Logs the error with the routine name and resumes at the statement after the one that failed.
Failed:
        DealError(Err.Description & "  @  SearchLocal")
        Resume Next

    End Function

    Private Function DeleteLocal(ByVal sType As String, ByVal sEntityId As String) As dbResult
        On Error GoTo Failed

        ' Blanks the contact's entry in the store, then writes the whole store back to the file.
        m_Contacts.Value("Id" & sEntityId) = ""
        ' Inline error checking here lets a file write failure return FAILURE/UNDERLYING to the
        ' caller, and CONTACTREMOVE is then not posted.
        On Error Resume Next
        My.Computer.FileSystem.WriteAllText(m_ContactFile, m_Contacts.OuterXml, False)
        If Err.Number <> 0 Then
            DealError(Err.Description & " @ DeleteLocal")
            Return New dbResult("FAILURE", "UNDERLYING", Err.Description)
        End If
        On Error GoTo Failed
        ' The removal event carries only the contact's Id.
        PostEvent("CONTACTREMOVE", New dbPacket("Packet", "Id=" & sEntityId))
        Return New dbResult("SUCCESS")

Failed:
        DealError(Err.Description & " @ DeleteLocal")
        Resume Next
    End Function

    ''' <summary>
    ''' Builds a frmContact with the shared translator, then prepares it for SHOWCONTACT or
    ''' CREATECONTACT. Any other action is passed to DoAction1Custom, and the form built here is not
    ''' shown.
    ''' </summary>
    Private Function DoAction1(ByVal sAction As String, ByVal sContactId As String, ByVal xValues As dbPacket) As dbResult
        Dim sTel As String
        Dim Contact As frmContact

        On Error GoTo Failed

        Contact = New frmContact
        Contact.m_Translate = m_Translate

        Select Case UCase(sAction)
            Case "SHOWCONTACT"
                ' Fails before any form is shown when no contact id is given.
                If Len(sContactId) = 0 Then Return New dbResult("FAILURE", "MISSINGPARAMETER")
                Contact.m_device = Me
                Contact.Id = sContactId
                Contact.Packet = xValues

            Case "CREATECONTACT"
                Contact.m_device = Me
                Contact.Packet = New dbPacket
                If xValues IsNot Nothing Then
                    sTel = Trim(xValues.Value("DisplayTel")) 'Use DisplayTel so toll code is taken into account
                    ' DisplayTel is preferred. When it contains "+", as in "+12345", or is empty,
                    ' the raw Tel is used instead.
                    If InStr(sTel, "+") > 0 Or Len(sTel) = 0 Then sTel = xValues.Value("Tel")
                    Contact.Packet.Value("Telephone\Phone1") = sTel
                    ' The town is prefilled from the area name only when the location is not
                    ' marked NonGeographic.
                    If IsFalse(xValues.Value("Location\Area\NonGeographic")) Then Contact.Packet.Value("Address\Main\Town") = xValues.Value("Location\Area\Name")
                End If

            Case Else
                Return DoAction1Custom(sAction, sContactId, xValues)
        End Select


        Contact.Show()
        ' Setting TopMost on and then off brings the window above other windows without leaving it
        ' pinned there.
        Contact.TopMost = True
        Contact.TopMost = False
        Contact.BringToFront()

        Return New dbResult("SUCCESS")

Failed:
        DealError(Err.Description & " @ DoAction1")
        Resume Next
    End Function

    ''' <summary>
    ''' Saves only CONTACT entities. It adds the search strings, assigns an id when none is given,
    ''' stores a clone, writes the file, posts CONTACTUPDATE, and asks every connection to refresh.
    ''' </summary>
    Private Function SaveLocal(ByVal sType As String, ByVal sEntityId As String, ByVal xValues As dbPacket)
        Dim Conn As Connection
        Dim sNums As String
        Dim Address As dbPacket
        On Error GoTo Failed

        If UCase(sType) <> "CONTACT" Then Return New dbResult("FAILURE", "WRONGTYPE")

        'Build the TelSearch
        sNums = ","
        ' The leading comma and the comma after each number give TelSearch the ",123,456," shape
        ' that SearchLocal relies on for whole-number matches.
        For Each Address In xValues.SubPacket("Telephone").SubPackets
            sNums = sNums & DigitsOnly(Address.InnerText, False) & ","
        Next
        ' The search fields are written into the caller's xValues, so the returned packet and the
        ' CONTACTUPDATE event both carry TelSearch and WordSearch.
        xValues.Value("TelSearch") = sNums

        'Also build a WordSearch string for use in the searches
        xValues.Value("WordSearch") = WordsOnly(xValues.Value("Contact") & "," & xValues.Value("Company") & "," & xValues.Value("Address\Main\Street") & "," & _
            xValues.Value("Address\Main\Town") & "," & xValues.Value("Address\Main\PostalCode") & "," & xValues.Value("Notes"), True)

        ' An empty id means a new contact and gets a fresh GUID. An existing id replaces that
        ' contact's stored entry.
        If Len(sEntityId) = 0 Then sEntityId = GetGuid(False)
        xValues.Value("Id") = sEntityId
        m_Contacts.SubPacket("Id" & sEntityId, True) = xValues.Clone("")
        On Error Resume Next
        My.Computer.FileSystem.WriteAllText(m_ContactFile, m_Contacts.OuterXml, False)
        If Err.Number <> 0 Then
            DealError(Err.Description & " @ SaveLocal")
            Return New dbResult("FAILURE", "UNDERLYING", Err.Description)
        End If
        On Error GoTo Failed
        xValues.Value("Id") = sEntityId
        PostEvent("CONTACTUPDATE", xValues)

        'Contacts will have changed so we need to regenerate the phonebook incase called number is affected
        SyncLock m_ConnectionsLock
            ' Holding m_ConnectionsLock keeps Connections from changing while it is enumerated.
            ' Null slots are skipped, and each connection gets an event with its current State and
            ' Refresh=1.
            For Each Conn In Connections
                If Conn Is Nothing Then Continue For
                PostConnectionEvent(Conn.Id, CStr(Conn.Value("State")), New dbPacket("", "Refresh=1"))
            Next
        End SyncLock

        Return New dbResult("SUCCESS", xValues)

Failed:
        DealError(Err.Description & " @ SaveLocal")
        Resume Next
    End Function

    ''' <summary>
    ''' Reports NODATA when the stored entry for the id is missing or has no children.
    ''' </summary>
    Private Function GetLocalContactData(ByVal sType As String, ByVal sContactId As String) As dbResult
        Dim Contact As dbPacket

        On Error GoTo Failed

        Contact = m_Contacts.SubPacket("Id" & sContactId).Clone("")
        If Contact Is Nothing OrElse Contact.Count = 0 Then
            Return New dbResult("FAILURE", "NODATA")
        Else
            Return New dbResult("SUCCESS", Contact)
        End If

Failed:
        DealError(Err.Description & " @ GetLocalContactData")
        Resume Next

    End Function

    ''' <summary>
    ''' Takes the number and name from the flat &lt;type&gt;Tel and &lt;type&gt;Name fields, or else
    ''' from Call\&lt;type&gt;Contact. It does nothing when neither holds a number.
    ''' </summary>
    Private Sub AddContact1(ByVal xPacket As dbPacket, ByVal sType As String)
        Dim sTel As String
        Dim sName As String
        Dim CallContact As dbPacket

        On Error GoTo Failed
        sTel = xPacket.Value(sType & "Tel")
        sName = xPacket.Value(sType & "Name")

        If Len(sTel) = 0 Then
            sTel = xPacket.Value("Call\" & sType & "Contact\Tel")
        End If
        If Len(sName) = 0 Then
            sName = xPacket.Value("Call\" & sType & "Contact\Name")
        End If

        If Len(sTel) = 0 Then Exit Sub
        CallContact = xPacket.SubPacket("Call\" & sType & "Contact", True)

        ' Any number longer than m_MaxExtLength, measured with its non-digit characters, counts as
        ' external. With m_MaxExtLength 4, "12345" gets a Location, and an unnamed caller gets "("
        ' + location name + ")".
        If Len(sTel) > m_MaxExtLength Then
            CallContact.Value("External") = "1"
            CallContact.SubPacket("Location", True) = Areas.GetLocation(sTel, m_LocationId, True)
            If Len(sName) = 0 Then sName = "(" & CallContact.Value("Location\DisplayName") & ")"
        End If
        CallContact.Value("Tel") = sTel
        CallContact.Value("Name") = sName
        ' DisplayTel falls back to the raw number when no Location\DisplayTel exists.
        CallContact.Value("DisplayTel") = CallContact.Value("Location\DisplayTel", sTel)
        If Len(sName) > 0 Then
            CallContact.Value("DisplayName") = sName
        Else
            CallContact.Value("DisplayName") = CallContact.Value("Location\DisplayName")
        End If
        Exit Sub

Failed:
        DealError(Err.Description & " @ AddContact1")
        Resume Next

    End Sub

    ''' <summary>
    ''' Works like AddContact1, but also resolves the name and department through m_Directory.
    ''' </summary>
    Public Sub FirstAddContact(ByVal xPacket As dbPacket, ByVal sType As String)
        Dim sTel As String
        Dim sName As String
        Dim sDept As String
        Dim CallContact As dbPacket

        On Error GoTo Failed

        sTel = xPacket.Value(sType & "Tel")
        sName = xPacket.Value(sType & "Name")
        sDept = ""

        If Len(sTel) = 0 Then sTel = xPacket.Value("Call\" & sType & "Contact\Tel")
        If Len(sName) = 0 Then sName = xPacket.Value("Call\" & sType & "Contact\Name")
        If Len(sTel) = 0 Then Exit Sub

        Dim sNonExUCTel As String = Replace(sTel, "+", "") 'strips leading + in EUCode "+12345" since dirs that store E164 for intl contacts don't store the +)
        CallContact = xPacket.SubPacket("Call\" & sType & "Contact", True)

        'Check the directory for a name
        If Len(m_Directory.Value("Dev" & sNonExUCTel & "\Name")) > 0 Then
            'Look in the directory for the name of the external number, if present override default name
            sName = m_Directory.Value("Dev" & sNonExUCTel & "\Name") 'external call from contact would flicker "Show Contact" with ext #
            sDept = m_Directory.Value("Dev" & sNonExUCTel & "\Department")
        ElseIf Len(sName) > 0 Then
            m_Directory.Value("Tmp" & sNonExUCTel) = sName
        Else
            sName = m_Directory.Value("Tmp" & sNonExUCTel)
        End If

        ' Length is counted on digits only here, and numbers that begin with * or # are never
        ' marked external.
        If Len(DigitsOnly(sTel, False)) > m_MaxExtLength Then
            'This is set whether or not a name is provided by either the device or directory.
            If InStr("*#", Left(sTel, 1)) = 0 Then
                CallContact.Value("External") = "1"
                CallContact.SubPacket("Location", True) = Areas.GetLocation(sTel, m_LocationId, True)
                If Len(sName) = 0 Then sName = "(" & CallContact.Value("Location\DisplayName") & ")"
                ' A location with no display name would give "()", so the translated "Unknown" is
                ' shown instead.
                If sName = "()" Then sName = "(" & QT("Unknown", False, "", "") & ")"
            End If
        End If
        CallContact.Value("Tel") = sTel
        CallContact.Value("Name") = sName 'CLI from the device UC or directory or unknown
        CallContact.Value("Department") = sDept
        CallContact.Value("DisplayTel") = CallContact.Value("Location\DisplayTel", sTel)
        If Len(sName) > 0 Then
            CallContact.Value("DisplayName") = sName
        Else
            CallContact.Value("DisplayName") = CallContact.Value("Location\DisplayName")
        End If
        Exit Sub

Failed:
        DealError(Err.Description & "  @  dev.FirstAddContact")
        Resume Next
    End Sub

    ''' <summary>
    ''' Decodes the password on a clone, so the caller's Config keeps its encoded value, then hands
    ''' the copy to InitializeBase.
    ''' </summary>
    Public Function Initialize(ByVal Config As dbPacket) As dbResult Implements UCClient.Interfaces.IDevice.Initialize
        Dim xConfig As dbPacket

        On Error GoTo Failed

        xConfig = Config.Clone("")
        xConfig.Value("Password") = DecodeText(xConfig.Value("Password"))
        Return InitializeBase(xConfig)

Failed:
        DealError(Err.Description & " @ Initialize")
        Resume Next
    End Function

End Class
