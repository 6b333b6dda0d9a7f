' Provides the local call history and contact list for the Device class, alongside the fields it
' shares with the rest of the class. FirstLoad sets up the state the other methods read. It opens
' a SQLite call store, taking its path from the registry, the command line or a default, and
' creates the file when it is missing. It also loads the contacts packet from XML. FirstWriteCall
' stores a finished call and posts CONNECTIONCOMPLETE, and FirstGetCalls reads history back from
' the PBX feature or the store, naming numbers through m_Directory and SearchLocal. FirstDoAction
' opens the contact form, and DeleteLocal clears a contact, rewrites the XML file and posts
' CONTACTREMOVE.
Imports System.Runtime.InteropServices
Imports UCClient
Imports Microsoft
Imports devSip.PortSIP

Imports System.IO
Imports System.Threading
Imports System.Management
Imports System.Security.Cryptography

Partial Public Class Device
    Implements UCClient.Interfaces.IDeviceTelephony
    Implements UCClient.Interfaces.IDeviceMessaging
    Implements UCClient.Interfaces.IDevicePeers
    Implements UCClient.Interfaces.IDeviceContacts
    Implements UCClient.Interfaces.IDeviceVideo
    Implements PortSIP.SIPCallbackEvents
    Implements UCClient.Interfaces.IDevice


#Region "First Party Contact"
    ''' <summary>
    ''' SQLite connection to the call-history file, opened by FirstLoad. FirstWriteCall and
    ''' FirstGetCalls do nothing useful while it is Nothing.
    ''' </summary>
    Private gContactCache As Mono.Data.Sqlite.SqliteConnection


#Region "First Party Feature"

    Private m_LocationId As Long
    ''' <summary>
    ''' Path of the contacts XML under ApplicationData\Device-&lt;Id&gt;, set by FirstLoad and
    ''' rewritten by DeleteLocal.
    ''' </summary>
    Private m_ContactFile As String
    ''' <summary>
    ''' In-memory contacts packet whose sub-packets are keyed "Id" &amp; contact id. After FirstLoad
    ''' completes, it holds at least an empty "Contacts" packet.
    ''' </summary>
    Private m_Contacts As UCClient.dbPacket
    Private m_Device As String
    Friend m_Translate As UCClient.Translation

    Private Sub FirstLoad()
        ' The GoTo below skips the handler on the normal path. Any later error is logged with the
        ' method name and execution resumes at the statement after the failing one, so the method
        ' carries on rather than aborting.
        On Error GoTo OnError
        GoTo EndSub
OnError:
        Common.DealError(Err.Description & "  @  DeviceFirst.FirstLoad")
        Resume Next
EndSub:

        ' Folder name shared by the default cache path, the XML path and the resource copy, e.g.
        ' Id "7" gives "Device-7".
        Dim sAppId As String = "Device-" & Id
        m_ContactFile = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\" & sAppId & "\Contacts.xml"

        'Pick up contact cache
        Dim sCacheFile As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\UC", "CallHistory", "")
        ' Used only when the registry value is empty. "-callhistory=" is 13 characters long, and
        ' it is appended before searching so that InStr always finds a match. For
        ' "-callhistory=C:\h.db -x" the match is at 1 and Mid starts at 14, giving "C:\h.db -x".
        ' When the switch is absent, Mid starts past the end and returns "".
        If Len(sCacheFile) = 0 Then sCacheFile = Trim(Mid(Command(), InStr(Command() & "-callhistory=", "-callhistory=") + 13))
        sCacheFile = Environment.ExpandEnvironmentVariables(sCacheFile)
        ' Cuts the raw value down to a single path: either the text inside quotes, or everything
        ' up to the first space.
        If Len(sCacheFile) > 0 Then
            If Left(sCacheFile, 1) = """" Then
                ' For a leading quote, takes the text up to the closing quote. An appended quote
                ' means an unterminated value yields the whole remainder. For "\"C:\My Data\h.db\"
                ' -x", the result is C:\My Data\h.db.
                sCacheFile = Mid(sCacheFile, 2, InStr(2, sCacheFile & """", """") - 2)
            Else
                ' Unquoted values stop at the first space, so "C:\h.db -x" becomes C:\h.db. A
                ' space is appended so that a value without one is kept whole.
                sCacheFile = Left(sCacheFile, InStr(sCacheFile & " ", " ") - 1)
            End If
        End If
        ' Default store when neither the registry nor the command line supplies a path.
        If Len(sCacheFile) = 0 Then sCacheFile = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\" & sAppId & "\DeviceData.mdb"
        ' Marks the device as first-party in its config before the store is opened, whichever
        ' branch opens it.
        m_Config.Value("FirstParty") = "1"
        ' Three sources in order: an existing file is opened in place, a copy from
        ' LocalApplicationData is used next, and otherwise the embedded ContactCache resource is
        ' written out.
        If IO.File.Exists(sCacheFile) Then
            If Environment.Is64BitProcess Then
                gContactCache = New Mono.Data.Sqlite.SqliteConnection("Data Source=" & sCacheFile)
                gContactCache.Open()
            Else
                gContactCache = New Mono.Data.Sqlite.SqliteConnection("Data Source=" & sCacheFile)
                gContactCache.Open()
            End If
        ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\" & sAppId & "\DeviceData.mdb") Then
            ' If the folder already exists, MkDir raises an error. The handler logs it and
            ' resumes, so the copy still runs.
            FileSystem.MkDir(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\" & sAppId)
            FileSystem.FileCopy(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\" & sAppId & "\DeviceData.mdb", sCacheFile)
            If Environment.Is64BitProcess Then
                gContactCache = New Mono.Data.Sqlite.SqliteConnection("Data Source=" & sCacheFile)
                gContactCache.Open()
            Else
                gContactCache = New Mono.Data.Sqlite.SqliteConnection("Data Source=" & sCacheFile)
                gContactCache.Open()
            End If
        Else
            Dim bCache() As Byte = UCClientUI.Resources.GetFile("ContactCache")
            ' Here the folder-exists error is ignored silently, and normal handling is restored on
            ' the next line.
            On Error Resume Next : FileSystem.MkDir(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\" & sAppId)
            On Error GoTo OnError
            ' FileMode.Create overwrites any file at sCacheFile with the resource bytes.
            Dim fCache As New IO.FileStream(sCacheFile, IO.FileMode.Create)
            fCache.Write(bCache, 0, bCache.Length)
            fCache.Close()
            If Environment.Is64BitProcess Then
                gContactCache = New Mono.Data.Sqlite.SqliteConnection("Data Source=" & sCacheFile)
                gContactCache.Open()
            Else
                gContactCache = New Mono.Data.Sqlite.SqliteConnection("Data Source=" & sCacheFile)
                gContactCache.Open()
            End If
        End If
        ' If the connection did not open, contacts are not loaded and m_Contacts keeps its
        ' previous value.
        If gContactCache.State = ConnectionState.Closed Then Exit Sub


        ' Contacts.dat in LocalApplicationData is read first. A per-device Contacts.xml, when
        ' present, replaces it.
        If Common.Exist(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Contacts.dat") Then
            m_Contacts = UCClient.UCDatabase.StringToPacket(My.Computer.FileSystem.ReadAllText(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Contacts.dat"))
        End If
        If Common.Exist(m_ContactFile) Then
            m_Contacts = UCClient.UCDatabase.StringToPacket(My.Computer.FileSystem.ReadAllText(m_ContactFile))
        End If
        ' Missing or unparsable data falls back to an empty packet, so later searches have
        ' something to loop over.
        If m_Contacts Is Nothing OrElse Not m_Contacts.Valid Then m_Contacts = New UCClient.dbPacket("Contacts")

    End Sub

    Private Sub FirstWriteCall(xCall As UCClient.dbPacket)
        On Error GoTo OnError
        GoTo EndSub
OnError:
        Common.DealError(Err.Description & "  @  DeviceFirst.FirstWriteCall")
        Resume Next
EndSub:

        ' Seconds from the call's local start to now. With no _LocalStart, it defaults to Now,
        ' giving 0.
        Dim iDuration As Long = DateDiff(DateInterval.Second, CDate(xCall.Value("_LocalStart", Now)), Now)

        If gContactCache Is Nothing Then Exit Sub
        ' Calls of two seconds or less are neither stored nor announced. A start at 10:00:00 with
        ' the call ending at 10:00:05 gives 5 and is stored.
        If iDuration <= 2 Then Exit Sub

        Dim cmInsert As Mono.Data.Sqlite.SqliteCommand

        Dim xPacket As UCClient.dbPacket
        Dim xEvent As UCClient.dbPacket

        Dim dLocal As Date = CDate(xCall.Value("_LocalStart", Now))
        ' Start is kept in UTC, while the duration was measured in local time.
        Dim dStart As Date = dLocal.ToUniversalTime

        cmInsert = New Mono.Data.Sqlite.SqliteCommand("insert into [Calls] ([Start], [Duration], [CallerTel], [CalledTel], [Direction], [Missed],[Recorded]) values (@Start, @Duration, @CallerTel, @CalledTel, @Direction, @Missed, @Recorded)", gContactCache)
        cmInsert.Parameters.AddWithValue("@Start", dStart)
        cmInsert.Parameters.AddWithValue("@Duration", iDuration)
        ' Telephone values are cut to 25 characters and direction to its first character, so "IN"
        ' is stored as "I". Missed and Recorded default to "1" when absent.
        cmInsert.Parameters.AddWithValue("@CallerTel", Left(xCall.Value("Call\CallerContact\Tel", Nothing), 25))
        cmInsert.Parameters.AddWithValue("@CalledTel", Left(xCall.Value("Call\CalledContact\Tel", Nothing), 25))
        cmInsert.Parameters.AddWithValue("@Direction", Left(xCall.Value("Direction", Nothing), 1))
        cmInsert.Parameters.AddWithValue("@Missed", xCall.Value("Missed", "1"))
        cmInsert.Parameters.AddWithValue("@Recorded", xCall.Value("Recorded", "1"))
        cmInsert.ExecuteNonQuery()

        'Post event to notify everyone
        xEvent = New UCClient.dbPacket("ConnectionHistory")
        xEvent.Value("NoShow") = "1"
        xEvent.Value("Start") = dStart
        ' Recomputed against a later Now, so it can be a second above the Duration just written.
        xEvent.Value("DurationTotal") = DateDiff(DateInterval.Second, CDate(xCall.Value("_LocalStart", Now)), Now)
        xEvent.Value("Direction") = Left(xCall.Value("Direction", Nothing), 1)
        'We copy the required tags to the event
        xEvent.Value("CallHistory\CallerTel") = xCall.Value("Call\CallerContact\Tel", Nothing)
        ' Copies the whole caller and called contact sub-packets so listeners get names and ids,
        ' not only numbers.
        xEvent.SubPacket("CallerContact", False) = xCall.SubPacket("Call\CallerContact", False)
        xEvent.Value("CallHistory\CalledTel") = xCall.Value("Call\CalledContact\Tel", Nothing)
        xEvent.SubPacket("CalledContact", False) = xCall.SubPacket("Call\CalledContact", False)
        xEvent.Value("CallHistory\Missed") = xCall.Value("Missed", "1")
        xEvent.Value("CallHistory\Recorded") = xCall.Value("Recorded", "1")
        ' Posted only after the insert succeeded or its error was logged and skipped.
        PostEvent("CONNECTIONCOMPLETE", xEvent)
    End Sub

    ''' <summary>
    ''' Returns one page of history, newest first, with numbers resolved to names. The PBX path
    ''' passes paging to the server, while the local path pages in code.
    ''' </summary>
    Private Function FirstGetCalls(Filter As UCClient.dbPacket, iMaxRows As Integer, iPageNo As Integer) As UCClient.dbResult
        On Error GoTo OnError
        GoTo EndSub
OnError:
        Common.DealError(Err.Description & "  @  FirstGetCalls")
        Resume Next
EndSub:

        ' A nonzero PbxCallHistory brand setting takes history from the PBX. A value of 2 requests
        ' the enhanced form, and other nonzero values send Enhanced=0.
        If m_Branding2 IsNot Nothing AndAlso Common.IsTrue(m_Branding2.GetInteger("PbxCallHistory")) Then
            If Filter Is Nothing Then Filter = New UCClient.dbPacket("Filter")
            Filter.Value("Rows") = iMaxRows
            Filter.Value("Page") = iPageNo
            Filter.Value("Enhanced") = IIf(m_Branding2.GetInteger("PbxCallHistory") = 2, "1", "0")
            Dim xResults As UCClient.dbResult = Feature("CallHistory", Filter.OuterXml)
            For Each xPacket As UCClient.dbPacket In xResults.Entities
                xPacket.Value("noshow") = "1"
                Dim xDir As UCClient.dbPacket
                ' The device's own number fills the opposite party. The directory entry "Dev" &
                ' number names the other party first, and a matching local contact then overrides
                ' that name and adds its id. Directions other than IN and OUT are returned
                ' untouched.
                Select Case xPacket.Value("Direction")
                    Case "IN"
                        xPacket.Value("CallHistory\CalledTel") = m_Device
                        xDir = m_Directory.SubPacket("Dev" & xPacket.Value("CallHistory\CallerTel"))
                        If xDir.Valid Then xPacket.Value("CallerContact\Name") = xDir.Value("Name")
                        Dim r = SearchLocal("Contact", New UCClient.dbFilter("Telephone", xPacket.Value("CallHistory\CallerTel")))
                        If r.Success Then
                            xPacket.Value("CallerContact\Name") = r.FirstEntity.Value("DisplayName")
                            xPacket.Value("CallerContact\ForeignId") = r.FirstEntity.Id
                        End If
                    Case "OUT"
                        xPacket.Value("CallHistory\CallerTel") = m_Device
                        xDir = m_Directory.SubPacket("Dev" & xPacket.Value("CallHistory\CalledTel"))
                        If xDir.Valid Then xPacket.Value("CalledContact\Name") = xDir.Value("Name")
                        Dim r = SearchLocal("Contact", New UCClient.dbFilter("Telephone", xPacket.Value("CallHistory\CalledTel")))
                        If r.Success Then
                            xPacket.Value("CalledContact\Name") = r.FirstEntity.Value("DisplayName")
                            xPacket.Value("CalledContact\ForeignId") = r.FirstEntity.Id
                        End If
                End Select
            Next
            Return xResults
        End If

        Dim iRows As Integer = 0

        ' The local path needs the store opened by FirstLoad.
        If gContactCache Is Nothing Then Return New UCClient.dbResult("FAILURE", "NOSESSION")

        Dim xResult As New UCClient.dbPacket("Packet")
        Dim xRows As UCClient.dbPacket = xResult.SubPacket("Entities", True)

        ' All rows are read in order and paging is applied while iterating, because the query has
        ' no limit.
        Dim cmRows As New Mono.Data.Sqlite.SqliteCommand("select * from [Calls] order by start desc", gContactCache)
        Dim dr As Mono.Data.Sqlite.SqliteDataReader = cmRows.ExecuteReader()
        If dr Is Nothing Then
            cmRows.Dispose()
            Return New UCClient.dbResult("FAILURE", "NOROWS")
        End If
        Dim xRow As UCClient.dbPacket
        ' A zero or negative page size means 50.
        If iMaxRows <= 0 Then iMaxRows = 50
        ' Local paging skips (page - 1) * iMaxRows rows. With 50 rows, page 3 skips 100 rows, and
        ' page 1 skips none.
        iPageNo = (iPageNo - 1) * iMaxRows
        ' The converted page number counts down as rows are skipped, and only rows reached after
        ' it hits zero are emitted.
        While (dr.Read)
            If iPageNo > 0 Then
                iPageNo -= 1
            Else
                iRows += 1
                xRow = New UCClient.dbPacket("ConnectionHistory")
                xRow.Value("NoShow") = "1"
                xRow.Value("Start") = dr("Start")
                xRow.Value("DurationTotal") = dr("Duration")
                xRow.Value("Direction") = dr("Direction")
                xRow.Value("CallHistory\CallerTel") = dr("CallerTel")
                ' A directory name is set first and replaced by a local contact's DisplayName when
                ' SearchLocal finds one, for both caller and called numbers.
                Dim xContact As UCClient.dbPacket = m_Directory.SubPacket("Dev" & dr("CallerTel"))
                xRow.Value("CallerContact\Name") = xContact.Value("Name")
                Dim r = SearchLocal("Contact", New UCClient.dbFilter("Telephone", dr("CallerTel")))
                If r.Success Then
                    xRow.Value("CallerContact\Name") = r.FirstEntity.Value("DisplayName")
                    xRow.Value("CallerContact\ForeignId") = r.FirstEntity.Id
                End If

                xRow.Value("CallHistory\CalledTel") = dr("CalledTel")
                xContact = m_Directory.SubPacket("Dev" & dr("CalledTel"))
                xRow.Value("CalledContact\Name") = xContact.Value("Name")
                r = SearchLocal("Contact", New UCClient.dbFilter("Telephone", dr("CalledTel")))
                If r.Success Then
                    xRow.Value("CalledContact\Name") = r.FirstEntity.Value("DisplayName")
                    xRow.Value("CalledContact\ForeignId") = r.FirstEntity.Id
                End If
                xRow.Value("CallHistory\Missed") = dr("Missed")
                xRow.Value("CallHistory\Recorded") = dr("Recorded")
                xRows.Append(xRow)

                ' iMaxRows now counts the remaining rows, so the loop stops once a full page is
                ' built. For example, 50 rows emitted ends page 1 after rows 1 to 50.
                iMaxRows -= 1
                If iMaxRows <= 0 Then Exit While
            End If
        End While
        cmRows.Dispose()

        ' Returns SUCCESS even when the page is empty.
        Return New UCClient.dbResult("SUCCESS", xResult)
    End Function

#End Region

#Region "First Party CRM"
    ''' <summary>
    ''' Both supported actions open a frmContact wired to this device. The action name is compared
    ''' case-insensitively.
    ''' </summary>
    Public Overloads Function FirstDoAction(sAction As String, sContactId As String, xValues As UCClient.dbPacket) As UCClient.dbResult
        On Error GoTo OnError
        GoTo EndSub
OnError:
        Common.DealError(Err.Description & "  @  FirstDoAction")
        Resume Next
EndSub:

        ' The form is built before the action is checked, but it is shown only for a supported
        ' action.
        Dim frmC As New frmContact
        frmC.m_Translate = m_Translate


        Select Case UCase(sAction)
            Case "SHOWCONTACT"
                ' SHOWCONTACT requires a contact id, while xValues may be empty.
                If Len(sContactId) = 0 Then Return New UCClient.dbResult("FAILURE", "MISSINGPARAMETER")
                frmC.m_device = Me
                frmC.Id = sContactId
                frmC.Packet = xValues
            Case "CREATECONTACT"
                frmC.Packet = xValues
                If xValues IsNot Nothing Then
                    ' Seeds the phone from DisplayTel, falling back to Tel. The town is taken from
                    ' the area name, falling back to Town, and only when the area is not flagged
                    ' non-geographic.
                    frmC.Packet.Value("Telephone\Phone1") = xValues.Value("DisplayTel", xValues.Value("Tel"))
                    If Common.IsFalse(xValues.Value("Location\Area\NonGeographic")) Then
                        frmC.Packet.Value("Address\Main\Town") = xValues.Value("Location\Area\Name", xValues.Value("Town"))
                    End If
                End If
                frmC.m_device = Me
            Case Else
                Return New UCClient.dbResult("FAILURE", "COMMANDNOTSUPPORTED")
        End Select

        frmC.Show()
        ' Setting TopMost on and off raises the window above others without leaving it pinned on
        ' top.
        frmC.TopMost = True : frmC.TopMost = False : frmC.BringToFront()

        Return New UCClient.dbResult("SUCCESS")
    End Function


    ''' <summary>
    ''' Looks up contacts in m_Contacts either by Id or by words and telephone. Results are clones
    ''' with DisplayName and ShowText added, sorted by DisplayName.
    ''' </summary>
    Private Function SearchLocal(sType As String, Filter As UCClient.dbPacket) As UCClient.dbResult
        On Error GoTo OnError
        GoTo EndSub
OnError:
        Common.DealError(Err.Description & "  @  SearchLocal")
        Resume Next
EndSub:
        Dim bContinue As Boolean
        Dim iMaxRows As Integer = Filter.Value("MaxRows", 0)
        Dim sId As String = Filter.Value("Id")
        ' Who, Where and What are joined with commas and split again later, so each part, and any
        ' comma inside one, becomes a separate required word. An empty word always matches because
        ' InStr of "" returns 1.
        Dim sWords As String = Filter.Value("Who") & "," & Filter.Value("Where") & "," & Filter.Value("What")
        Dim sTelephone As String = Filter.Value("Telephone")

        Dim xResult As New UCClient.dbPacket("Result")
        Dim xContact As UCClient.dbPacket = Nothing
        Dim xRows As UCClient.dbPacket = xResult.SubPacket("Entities", True)

        If Len(sId) > 0 Then
            ' Drops everything up to the first colon, so "Local:42" becomes "42" and looks up
            ' sub-packet "Id42".
            If InStr(sId, ":") > 0 Then sId = Mid(sId, InStr(sId & ":", ":") + 1)
            xRows.Append(m_Contacts.SubPacket("Id" & sId, False).Clone(""))
            Return New UCClient.dbResult("SUCCESS", xResult)
        End If

        Dim xLoop As UCClient.dbPacket
        Dim sWord As String
        For Each xLoop In m_Contacts.SubPackets

            bContinue = True
            For Each sWord In sWords.Split(",")
                ' Every word must occur, ignoring case, somewhere in the contact's WordSearch or
                ' TelSearch text, or the contact is skipped.
                If InStr(xLoop.Value("WordSearch") & "," & xLoop.Value("TelSearch"), sWord, CompareMethod.Text) = 0 Then
                    bContinue = False
                    Exit For
                End If
            Next
            If Not bContinue Then Continue For

            ' The number must appear between commas in TelSearch. For example, "0456" matches
            ' ",0123,0456," but not ",04567,".
            If Len(sTelephone) > 0 _
                    AndAlso InStr(xLoop.Value("TelSearch"), "," & sTelephone & ",", CompareMethod.Text) = 0 Then Continue For


            ' Cloned so that the added display fields do not alter the cached contact.
            xContact = xLoop.Clone("")
            xContact.Value("ShowText") = QT("Show contact")
            xContact.Value("DisplayName") = GetDisplayName(xContact)
            xRows.Append(xContact)

        Next

        ' An empty match list is reported as NODATA, which callers treat as not found through
        ' r.Success.
        If xRows.Count = 0 Then
            Return New UCClient.dbResult("FAILURE", "NODATA")
        End If

        xRows.Sort("DisplayName", True)

        Return New UCClient.dbResult("SUCCESS", xResult)
    End Function


    Private Function DeleteLocal(sType As String, sEntityId As String) As UCClient.dbResult
        On Error GoTo OnError
        GoTo EndSub
OnError:
        Common.DealError(Err.Description & " @ DeleteLocal")
        Resume Next
EndSub:

        ' Clears the contact's entry in the in-memory packet before saving.
        m_Contacts.Value("Id" & sEntityId) = ""

        ' Save errors are caught here rather than by the shared handler so they can be returned as
        ' FAILURE UNDERLYING with the message. Normal handling is restored after the check.
        On Error Resume Next
        My.Computer.FileSystem.WriteAllText(m_ContactFile, m_Contacts.OuterXml, False)
        If Err.Number <> 0 Then
            Common.DealError(Err.Description & " @ DeleteLocal")
            Return New UCClient.dbResult("FAILURE", "UNDERLYING", Err.Description)
        End If
        On Error GoTo OnError

        ' Listeners are told only after the file was rewritten.
        PostEvent("CONTACTREMOVE", New UCClient.dbPacket("Packet", "Id=" & sEntityId))

        Return New UCClient.dbResult("SUCCESS")
    End Function

#End Region
#End Region


    '***** Core Fields
#Region "Core"
    Private m_LocalData As UCClient.dbPacket
    Private m_AudioConfig As UCClient.dbPacket
    Private m_Server As String
    Private m_SourceIP As String
    Private m_Proxy As String
    Private m_ProxyPort As Integer
    Private m_Proxy2 As String
    Private m_ProxyPort2 As Integer
    Private m_Extension As String
    Private m_User As String
    Private m_Password As String
    Private m_Display As String
    Private m_ClientAddr As String

    Private m_InternationalAccess As String
    Private m_StdAccess As String
    Private m_CountryCode As String
    Private m_AreaCode As String
    Private m_MyNumber As String
    Private m_TrunkAccess As String
    Private m_LocalAreas As String
    Private m_DialingRule As String
    Private m_OverlayCode As String
    ''' <summary>
    ''' Directory keyed "Dev" &amp; telephone, used by FirstGetCalls to name both parties of a call.
    ''' </summary>
    Private m_Directory As UCClient.dbPacket

    Private m_Started As Threading.ManualResetEvent
    Private m_MaxExtLength As Integer
    Private m_PbxSip As String

    Private m_TransferHeldId As String
    Private m_TransferConsultId As String
    Private m_TransferDest As String
    Private m_ManagedBlind As Boolean
    Private m_DoubleBlind As Boolean
    Private m_CanDeflect As Boolean
    Private m_ErrorShown As Boolean


#End Region


#Region "Error handling"
    Protected m_Error As String

#End Region

    '***** PortSIP Specific
#Region "PortSip fields"
    Private Const LINE_BASE As Integer = 1
    Private Const MAX_LINES As Integer = 5
    Private m_CurrentCall As Integer
    Private m_sdkLib As PortSIP.PortSIPLib

    Private m_MicrophoneName As String
    Private m_SpeakerName As String
    Private m_CameraName As String
    Private m_RingerName As String
    Private m_AudioCallId As String

    Private m_RingingCallId As String

    Private m_RingbackOut As NAudio.Wave.WaveOutEvent
    Private m_RingingOut As NAudio.Wave.WaveOutEvent
    Private m_BusyStream As Audio.LoopStream
    Private m_RingbackStream As Audio.LoopStream
    Private m_RingingStream As Audio.LoopStream
    Private m_RingbackId As String
    Private m_RingingId As String

#End Region

#Region "Core Audio fields"
    Private m_Names As UCClient.dbPacket
#End Region


    '***** EventTimer
#Region "Timer fields"
    Private m_TimerThread As Integer
#End Region


    'Registration specific and Connection

#Region "Registration fields"
    Private m_IPSel As Integer
    Private m_LastSignalling As String

#End Region


#Region "Branding"
    Friend m_Branding As UCClient.Interfaces.IBranding
    ''' <summary>
    ''' Second branding source whose PbxCallHistory value selects the PBX call-history path in
    ''' FirstGetCalls.
    ''' </summary>
    Friend m_Branding2 As UCClient.Interfaces.IBranding

#End Region


#Region "Interface event handlers"
    Public Event PeerEvent As UCClient.Interfaces.IDevicePeers.PeerEventEventHandler Implements UCClient.Interfaces.IDevicePeers.PeerEvent
    Public Event VideoEvent As UCClient.Interfaces.IDeviceVideo.VideoEventEventHandler Implements UCClient.Interfaces.IDeviceVideo.VideoEvent
#End Region


    Private m_mrLoad As Threading.ManualResetEvent
    Private bFirstTimeAudio As Boolean


#Region "Framework methods and properties"

    Private syncConnection As Object

#End Region


    Protected m_Id As String
    Protected m_State As String
    Protected m_UserState As String
    Protected m_Availability As String
    Protected m_Config As UCClient.dbPacket
    Protected m_Ready As Boolean
    Protected m_ConfigChanged As Boolean
    Protected m_Log As UCClient.dbPacket
    Protected m_Capabilities As UCClient.dbPacket
    Protected m_Location As UCClient.dbPacket
    Protected m_Intersite As String

    Private EventNo As Integer
    Private m_Disabled As Boolean
    Private m_MultiDev As Boolean
    Private m_PopDDI As Boolean

    Private m_ActiveConnectionId As String
    Private m_RingingConnectionId As String
    Private m_HeldConnectionId As String
    Private m_ConnectedConnectionId As String
    Private m_LastMeetingId As String
    Private m_Meeting As UCClient.dbPacket

    ''' <summary>
    ''' Connection slots for the device, accessed under m_ConnectionsLock.
    ''' </summary>
    Private Connections() As Connection
    ' Connections is replaced when it grows, so it is locked through this fixed object.
    Private ReadOnly m_ConnectionsLock As New Object

    Private m_MinSearchLen As Integer

#Region "Observable IDevice events"
    Public Event DeviceEvent As UCClient.Interfaces.IDevice.DeviceEventEventHandler Implements UCClient.Interfaces.IDevice.DeviceEvent
    Public Event PendingEvent As UCClient.Interfaces.IDevice.PendingEventEventHandler Implements UCClient.Interfaces.IDevice.PendingEvent

    Private syncDeviceEvent As Object
#End Region
End Class
