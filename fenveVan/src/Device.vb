Imports System.Reflection
Imports UCClient
Imports UCClient.Interfaces
Imports UCClient.UCDatabase
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.IO
Imports System.Text
Imports Mono.Data.Sqlite
Imports System.Security.Principal
Imports System.Net
Imports System.Collections.Specialized
Imports System.Web

''' <summary>
''' Telephony device that the host drives through IDevice and IDeviceTelephony. Initialize stores
''' the configuration, and Load runs the licence checks and then LoadData. LoadData reads the home
''' location and calls FirstLoad to open the call-history database and the contacts. During calls,
''' PostConnectionEvent keeps the Connections table, writes finished calls and derives the device
''' state. AddCallActions builds action strings that ConnectionCommand later parses back. Contacts
''' live in an XML file or, when branding names a cloud partner, behind the Cloud methods. Outgoing
''' events pass through RaiseDeviceEvent.
''' </summary>
Public Class Device
    Implements IDeviceTelephony
    Implements IDevice

    Public Event DeviceEvent As IDevice.DeviceEventEventHandler Implements IDevice.DeviceEvent
    Public Event PendingEvent As IDevice.PendingEventEventHandler Implements IDevice.PendingEvent

    ''' <summary>
    ''' Last error text; Load clears it, the Load and LoadData handlers set it, and
    ''' GetProperty("ERROR") returns it.
    ''' </summary>
    Protected m_Error As String
    Protected m_Id As String = ""       'Instance id
    ''' <summary>
    ''' Current device state kept by PostStateEvent, which raises STATEUPDATE only when the new
    ''' uppercased state differs from this value; PostConnectionEvent keeps OFFLINE while it is set
    ''' and no call exists.
    ''' </summary>
    Protected m_State As String = "INITIALIZING"  'Device state hook level
    Protected m_UserState As String = "ONLINE"
    Protected m_Availability As String = "UNKNOWN"
    Protected m_AvailabilityUntil As DateTime
    Private WithEvents m_DevUc As IDeviceAll = Nothing
    ''' <summary>
    ''' Configuration packet replaced by InitializeBase; Load, LoadData and ServiceCheck read User,
    ''' Password, LicenseRequired, Ip, location and trunk settings from it.
    ''' </summary>
    Protected Friend m_Config As dbPacket = New dbPacket("Configuration")
    ''' <summary>
    ''' Together with m_ConfigChanged this decides whether Load repeats its work; LoadData sets it
    ''' true at the end of a full load.
    ''' </summary>
    Protected m_Ready As Boolean                'Device is ready
    Protected m_ConfigChanged As Boolean
    ''' <summary>
    ''' Rows appended by AppendLog; Load starts a fresh packet each time it actually reloads, and
    ''' GetProperty("LOG") returns it.
    ''' </summary>
    Protected m_Log As dbPacket = New dbPacket("Log")
    ''' <summary>
    ''' Read by AddCallActions; a missing entry takes the default given there, which is "Yes" for
    ''' most capabilities but "No" for CallFeature.
    ''' </summary>
    Protected m_Capabilities As dbPacket = New dbPacket("Capabilities")
    ''' <summary>
    ''' Cloned from the Areas location in LoadData; FirstGetCalls copies its Country fields into the
    ''' PBX history filter.
    ''' </summary>
    Protected m_Location As dbPacket = New dbPacket("Location")
    Protected m_Intersite As String = ""

    ''' <summary>
    ''' Sequence number shared by every Post method and PostConnectionEvent; it counts up to 100000
    ''' and then restarts at 1.
    ''' </summary>
    Private EventNo As Int32 = 0    'Event sequence number
    Private m_Disabled As Boolean   'Acknowledgement of error
    Private m_MultiDev As Boolean
    Private m_PopDDI As Boolean
    Private m_ActiveConnectionId As String = ""     'Id of active connection
    Private m_RingingConnectionId As String = ""        'Id of connection ringing
    Private m_HeldConnectionId As String = ""           'Id of held connection
    ''' <summary>
    ''' Id of the last CONNECTED connection found by SetActiveConnection; AddCallActions uses it as
    ''' the hangup and hold target.
    ''' </summary>
    Private m_ConnectedConnectionId As String = ""
    Private m_LastMeetingId As String = ""
    Private m_Meeting As dbPacket = New dbPacket
    ''' <summary>
    ''' Live connections start at index 1, and slot 0 is left empty. PostConnectionEvent grows the
    ''' array by one slot when no free slot exists. A cleared call leaves an empty Connection whose
    ''' blank Id marks the slot free for reuse. For Each loops must therefore skip Nothing and
    ''' blank-Id entries.
    ''' </summary>
    Private Connections(0) As Connection            'Collection of connections
    ' Connections is replaced when it grows, so it is locked through this fixed object.
    Private ReadOnly m_ConnectionsLock As New Object
    Private m_MinSearchLen As Int32 = 6

    Friend m_Branding As IBranding = Nothing        'Core application branding
    Friend m_Branding2 As IBranding                 'Override branding
    Friend m_DevTelephony As IDeviceTelephony = Nothing


    ''' <summary>
    ''' Setup happens in Initialize and Load; Load reads m_Branding2 straight away, so branding is
    ''' given through SetProperty before it.
    ''' </summary>
    Public Sub New()
        Return
    End Sub

    ''' <summary>
    ''' SQLite connection to the call-history database, opened by FirstLoad; FirstWriteCall and
    ''' FirstGetCalls test it for Nothing before use.
    ''' </summary>
    Private gContactCache As SqliteConnection = Nothing
    Private m_LocationId As Int64
    ''' <summary>
    ''' Roaming Contacts.dat that SaveLocal and DeleteLocal rewrite in full; FirstLoad also reads a
    ''' Contacts.dat in local application data first, and this file replaces it when both exist.
    ''' </summary>
    Private m_ContactFile As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Contacts.dat"
    ''' <summary>
    ''' One packet with a subpacket "Id" &amp; contact id per contact, each holding the TelSearch
    ''' and WordSearch index strings that SaveLocal builds and SearchLocal matches against.
    ''' </summary>
    Private m_Contacts As dbPacket = Nothing
    Private m_Device As String = ""
    ''' <summary>
    ''' Set by FirstLoad when branding gives a CloudContacts partner; search, save, delete and
    ''' contact lookups then go to the Cloud methods instead of m_Contacts.
    ''' </summary>
    Private m_Cloud As Boolean = False
    ''' <summary>
    ''' Bearer token obtained by CloudLoad; CloudRequest adds the Authorization header only when
    ''' this is non-empty.
    ''' </summary>
    Private m_CloudKey As String = ""
    Private m_CloudUrl As String = My.Settings.CloudContactsUrl
    ''' <summary>
    ''' Names keyed "Dev" &amp; number with Name and Department, plus "Tmp" &amp; number entries
    ''' where FirstAddContact remembers names seen on earlier call events.
    ''' </summary>
    Private m_Directory As New dbPacket
    Private m_Data As New dbPacket("Data")
    Private m_Connected As Boolean = False
    ''' <summary>
    ''' Numbers longer than this (in characters for AddContact1 and ExternalNo, in digits for
    ''' FirstAddContact) are treated as external; ExternalNo returns shorter ones unchanged.
    ''' </summary>
    Private m_MaxExtLength As Int32 = 5
    ''' <summary>
    ''' Access codes and area data used by ExternalNo; LoadData overwrites them from the
    ''' configuration and from the location's country and area data.
    ''' </summary>
    Private m_InternationalAccess As String = "00"
    Private m_StdAccess As String = "0"
    Private m_CountryCode As String = ""
    Private m_AreaCode As String = ""
    Private m_MyNumber As String = ""
    Private m_TrunkAccess As String = ""
    Private m_LocalAreas As String = ""
    ''' <summary>
    ''' In the country "1" branch of ExternalNo, the first character applies to own-area numbers and
    ''' the second to overlay codes; "7" drops the area code and "D" dials the number as given.
    ''' </summary>
    Private m_DialingRule As String = ""
    Private m_OverlayCode As String
    Friend m_DeviceLocation As Boolean = False
    ''' <summary>
    ''' Licence name; Load replaces it from the configuration, the branding object or the licence
    ''' server result, and GetProperty("LICENSE") returns it.
    ''' </summary>
    Friend m_License As String = "CLIENT,CRM"
    Private m_PeerMonitors As String = ","

    ''' <summary>
    ''' Opens the call-history store and loads contacts. With a cloud partner set, it calls
    ''' CloudLoad and returns. Otherwise the database path comes from the registry value
    ''' CallHistory, else the -callhistory= command-line switch, else DeviceData.mdb in a per-device
    ''' folder under roaming application data.
    ''' </summary>
    Private Sub FirstLoad()

        ' Pattern used by most methods in this class. On normal flow the GoTo skips the handler.
        ' An error jumps to ErrorHandler, which logs through Common.DealError and resumes at the
        ' statement after the failing one. Execution therefore carries on with whatever state is
        ' left instead of returning.
        On Error GoTo ErrorHandler
        GoTo EndErrorHandler
ErrorHandler:
        Call Common.DealError(Err.Description & "  @  DeviceFirst.FirstLoad")
        Resume Next
EndErrorHandler:
        If Not m_Branding2 Is Nothing AndAlso Len(m_Branding2.GetText("CloudContacts", "")) > 0 Then m_Cloud = True
        If m_Cloud Then
            Call CloudLoad()
            Exit Sub
        End If
        Dim sAppFolder As String = "Device-" & Id
        Dim sHistoryFile As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\UC", "CallHistory", "")
        ' Appending the switch text to Command() means InStr always finds it; when the switch is
        ' absent the match is that appended copy, so Mid starts past the end and yields an empty
        ' string. Example: "-x -callhistory=C:\h.db -y" gives "C:\h.db -y", which the next lines
        ' cut at the space.
        If Len(sHistoryFile) = 0 Then sHistoryFile = Trim(Mid(Command(), InStr(Command() & "-callhistory=", "-callhistory=") + 13))
        sHistoryFile = Environment.ExpandEnvironmentVariables(sHistoryFile)
        If Len(sHistoryFile) > 0 Then
            ' A quoted path keeps its spaces and ends at the closing quote, so a value starting
            ' "C:\My Data\h.db" -y (with its leading quote) yields C:\My Data\h.db; an unquoted
            ' path ends at the first space.
            If Left(sHistoryFile, 1) = """" Then
                sHistoryFile = Mid(sHistoryFile, 2, InStr(2, sHistoryFile & """", """") - 2)
            Else
                sHistoryFile = Left(sHistoryFile, InStr(sHistoryFile & " ", " ") - 1)
            End If
        End If
        If Len(sHistoryFile) = 0 Then
            sHistoryFile = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\" & sAppFolder & "\" & "DeviceData.mdb"
        End If
        m_Config.Value("FirstParty") = "1"
        ' Three cases: the chosen file exists and is opened; a copy exists under local application
        ' data and is copied to the chosen path first; or a new database is written from the
        ' embedded ContactCache resource.
        If IO.File.Exists(sHistoryFile) Then
            If Environment.Is64BitProcess Then
                gContactCache = New SqliteConnection("Data Source=" & sHistoryFile)
                gContactCache.Open()
            Else
                gContactCache = New SqliteConnection("Data Source=" & sHistoryFile)
                gContactCache.Open()
            End If
        ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\" & sAppFolder & "\" & "DeviceData.mdb") Then
            MkDir(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\" & sAppFolder)
            FileCopy(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\" & sAppFolder & "\" & "DeviceData.mdb", sHistoryFile)
            If Environment.Is64BitProcess Then
                gContactCache = New SqliteConnection("Data Source=" & sHistoryFile)
                gContactCache.Open()
            Else
                gContactCache = New SqliteConnection("Data Source=" & sHistoryFile)
                gContactCache.Open()
            End If


        Else
            Dim gaByte() As Byte = UCClientUI.Resources.GetFile("ContactCache")

            'Create the file.
            On Error Resume Next
            MkDir(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\" & sAppFolder)
            On Error GoTo ErrorHandler
            Dim oStream As New System.IO.FileStream(sHistoryFile, IO.FileMode.Create)
            oStream.Write(gaByte, 0, gaByte.Length)
            oStream.Close()
            If Environment.Is64BitProcess Then
                gContactCache = New SqliteConnection("Data Source=" & sHistoryFile)
                gContactCache.Open()
            Else
                gContactCache = New SqliteConnection("Data Source=" & sHistoryFile)
                gContactCache.Open()
            End If
        End If
        ' Contacts are not loaded while the database connection is closed.
        If gContactCache.State = ConnectionState.Closed Then Exit Sub

        ' Both locations are read in turn; when both exist, the roaming m_ContactFile is loaded
        ' last and replaces the local one. An unreadable or invalid packet falls back to an empty
        ' Contacts packet below.
        If Common.Exist(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\" & "Contacts.dat") Then
            m_Contacts = UCClient.UCDatabase.StringToPacket(My.Computer.FileSystem.ReadAllText(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\" & "Contacts.dat"))
        End If
        If Common.Exist(m_ContactFile) Then
            m_Contacts = UCClient.UCDatabase.StringToPacket(My.Computer.FileSystem.ReadAllText(m_ContactFile))
        End If
        If m_Contacts Is Nothing OrElse Not m_Contacts.Valid Then m_Contacts = New dbPacket("Contacts")
        Return
    End Sub

#Region "Device contacts"

    ''' <summary>
    ''' Records a finished call; PostConnectionEvent calls it with the merged connection packet when
    ''' the state is CLEARED. Duration runs from the _LocalStart value set when the connection was
    ''' created up to now. Calls of 2 seconds or less, or those arriving with no database, are not
    ''' stored. Stored calls are also raised as CONNECTIONCOMPLETE.
    ''' </summary>
    Private Sub FirstWriteCall(xCall As dbPacket)

        On Error GoTo ErrorHandler
        GoTo EndErrorHandler
ErrorHandler:
        Call Common.DealError(Err.Description & "  @  DeviceFirst.FirstWriteCall")
        Resume Next
EndErrorHandler:
        ' A missing _LocalStart defaults to Now, giving 0 seconds, so such a call is skipped
        ' below; a start 90 seconds ago gives 90.
        Dim iLen As Int64 = DateDiff(DateInterval.Second, CDate(xCall.Value("_LocalStart", Now)), Now)
        If gContactCache Is Nothing Then Exit Sub
        If iLen <= 2 Then Exit Sub
        ' Stored as UTC; FirstGetCalls hands the Start column back as read, without converting to
        ' local time.
        Dim dtStart As DateTime = CDate(xCall.Value("_LocalStart", Now)).ToUniversalTime
        Dim cmd As New SqliteCommand _
        ("insert into [Calls] ([Start], [Duration], [CallerTel], [CalledTel], [Direction], [Missed],[Recorded]) values (@Start, @Duration, @CallerTel, @CalledTel, @Direction, @Missed, @Recorded)", gContactCache)
        cmd.Parameters.AddWithValue("@Start", dtStart)
        cmd.Parameters.AddWithValue("@Duration", iLen)
        ' Numbers are cut to 25 characters and the direction to its first letter, so "IN" and "I"
        ' both store "I". Missed defaults to "1" and Recorded to "0" when the packet lacks them.
        cmd.Parameters.AddWithValue("@CallerTel", Left(xCall.Value("Call\CallerContact\Tel"), 25))
        cmd.Parameters.AddWithValue("@CalledTel", Left(xCall.Value("Call\CalledContact\Tel"), 25))
        cmd.Parameters.AddWithValue("@Direction", Left(xCall.Value("Direction"), 1))
        cmd.Parameters.AddWithValue("@Missed", xCall.Value("Missed", "1"))
        cmd.Parameters.AddWithValue("@Recorded", xCall.Value("Recorded", "0"))
        cmd.ExecuteNonQuery()

        ' Uses the field names of the entities FirstGetCalls returns, with the contact subpackets
        ' copied from Call\CallerContact and Call\CalledContact of the call.
        Dim xConn As dbPacket = New dbPacket("ConnectionHistory")
        xConn.Value("NoShow") = "1"
        xConn.Value("Start") = dtStart
        xConn.Value("DurationTotal") = DateDiff(DateInterval.Second, CDate(xCall.Value("_LocalStart", Now)), Now)
        xConn.Value("Direction") = Left(xCall.Value("Direction"), 1)
        xConn.Value("CallHistory\CallerTel") = xCall.Value("Call\CallerContact\Tel")
        xConn.SubPacket("CallerContact", False) = xCall.SubPacket("Call\CallerContact", False)
        xConn.Value("CallHistory\CalledTel") = xCall.Value("Call\CalledContact\Tel")
        xConn.SubPacket("CalledContact", False) = xCall.SubPacket("Call\CalledContact", False)
        xConn.Value("CallHistory\Missed") = xCall.Value("Missed", "1")
        xConn.Value("CallHistory\Recorded") = xCall.Value("Recorded", "0")
        Me.PostEvent("CONNECTIONCOMPLETE", xConn)
        Return
    End Sub

    ''' <summary>
    ''' Returns call history one page at a time. When branding PbxCallHistory is non-zero, the
    ''' request goes to Feature("CallHistory") with paging and country settings in the filter.
    ''' Otherwise rows come from the Calls table, newest first. Each entry takes a name from
    ''' m_Directory and then from SearchLocal, so a matching local contact overrides the directory
    ''' name.
    ''' </summary>
    Private Function FirstGetCalls(Filter As dbPacket, iMaxRows As Int32, iPageNo As Int32) As dbResult

        On Error GoTo ErrorHandler
        GoTo EndErrorHandler
ErrorHandler:
        Call Common.DealError(Err.Description & "  @  FirstGetCalls")
        Resume Next
EndErrorHandler:

        Dim xEntity As dbPacket
        If Not m_Branding2 Is Nothing AndAlso Common.IsTrue(m_Branding2.GetInteger("PbxCallHistory", 0)) Then
            If Filter Is Nothing Then Filter = New dbPacket("Filter")
            Filter.Value("Rows") = iMaxRows
            Filter.Value("Page") = iPageNo
            ' Enhanced is "1" only when PbxCallHistory equals 2; any other non-zero value asks for
            ' the plain form.
            Filter.Value("Enhanced") = IIf(m_Branding2.GetInteger("PbxCallHistory", 0) = 2, "1", "0")
            Filter.Value("CountryCallingCode") = m_Location.Value("Country\Code")
            Filter.Value("CountryCode") = m_Location.Value("Country\CountryCode")
            Filter.Value("LanguageCode") = m_Location.Value("Country\LanguageCode")
            Filter.Value("InternationalAccess") = m_Location.Value("Country\InternationalAccess")
            Filter.Value("StdAccess") = m_Location.Value("Country\StdAccess")
            Dim xResult As dbResult = Feature("CallHistory", Filter.OuterXml)
            Dim xData As dbPacket
            Dim oResult1, oResult2 As dbResult
            For Each xEntity In xResult.Entities
                xEntity.Value("noshow") = "1"
                ' Only the far end is looked up: for IN the called side is set to m_Device and the
                ' caller is searched, and for OUT the reverse.
                Select Case xEntity.Value("Direction")
                    Case "IN"
                        xEntity.Value("CallHistory\CalledTel") = Me.m_Device
                        xData = Me.m_Directory.SubPacket("Dev" & xEntity.Value("CallHistory\CallerTel"))
                        If xData.Valid Then
                            xEntity.Value("CallerContact\Name") = xData.Value("Name")
                        End If
                        oResult1 = Me.SearchLocal("Contact", New dbFilter("Telephone", xEntity.Value("CallHistory\CallerTel")))
                        If oResult1.Success Then
                            xEntity.Value("CallerContact\Name") = oResult1.FirstEntity.Value("DisplayName")
                            xEntity.Value("CallerContact\ForeignId") = oResult1.FirstEntity.Id
                        End If
                    Case "OUT"
                        xEntity.Value("CallHistory\CallerTel") = Me.m_Device
                        xData = Me.m_Directory.SubPacket("Dev" & xEntity.Value("CallHistory\CalledTel"))
                        If xData.Valid Then
                            xEntity.Value("CalledContact\Name") = xData.Value("Name")
                        End If
                        oResult2 = Me.SearchLocal("Contact", New dbFilter("Telephone", xEntity.Value("CallHistory\CalledTel")))
                        If oResult2.Success Then
                            xEntity.Value("CalledContact\Name") = oResult2.FirstEntity.Value("DisplayName")
                            xEntity.Value("CalledContact\ForeignId") = oResult2.FirstEntity.Id
                        End If
                End Select
            Next
            Return xResult
        End If

        Dim iRowCount As Int32 = 0
        If gContactCache Is Nothing Then Return New dbResult("FAILURE", "NOSESSION")
        Dim xResultPacket As New dbPacket("Packet")
        Dim xMyEntities As dbPacket = xResultPacket.SubPacket("Entities", True)
        Dim dbCmd As New SqliteCommand("select * from [Calls] order by start desc", gContactCache)
        Dim dbReader As SqliteDataReader = dbCmd.ExecuteReader
        If dbReader Is Nothing Then
            dbCmd.Dispose()
            Return New dbResult("FAILURE", "NOROWS")
        End If
        ' A zero or negative page size means 50, and (page - 1) * size rows are skipped. Example:
        ' size 50, page 3 skips 100 rows and returns rows 101 to 150. Page 0 or 1 gives a zero or
        ' negative skip, so the first page is returned.
        If iMaxRows <= 0 Then iMaxRows = 50
        iPageNo = (iPageNo - 1) * iMaxRows
        While dbReader.Read
            ' Skipped rows are read and counted down before any lookups are done on them.
            If iPageNo > 0 Then
                iPageNo -= 1
                GoTo NextCall
            End If
            iRowCount += 1
            xEntity = New dbPacket("ConnectionHistory")
            xEntity.Value("NoShow") = "1"
            xEntity.Value("Start") = dbReader("Start")
            xEntity.Value("DurationTotal") = dbReader("Duration")
            xEntity.Value("Direction") = dbReader("Direction")

            xEntity.Value("CallHistory\CallerTel") = dbReader("CallerTel")
            ' The directory key is "Dev" plus the number as stored in the row; a SearchLocal hit
            ' replaces the directory name just set.
            Dim xData As dbPacket = Me.m_Directory.SubPacket("Dev" & dbReader("CallerTel"))
            xEntity.Value("CallerContact\Name") = xData.Value("Name")
            Dim oResult As dbResult = Me.SearchLocal("Contact", New dbFilter("Telephone", dbReader("CallerTel")))
            If oResult.Success Then
                xEntity.Value("CallerContact\Name") = oResult.FirstEntity.Value("DisplayName")
                xEntity.Value("CallerContact\ForeignId") = oResult.FirstEntity.Id
            End If
            xEntity.Value("CallHistory\CalledTel") = dbReader("CalledTel")

            xData = Me.m_Directory.SubPacket("Dev" & dbReader("CalledTel"))
            xEntity.Value("CalledContact\Name") = xData.Value("Name")
            oResult = Me.SearchLocal("Contact", New dbFilter("Telephone", dbReader("CalledTel")))
            If oResult.Success Then
                xEntity.Value("CalledContact\Name") = oResult.FirstEntity.Value("DisplayName")
                xEntity.Value("CalledContact\ForeignId") = oResult.FirstEntity.Id
            End If
            xEntity.Value("CallHistory\Missed") = dbReader("Missed")
            xEntity.Value("CallHistory\Recorded") = dbReader("Recorded")
            xMyEntities.Append(xEntity)
            iMaxRows -= 1
            If iMaxRows <= 0 Then Exit While
NextCall:
        End While
        dbCmd.Dispose()
        Return New dbResult("SUCCESS", xResultPacket)
    End Function

    ''' <summary>
    ''' Opens the contact form for SHOWCONTACT, which needs a contact id, or CREATECONTACT, which
    ''' prefills it from call data. Other actions return COMMANDNOTSUPPORTED without showing a form.
    ''' </summary>
    Function FirstDoAction(sAction As String, sContactId As String, xValues As dbPacket) As dbResult

        On Error GoTo ErrorHandler
        GoTo EndErrorHandler
ErrorHandler:
        Call Common.DealError(Err.Description & "  @  FirstDoAction")
        Resume Next
EndErrorHandler:
        Dim oForm As New frmContact
        oForm.m_Translate = fenveVanGlobal.m_Translate
        Select Case UCase(sAction)
            Case "SHOWCONTACT"
                If Len(sContactId) = 0 Then Return New dbResult("FAILURE", "MISSINGPARAMETER")
                oForm.m_device = Me
                oForm.Id = sContactId
                oForm.Packet = xValues
            Case "CREATECONTACT"
                oForm.Packet = xValues
                If xValues IsNot Nothing Then
                    ' Phone1 takes DisplayTel, falling back to Tel; Town takes the location area
                    ' name, falling back to Town, unless the area is flagged non-geographic.
                    oForm.Packet.Value("Telephone\Phone1") = xValues.Value("DisplayTel", xValues.Value("Tel"))
                    If Common.IsFalse(xValues.Value("Location\Area\NonGeographic")) Then
                        oForm.Packet.Value("Address\Main\Town") = xValues.Value("Location\Area\Name", xValues.Value("Town"))
                    End If
                End If
                oForm.m_device = Me
            Case Else
                Return New dbResult("FAILURE", "COMMANDNOTSUPPORTED")
        End Select

        oForm.Show()
        ' Switching TopMost on and straight off raises the form above other windows without
        ' leaving it pinned on top.
        oForm.TopMost = True
        oForm.TopMost = False
        oForm.BringToFront()
        Return New dbResult("SUCCESS")
    End Function

#End Region

    ''' <summary>
    ''' Searches m_Contacts, or the cloud when m_Cloud is set. An Id filter returns that contact
    ''' directly. Otherwise a contact matches when each term from Who, Where and What occurs,
    ''' case-insensitively, in its WordSearch or TelSearch text. With a Telephone filter, its digits
    ''' must also occur as a whole entry of TelSearch. Matches get ShowText and DisplayName and are
    ''' sorted by DisplayName; no match gives FAILURE NODATA.
    ''' </summary>
    Private Function SearchLocal(sType As String, Filter As dbPacket) As dbResult

        On Error GoTo ErrorHandler
        GoTo EndErrorHandler
ErrorHandler:
        Call Common.DealError(Err.Description & "  @  SearchLocal")
        Resume Next
EndErrorHandler:
        If m_Cloud Then Return CloudSearch(sType, Filter)
        Dim bFound, bOK As Boolean
        Dim iMaxRows As Int32 = Filter.Value("MaxRows", 0)
        Dim sId As String = Filter.Value("Id")
        ' Empty terms match every contact, because InStr with an empty search string returns 1 on
        ' the non-empty text it is given; a filter without words lists all contacts, still
        ' narrowed by Telephone.
        Dim sWordSearch As String = Filter.Value("Who") & "," & Filter.Value("Where") & "," & Filter.Value("What")
        Dim sTelSearch As String = DigitsOnly(Filter.Value("Telephone"))
        Dim xResultPacket As New dbPacket("Result")
        Dim xEntity As dbPacket = Nothing
        Dim xMyEntities As dbPacket = xResultPacket.SubPacket("Entities", True)
        If Len(sId) > 0 Then
            ' An id with a prefix keeps only the text after the first colon, so "local:42" looks
            ' up the subpacket "Id42".
            If InStr(sId, ":") > 0 Then sId = Mid(sId, InStr(sId & ":", ":") + 1)
            xMyEntities.Append(m_Contacts.SubPacket("Id" & sId, False).Clone(""))
            Return New dbResult("SUCCESS", xResultPacket)
        End If
        Dim xTel, xCheck As dbPacket
        Dim sCheck As String
        For Each xEntity In m_Contacts.SubPackets
            bFound = True
            For Each sCheck In sWordSearch.Split(",")
                If InStr(xEntity.Value("WordSearch") & "," & xEntity.Value("TelSearch"), sCheck, CompareMethod.Text) = 0 Then
                    bFound = False
                    Exit For
                End If
            Next
            If bFound Then
                If Len(sTelSearch) > 0 Then
                    ' Commas on both sides force a whole-number match: TelSearch ",01234567,1555,"
                    ' matches 1555 but not 155.
                    If InStr(xEntity.Value("TelSearch"), "," & sTelSearch & ",", CompareMethod.Text) = 0 Then GoTo NextInContacts
                End If
                xEntity = xEntity.Clone("")
                xEntity.Value("ShowText") = QT("Show contact")
                xEntity.Value("DisplayName") = GetDisplayName(xEntity)
                xMyEntities.Append(xEntity)
            End If
NextInContacts:
        Next


        If xMyEntities.Count = 0 Then Return New dbResult("FAILURE", "NODATA")
        xMyEntities.Sort("DisplayName", True)

        Return New dbResult("SUCCESS", xResultPacket)

    End Function

    ''' <summary>
    ''' Removes a contact by blanking its "Id" entry, rewrites the whole contact file and raises
    ''' CONTACTREMOVE with the id. In cloud mode the delete goes to CloudDelete instead, and no
    ''' local event is raised.
    ''' </summary>
    Private Function DeleteLocal(sType As String, sEntityId As String) As dbResult

        On Error GoTo ErrorHandler
        GoTo EndErrorHandler
ErrorHandler:
        Call Common.DealError(Err.Description & " @ DeleteLocal")
        Resume Next
EndErrorHandler:

        If m_Cloud Then Return CloudDelete(sType, sEntityId)
        m_Contacts.Value("Id" & sEntityId) = ""
        ' Resume Next here lets a write failure be caught right after the call and returned as
        ' FAILURE UNDERLYING with the error text; the normal handler is restored afterwards. The
        ' in-memory removal stays even when the write fails.
        On Error Resume Next
        My.Computer.FileSystem.WriteAllText(m_ContactFile, m_Contacts.OuterXml, False)
        If Err.Number <> 0 Then
            Common.DealError(Err.Description & " @ DeleteLocal")
            Return New dbResult("FAILURE", "UNDERLYING", Err.Description)
        End If
        On Error GoTo ErrorHandler
        PostEvent("CONTACTREMOVE", New dbPacket("Packet", "Id=" & sEntityId))
        Return New dbResult("SUCCESS")

    End Function

    ''' <summary>
    ''' Contact form actions like FirstDoAction, but CREATECONTACT starts from an empty packet and
    ''' unknown actions go to DoAction1Custom.
    ''' </summary>
    Private Function DoAction1(sAction As String, sContactId As String, xValues As dbPacket) As dbResult

        On Error GoTo ErrorHandler
        GoTo EndErrorHandler
ErrorHandler:
        Call Common.DealError(Err.Description & " @ DoAction1")
        Resume Next
EndErrorHandler:

        Dim oForm As New frmContact
        Dim sTel As String
        oForm.m_Translate = fenveVanGlobal.m_Translate
        Select Case UCase(sAction)
            Case "SHOWCONTACT"
                If Len(sContactId) = 0 Then Return New dbResult("FAILURE", "MISSINGPARAMETER")
                oForm.m_device = Me
                oForm.Id = sContactId
                oForm.Packet = xValues
            Case "CREATECONTACT"
                oForm.m_device = Me
                oForm.Packet = New dbPacket
                If xValues IsNot Nothing Then
                    sTel = Trim(xValues.Value("DisplayTel"))
                    ' DisplayTel is used unless it is empty or contains "+"; a DisplayTel such as
                    ' "+1 555 0100" falls back to the raw Tel.
                    If InStr(sTel, "+") > 0 Or Len(sTel) = 0 Then sTel = xValues.Value("Tel")
                    oForm.Packet.Value("Telephone\Phone1") = sTel
                    If Common.IsFalse(xValues.Value("Location\Area\NonGeographic")) Then
                        oForm.Packet.Value("Address\Main\Town") = xValues.Value("Location\Area\Name")
                    End If
                End If
            Case Else
                Return Me.DoAction1Custom(sAction:=sAction, sContactId:=sContactId, xValues:=xValues)
        End Select
        oForm.Show()
        oForm.TopMost = True
        oForm.TopMost = False
        oForm.BringToFront()
        Return New dbResult("SUCCESS")

    End Function

    ''' <summary>
    ''' Saves a contact and rebuilds its search indexes. Only type CONTACT is accepted, and cloud
    ''' mode goes to CloudSave. TelSearch holds the digits of each telephone entry between commas;
    ''' WordSearch holds the words of name, company, address and notes from Common.WordsOnly. An
    ''' empty id gets a new GUID. The file is rewritten in full, CONTACTUPDATE is raised, and each
    ''' stored connection is refreshed so call displays pick up the change.
    ''' </summary>
    Private Function SaveLocal(sType As String, sEntityId As String, xValues As dbPacket)

        On Error GoTo ErrorHandler
        GoTo EndErrorHandler
ErrorHandler:
        Call Common.DealError(Err.Description & " @ SaveLocal")
        Resume Next
EndErrorHandler:

        If UCase(sType) <> "CONTACT" Then Return New dbResult("FAILURE", "WRONGTYPE")
        If m_Cloud Then Return CloudSave(sType, sEntityId, xValues)
        Dim sTelSearch As String = ","
        ' Example: Phone1 "01234 567" and Phone2 "+1 555" give ",01234567,1555,", the
        ' comma-bounded form that SearchLocal matches against.
        For Each xPacket As dbPacket In xValues.SubPacket("Telephone").SubPackets
            sTelSearch &= DigitsOnly(xPacket.InnerText) & ","
        Next
        xValues.Value("TelSearch") = sTelSearch
        xValues.Value("WordSearch") = Common.WordsOnly(xValues.Value("Contact") & "," & xValues.Value("Company") & "," & xValues.Value("Address\Main\Street") & "," & xValues.Value("Address\Main\Town") & "," & xValues.Value("Address\Main\PostalCode") & "," & xValues.Value("Notes"), True)
        If Len(sEntityId) = 0 Then sEntityId = Common.GetGuid(False)
        xValues.Value("Id") = sEntityId
        ' The stored entry is a clone taken after the indexes and Id were set, and it replaces any
        ' earlier entry with that id.
        m_Contacts.SubPacket("Id" & sEntityId, True) = xValues.Clone("")
        On Error Resume Next
        My.Computer.FileSystem.WriteAllText(m_ContactFile, m_Contacts.OuterXml, False)
        If Err.Number <> 0 Then
            Common.DealError(Err.Description & " @ SaveLocal")
            Return New dbResult("FAILURE", "UNDERLYING", Err.Description)
        End If
        On Error GoTo ErrorHandler

        ' xValues is returned to the caller with its Id set, so a new contact's GUID reaches the
        ' caller.
        xValues.Value("Id") = sEntityId
        PostEvent("CONTACTUPDATE", xValues)
        ' PostConnectionEvent takes this lock again on the same thread; Monitor locks are
        ' re-entrant, so it does not block. Freed slots with a blank Id return at once there, and
        ' Refresh=1 makes the contact subpackets count as changed.
        SyncLock m_ConnectionsLock
            For Each oConn As Connection In Connections
                If oConn Is Nothing Then GoTo NextConnection
                PostConnectionEvent(oConn.Id, oConn.Value("State"), New dbPacket("", "Refresh=1"))
NextConnection:
            Next
        End SyncLock
        Return New dbResult("SUCCESS", xValues)

    End Function

    ''' <summary>
    ''' Returns the cloned entry stored under "Id" &amp; contact id, or FAILURE NODATA when it is
    ''' empty; in cloud mode the lookup goes to CloudGetContactData.
    ''' </summary>
    Private Function GetLocalContactData(sType As String, sContactId As String) As dbResult

        On Error GoTo ErrorHandler
        GoTo EndErrorHandler
ErrorHandler:
        Call Common.DealError(Err.Description & " @ GetLocalContactData")
        Resume Next
EndErrorHandler:

        If m_Cloud Then Return CloudGetContactData(sType, sContactId)
        Dim xResult As dbPacket = m_Contacts.SubPacket("Id" & sContactId, False).Clone("")
        If xResult Is Nothing OrElse xResult.Count = 0 Then Return New dbResult("FAILURE", "NODATA")
        Return New dbResult("SUCCESS", xResult)

    End Function

    ''' <summary>
    ''' Fills Call\&lt;sType&gt;Contact in a call packet, where sType is a side prefix such as
    ''' "Caller" or "Called". Tel and Name come from the top-level &lt;sType&gt;Tel and
    ''' &lt;sType&gt;Name, falling back to values already in that contact. A number longer than
    ''' m_MaxExtLength is marked External and gets a location from Areas, whose display name in
    ''' brackets stands in for a missing name. Packets without a number are left unchanged.
    ''' </summary>
    Private Sub AddContact1(xPacket As dbPacket, sType As String)

        On Error GoTo ErrorHandler
        GoTo EndErrorHandler
ErrorHandler:
        Call Common.DealError(Err.Description & " @ AddContact1")
        Resume Next
EndErrorHandler:

        Dim sTel, sName As String
        sTel = xPacket.Value(sType & "Tel")
        sName = xPacket.Value(sType & "Name")
        If Len(sTel) = 0 Then sTel = xPacket.Value("Call\" & sType & "Contact\Tel")
        If Len(sName) = 0 Then sName = xPacket.Value("Call\" & sType & "Contact\Name")
        If Len(sTel) = 0 Then Exit Sub

        Dim xCall As dbPacket = xPacket.SubPacket("Call\" & sType & "Contact", True)
        ' The raw length is used, so spaces and signs count; FirstAddContact counts digits only.
        If Len(sTel) > Me.m_MaxExtLength Then
            xCall.Value("External") = "1"
            xCall.SubPacket("Location", True) = Areas.GetLocation(sTel, Me.m_LocationId, True)
            If Len(sName) = 0 Then sName = "(" & xCall.Value("Location\DisplayName") & ")"
        End If
        xCall.Value("Tel") = sTel
        xCall.Value("Name") = sName
        xCall.Value("DisplayTel") = xCall.Value("Location\DisplayTel", sTel)
        If Len(sName) > 0 Then
            xCall.Value("DisplayName") = sName
        Else
            xCall.Value("DisplayName") = xCall.Value("Location\DisplayName")
        End If
        Return


    End Sub

    ''' <summary>
    ''' Does the same job as AddContact1, with a directory lookup added. A name found under "Dev"
    ''' &amp; number in m_Directory wins, along with its department. Otherwise a name in this packet
    ''' is remembered under "Tmp" &amp; number, and a packet with no name takes the remembered one.
    ''' External handling needs more than m_MaxExtLength digits and a first character other than *
    ''' or #.
    ''' </summary>
    Public Sub FirstAddContact(xPacket As dbPacket, sType As String)

        On Error GoTo ErrorHandler
        GoTo EndErrorHandler
ErrorHandler:
        Call Common.DealError(Err.Description & "  @  dev.FirstAddContact")
        Resume Next
EndErrorHandler:

        Dim sTel, sName, sDepartment As String
        sTel = xPacket.Value(sType & "Tel")
        sName = xPacket.Value(sType & "Name")
        sDepartment = ""
        If Len(sTel) = 0 Then sTel = xPacket.Value("Call\" & sType & "Contact\Tel")
        If Len(sName) = 0 Then sName = xPacket.Value("Call\" & sType & "Contact\Name")
        If Len(sTel) = 0 Then Exit Sub

        ' "+" becomes "_" in the directory key, so "+15550100" is looked up as "Dev_15550100".
        Dim sKey As String = Replace(sTel, "+", "_")
        Dim xCall As dbPacket = xPacket.SubPacket("Call\" & sType & "Contact", True)
        If Len(Me.m_Directory.Value("Dev" & sKey & "\Name")) > 0 Then
            sName = Me.m_Directory.Value("Dev" & sKey & "\Name")
            sDepartment = Me.m_Directory.Value("Dev" & sKey & "\Department")
        Else
            If Len(sName) > 0 Then
                Me.m_Directory.Value("Tmp" & sKey) = sName
            Else
                sName = Me.m_Directory.Value("Tmp" & sKey)
            End If
        End If
        If Len(DigitsOnly(sTel)) > Me.m_MaxExtLength Then
            ' Feature codes such as *21*0123456 have enough digits but are not treated as
            ' external.
            If InStr("*#", Left(sTel, 1)) = 0 Then
                xCall.Value("External") = "1"
                xCall.SubPacket("Location", True) = Areas.GetLocation(sTel, Me.m_LocationId, True)
                If Len(sName) = 0 Then sName = "(" & xCall.Value("Location\DisplayName") & ")"
                ' When the location has no display name, the bracketed text would be empty, so it
                ' becomes the translated "(Unknown)".
                If sName = "()" Then
                    sName = "(" & QT("Unknown") & ")"
                End If
            End If
        End If
        xCall.Value("Tel") = sTel
        xCall.Value("Name") = sName
        xCall.Value("Department") = sDepartment
        xCall.Value("DisplayTel") = xCall.Value("Location\DisplayTel", sTel)
        If Len(sName) > 0 Then
            xCall.Value("DisplayName") = sName
        Else
            xCall.Value("DisplayName") = xCall.Value("Location\DisplayName")
        End If
        Return


    End Sub

#Region "CloudContacts"

    ''' <summary>
    ''' Gets a bearer token from the cloud contacts service. User, password, partner and mode are
    ''' posted as JSON to access_token. On HTTP 200, the access_token field of the JSON reply is
    ''' kept in m_CloudKey. The key is cleared first, so this request carries no old Authorization
    ''' header and a failed request leaves it empty.
    ''' </summary>
    Public Sub CloudLoad()

        '#############################################################################################
        '######  CloudContacts
        '#############################################################################################

        On Error GoTo ErrorHandler
        GoTo EndErrorHandler
ErrorHandler:
        Call Common.DealError(Err.Description & "  @  dev.CloudLoad")
        Resume Next
EndErrorHandler:
        Dim oReq As New dbPacket
        Dim sAccessCode As String = ""
        Dim sResp As String
        Dim xResult As dbPacket
        oReq.Value("username") = m_Config.Value("User")
        oReq.Value("password") = m_Config.Value("Password")
        oReq.Value("partner") = m_Branding2.GetText("CloudContacts", "")
        oReq.Value("mode") = "group"
        m_CloudKey = ""
        sResp = CloudRequest("access_token", sAccessCode, "POST", oReq.ToJson(""))
        If sAccessCode = "200" Then
            xResult = dbPacket.FromJson(sResp)
            m_CloudKey = xResult.Value("access_token")
        End If
        Return
    End Sub

    ''' <summary>
    ''' Sends one HTTP request to m_CloudUrl plus sUrl, using the system proxy with default
    ''' credentials and the bearer token when present. It returns the response body, and sResp
    ''' receives the numeric status code as text, such as "200" or "404". With no response it
    ''' returns an empty string and sResp keeps its value, so a caller testing for "200" sees
    ''' failure. An error inside sets sResp to "400" and carries on.
    ''' </summary>
    Public Function CloudRequest(sUrl As String, ByRef sResp As String, sMethod As String, sBody As String) As String

        '#############################################################################################
        '######  CloudContacts
        '#############################################################################################

        On Error GoTo ErrorHandler
        GoTo EndErrorHandler
ErrorHandler:
        Call Common.DealError(Err.Description & "  @  dev.CloudRequest")
        sResp = "400"
        Resume Next

EndErrorHandler:

        Dim Req As System.Net.HttpWebRequest = CType(WebRequest.Create(m_CloudUrl & sUrl), HttpWebRequest)
        Req.Proxy = WebRequest.GetSystemWebProxy
        Req.Proxy.Credentials = CredentialCache.DefaultCredentials
        Req.Method = sMethod
        If Len(m_CloudKey) > 0 Then Req.Headers.Item("Authorization") = "Bearer " & m_CloudKey
        Dim Resp As HttpWebResponse
        ' GET requests and empty bodies send no request stream, so the empty JSON that CloudSearch
        ' passes with GET is not sent.
        If Len(sBody) > 0 AndAlso sMethod <> "GET" Then
            Dim data As Byte() = Encoding.UTF8.GetBytes(sBody)
            Dim stream As Stream = Req.GetRequestStream()

            If stream IsNot Nothing Then

                stream.Write(data, 0, data.Length)

                stream.Close()

            End If
        End If

        ' CloudGetResponse also returns replies with error statuses, so 4xx and 5xx codes and
        ' bodies reach the caller.
        Resp = CloudGetResponse(Req)


        If Resp Is Nothing Then

            Return ""

        End If

        Dim receiveStream As Stream = Resp.GetResponseStream()

        Dim encode As Encoding = System.Text.Encoding.GetEncoding(0)

        Dim readStream As New StreamReader(receiveStream, encode)

        If readStream Is Nothing Then

            Return ""

        End If
        Dim s As String
        s = readStream.ReadToEnd()
        ' The status is stored as text after the body is read; a 201 becomes "201", which callers
        ' testing for "200" treat as failure.
        sResp = CInt(Resp.StatusCode)
        readStream.Close()
        receiveStream.Close()
        Resp.Close()

        Return s

    End Function

    ''' <summary>
    ''' Returns the response both for success and for HTTP error statuses: GetResponse throws
    ''' WebException for a non-success status, and that exception's Response property carries the
    ''' reply. A failure with no reply, such as an unreachable host, gives Nothing; exceptions of
    ''' other types go to the caller's handler.
    ''' </summary>
    Public Function CloudGetResponse(wReq As HttpWebRequest) As HttpWebResponse

        '#############################################################################################
        '######  CloudContacts
        '#############################################################################################

        Dim wResp As HttpWebResponse = Nothing

        Try

            wResp = CType(wReq.GetResponse(), HttpWebResponse)

        Catch ex As WebException

            wResp = TryCast(ex.Response, HttpWebResponse)

            If wResp IsNot Nothing Then Return wResp

        End Try

        Return wResp

    End Function

    ''' <summary>
    ''' Sends DELETE contacts/&lt;id&gt;; only HTTP 200 counts as success, and any other outcome
    ''' returns FAILURE NOROWS.
    ''' </summary>
    Private Function CloudDelete(sType As String, sEntityId As String) As dbResult

        '#############################################################################################
        '######  CloudContacts
        '#############################################################################################
        On Error GoTo ErrorHandler
        GoTo EndErrorHandler
ErrorHandler:
        Call Common.DealError(Err.Description & " @ dev.CloudDelete")
        Resume Next
EndErrorHandler:

        Dim sAccessCode As String = ""
        CloudRequest("contacts/" & sEntityId, sAccessCode, "DELETE", "")
        If sAccessCode = "200" Then Return New dbResult("SUCCESS")
        Return New dbResult("FAILURE", "NOROWS")

    End Function

    ''' <summary>
    ''' Maps the contact packet to the service's lowercase field names and posts it, to contacts for
    ''' a new contact or to contacts/&lt;id&gt; for an existing one. HTTP 200 returns SUCCESS with
    ''' no entity. Otherwise the first entry under Errors1 of the JSON reply becomes the failure
    ''' description.
    ''' </summary>
    Private Function CloudSave(sType As String, sEntityId As String, xValues As dbPacket)

        '#############################################################################################
        '######  CloudContacts
        '#############################################################################################
        On Error GoTo ErrorHandler
        GoTo EndErrorHandler
ErrorHandler:
        Call Common.DealError(Err.Description & " @ dev.CloudSave")
        Resume Next
EndErrorHandler:

        Dim sResp, sAccessCode As String
        Dim xEntity As New dbPacket("Entity")
        xEntity.Value("name", True) = xValues.Value("Contact")
        xEntity.Value("company", True) = xValues.Value("Company")
        xEntity.Value("phone1", True) = xValues.Value("Telephone\Phone1")
        xEntity.Value("phone2", True) = xValues.Value("Telephone\Phone2")
        xEntity.Value("phone3", True) = xValues.Value("Telephone\Phone3")
        xEntity.Value("address", True) = xValues.Value("Address\Main\Street")
        xEntity.Value("town", True) = xValues.Value("Address\Main\Town")
        xEntity.Value("postal_code", True) = xValues.Value("Address\Main\PostalCode")
        xEntity.Value("email", True) = xValues.Value("Email")
        xEntity.Value("website", True) = xValues.Value("Web")
        xEntity.Value("notes", True) = xValues.Value("Notes")
        sAccessCode = ""
        sResp = Me.CloudRequest("contacts" & IIf(Len(sEntityId) > 0, "/", "") & sEntityId, sAccessCode, "POST", xEntity.ToJson(""))
        Dim xResult As dbPacket = dbPacket.FromJson(sResp)
        If sAccessCode = "200" Then Return New dbResult("SUCCESS")
        Return New dbResult("FAILURE", "NOROWS", xResult.Value("Errors1\#1"))

    End Function

    Private Function CloudGetContactData(sType As String, sContactId As String) As dbResult

        '#############################################################################################
        '######  CloudContacts
        '#############################################################################################
        On Error GoTo ErrorHandler
        GoTo EndErrorHandler
ErrorHandler:
        Call Common.DealError(Err.Description & " @ dev.CloudGetContactData")
        Resume Next
EndErrorHandler:

        ' Looks the contact up through CloudSearch by id and wraps its first entity with the
        ' search's Result value, so a failed search passes its failure state through.
        Dim oResult As dbResult = CloudSearch("Contact", New dbFilter("Id", sContactId))
        Return New dbResult(oResult.Value("Result"), oResult.FirstEntity)

    End Function

    ''' <summary>
    ''' Queries the cloud contacts service and maps the reply back to local field names, the reverse
    ''' of CloudSave's mapping. The first filter present sets the query: Id as contacts/&lt;id&gt;,
    ''' Telephone as its digits in ?number=, or else Who, Where and What joined by spaces and
    ''' URL-encoded in ?who=. Reply entries are read as Data1, Data2 and so on, stopping at the
    ''' first missing one or at MaxRows (default 50).
    ''' </summary>
    Private Function CloudSearch(sType As String, Filter As dbPacket) As dbResult

        '#############################################################################################
        '######  CloudContacts
        '#############################################################################################
        On Error GoTo ErrorHandler
        GoTo EndErrorHandler
ErrorHandler:
        Call Common.DealError(Err.Description & "  @  dev.CloudSearch")
        Resume Next
EndErrorHandler:

        Dim xPacket, xEntity, xResult As dbPacket
        Dim xResult1 As New dbPacket
        Dim i, iMaxRows As Int32
        Dim sAccessCode As String = ""
        Dim sResponse, sTel, sId As String
        iMaxRows = Filter.Value("MaxRows", 50)
        sId = Filter.Value("Id")
        Dim sWhere As String = Trim(Filter.Value("Who") & " " & Filter.Value("Where") & " " & Filter.Value("What"))
        sTel = Filter.Value("Telephone")
        xResult = New dbPacket
        If Len(sId) > 0 Then
            sResponse = Me.CloudRequest("contacts/" & sId, sAccessCode, "GET", xResult1.ToJson(""))
        ElseIf Len(sTel) > 0 Then
            sResponse = Me.CloudRequest("contacts?number=" & DigitsOnly(sTel), sAccessCode, "GET", xResult1.ToJson(""))
        Else
            sResponse = Me.CloudRequest("contacts?who=" & HttpUtility.UrlEncode(sWhere), sAccessCode, "GET", xResult1.ToJson(""))
        End If
        ' A non-200 reply leaves xResult as an empty packet, so the loop finds no Data1 and the
        ' search returns FAILURE NODATA.
        If sAccessCode = "200" Then
            xResult = dbPacket.FromJson(sResponse)
        End If

        Dim xResultPacket As New dbPacket("Result")
        Dim xMyEntities As dbPacket = xResultPacket.SubPacket("Entities", True)
        For i = 1 To iMaxRows
            xPacket = xResult.SubPacket("Data" & i, False)
            If Not xPacket.Valid Then Exit For
            xEntity = New dbPacket("Entity")
            xEntity.Value("Id") = xPacket.Value("Id")
            xEntity.Value("Contact") = xPacket.Value("Name")
            xEntity.Value("Company") = xPacket.Value("Company")
            xEntity.Value("Telephone\Phone1") = xPacket.Value("Phone1")
            xEntity.Value("Telephone\Phone2") = xPacket.Value("Phone2")
            xEntity.Value("Telephone\Phone3") = xPacket.Value("Phone3")
            xEntity.Value("Address\Main\Street") = xPacket.Value("Address")
            xEntity.Value("Address\Main\Town") = xPacket.Value("Town")
            xEntity.Value("Address\Main\PostalCode") = xPacket.Value("Postal_code")
            xEntity.Value("Email") = xPacket.Value("Email")
            xEntity.Value("Web") = xPacket.Value("Website")
            xEntity.Value("Notes") = xPacket.Value("Notes")
            xEntity.Value("DisplayName") = GetDisplayName(xEntity)
            xMyEntities.Append(xEntity)
        Next
        If xMyEntities.Count = 0 Then
            Return New dbResult("FAILURE", "NODATA")
        End If
        xMyEntities.Sort("DisplayName", True)
        Return New dbResult("SUCCESS", xResultPacket)

    End Function

#End Region

    ''' <summary>
    ''' Passes a clone of the configuration to InitializeBase, which decides whether anything
    ''' changed.
    ''' </summary>
    Public Function Initialize(Config As dbPacket) As dbResult Implements IDevice.Initialize

        On Error GoTo ErrorHandler
        GoTo EndErrorHandler
ErrorHandler:
        Call Common.DealError(Err.Description & " @ Initialize")
        Resume Next
EndErrorHandler:

        Dim oConfig As dbPacket = Config.Clone("")
        Return Me.InitializeBase(oConfig)

    End Function

    ''' <summary>
    ''' Runs licensing and then LoadData, and does nothing while the device is ready and the
    ''' configuration unchanged. In SERVICECHECK mode, the branding default, a stored serial leads
    ''' to ServiceCheck; without one, the local trial in LicenseCheck decides. In BRANDING mode the
    ''' branding object is asked for the configured user's licence. WebValidate can still refuse
    ''' with licence NONE, and its License and AddinInclude values are written under the Evtavan
    ''' registry key.
    ''' </summary>
    Public Function Load() As dbResult Implements IDevice.Load

        On Error GoTo ErrorHandler
        GoTo EndErrorHandler
ErrorHandler:
        m_Error = Err.Description
        PostEventError("Error: " & m_Error)
        Resume Next
EndErrorHandler:

        Dim sIniFile As String
        Dim oResult As New dbResult("SUCCESS")
        ' A second Load with no configuration change in between returns SUCCESS at once; after a
        ' change, the device is unloaded and loaded again.
        If m_ConfigChanged = False And m_Ready = True Then Return oResult
        If m_Ready Then Me.Unload()

        '==================================================================================

        m_Ready = False
        m_Error = ""
        m_ConfigChanged = False
        m_Log = New dbPacket("Log")
        Me.AppendLog("Loading")

        If m_Config Is Nothing Then m_Config = New dbPacket
        m_Config.Value("FirstParty") = "1"
        ' Mode is blanked at the start, so it holds a licence only after WebValidate returns one
        ' below.
        My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\Classes\Evtavan", "Mode", "")
        Dim sService As String = Me.m_Branding2.GetText("Licensing", "SERVICECHECK")
        ' Setting MISSING first makes PostStateEvent see a change, since it raises STATEUPDATE
        ' only when the state differs, so the ONLINE or FAILED below gets reported.
        m_State = "MISSING"
        Dim sLicense As String
        If sService = "SERVICECHECK" Then
            m_License = m_Config.Value("LicenseRequired", "")
            If Len(m_License) = 0 Then 'Find default license type.
                ' The last non-empty entry wins, so the default list "CLIENT,CRM" gives CRM.
                For Each sLicense In Me.m_Branding2.GetText("ClientLicenses", "CLIENT,CRM").Split(",")
                    If Len(sLicense) > 0 Then m_License = sLicense
                Next
                m_Config.Value("LicenseRequired") = m_License
            End If

            If Len(My.Computer.Registry.GetValue(Me.RegistryKey, "Serial", "")) > 0 Then
                oResult = Me.ServiceCheck
            Else
                ' LicenseCheck returns -1 when the trial marker could not be written, 1 for a
                ' running trial or a matching licence code, and 0 otherwise.
                Select Case Me.LicenseCheck
                    Case -1
                        oResult = New dbResult("FAILURE", "NOPERMISSION", QT("Could not issue trial.") & " " & QT("Trying running as an administrator."))
                    Case 1
                        'ok
                    Case Else
                        oResult = New dbResult("FAILURE", "NOPERMISSION", QT("The trial has expired.") & " " & QT("Please obtain a license for continued use."))
                End Select
            End If

            If oResult.Success Then
                Me.PostStateEvent("ONLINE")
            Else
                ' A failed check can still report an allocated licence; when it is CRM, the check
                ' is repeated asking for CRM. If that also fails, the state becomes FAILED and the
                ' error is posted, but loading goes on with the steps below.
                m_License = oResult.Value("Licenses\License")
                If m_License = "CRM" Then
                    m_Config.Value("LicenseRequired") = m_License
                    oResult = Me.ServiceCheck
                End If
                If oResult.Success Then
                    Me.AppendLog(Replace("License failed, using <1> instead", "<1>", m_License))
                Else
                    m_License = ""
                    Me.PostStateEvent("FAILED")
                    Me.PostEventError(oResult.Value("Description"))
                    Me.AppendLog("License failed: " & My.Computer.Registry.GetValue(Me.RegistryKey, "Serial", ""))
                End If
            End If

        End If

        If Not Me.m_Branding2 Is Nothing AndAlso Len(sService) > 0 Then
            Dim oResult2 As dbPacket
            Dim sMsg As String = ""
            If sService = "BRANDING" Then
                ' The branding property name packs user and password as
                ' "License:<user>|<password>"; a missing reply or licence NONE stops Load with
                ' NOPERMISSION.
                oResult2 = CType(Me.m_Branding2.GetProperty("License:" & m_Config.Value("User") & "|" & m_Config.Value("Password")), dbPacket)
                If oResult2 IsNot Nothing AndAlso UCase(oResult2.Value("License")) <> "NONE" Then
                    m_License = oResult2.Value("License")
                Else
                    sMsg = "Your '<1>' license has expired. Please contact your maintainer."
                    sMsg = QT(sMsg, False, Me.m_Branding2.GetText("ApplicationDisplayName", ""))
                    Me.AppendLog(sMsg)
                    Return New dbResult("FAILURE", "NOPERMISSION", sMsg)
                End If
            End If
        End If

        ' WebValidate returns Nothing when validation is switched off or no reply comes back; an
        ' empty packet then lets loading continue.
        Dim oValidation As dbPacket = Me.WebValidate
        If oValidation Is Nothing Then oValidation = New dbPacket
        If UCase(oValidation.Value("License")) = "NONE" Then
            Return New dbResult("FAILURE", "NOPERMISSION")
        End If
        If Len(oValidation.Value("License")) > 0 Then My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\Classes\Evtavan", "Mode", oValidation.Value("License"))
        If Len(oValidation.Value("AddinInclude")) > 0 Then My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\Classes\Evtavan", "Include", oValidation.Value("AddinInclude"))
        ' Load's final result is LoadData's, which is PENDING.
        Return Me.LoadData()

    End Function

    ''' <summary>Load behind the licence check: the home location, the contacts and the call history.</summary>
    Friend Function LoadData() As dbResult

        On Error GoTo ErrorHandler
        GoTo EndErrorHandler
ErrorHandler:
        m_Error = Err.Description
        PostEventError("Error: " & m_Error)
        Resume Next
EndErrorHandler:

        '==================================================================================

        m_Data = New dbPacket
        ' LocationAreaId wins over Area; Val gives 0 for an empty value and reads leading digits
        ' otherwise, so "44x" gives 44.
        m_LocationId = CLng(Val(m_Config.Value("LocationAreaId", m_Config.Value("Area"))))
        Me.AppendLog("Loading areas")
        Areas.AddLocation(m_LocationId)
        m_TrunkAccess = m_Config.Value("TrunkAccess")
        m_CountryCode = m_Config.Value("LocationCountry")
        m_AreaCode = m_Config.Value("LocationArea")
        ' The location's country and area fields set the access codes and dialing rules that
        ' ExternalNo uses, and FirstLoad runs only after they are set.
        Dim xLocation As dbPacket = Areas.gLocations.SubPacket("Loc" & m_LocationId, False)
        m_Location = xLocation.Clone("Location")
        m_InternationalAccess = xLocation.Value("Country\InternationalAccess", "")
        m_StdAccess = xLocation.Value("Country\StdAccess", "")
        m_DialingRule = xLocation.Value("Area\DialingRule", "")
        m_OverlayCode = xLocation.Value("Area\OverlayCode", "")
        m_LocalAreas = xLocation.Value("Area\LocalAreas", "")
        Me.FirstLoad()
        m_Ready = True
        ' After a full load the result is PENDING rather than SUCCESS.
        Return New dbResult("PENDING")

    End Function

    ''' <summary>
    ''' Asks the licence server for this user's licence. It posts the user id, requested licence,
    ''' partner, server, location settings and stored serial, then parses the reply as a packet. The
    ''' reply is cached in the registry, with a hash kept in a second place. When the server cannot
    ''' be reached, the cached reply is used only if its hash still matches. A reply with
    ''' Errors\Error becomes FAILURE NOPERMISSION with that text as description.
    ''' </summary>
    Friend Function ServiceCheck() As dbResult
        Dim sError As String = ""

        On Error GoTo ErrorHandler
        GoTo EndErrorHandler
ErrorHandler:
        ' Err.LastDllError carries the Winsock code: 10060 is a connection timeout, 11001 host not
        ' found and 11004 no data record. Each of these gets a user message with a <1>
        ' placeholder, and other errors are logged with their own text.
        Select Case Err.LastDllError
            Case 10060
                sError = "<1> can't connect to the server. Please check your internet connection. If your connection is fine, please contact your maintainer."
            Case 11004
                sError = "<1> has no internet access. Please check your internet connection."
            Case 11001
                sError = "<1> has no internet access. Please check your internet connection."
            Case Else
                sError = Err.Description
                Call Common.DealError(sError & "  @  ServiceCheck")
        End Select

        Resume Next
EndErrorHandler:

        Dim oWebClient As New WebClient
        Dim oValues As New NameValueCollection
        Dim oIdentity As WindowsIdentity = WindowsIdentity.GetCurrent()
        ' The Windows account name, uppercased, identifies the user; without one, a GUID is
        ' created once and kept in the registry, so later checks send the same id.
        Dim sUserId As String = UCase(oIdentity.Name)
        If Len(sUserId) = 0 Then
            sUserId = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\Classes\OLEViewer TypeLib Reader", "", "")
            If Len(sUserId) = 0 Then
                sUserId = Common.GetGuid(False)
                My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\Classes\OLEViewer TypeLib Reader", "", sUserId)
            End If
        End If
        oValues.Add("UserId", sUserId)
        ' License is sent only when a user or a required licence is configured; NONE is sent when
        ' only the user is set.
        If Len(m_Config.Value("User")) > 0 Or Len(m_Config.Value("LicenseRequired")) > 0 Then
            oValues.Add("License", m_Config.Value("LicenseRequired", "NONE"))
        End If
        oValues.Add("PartnerId", Me.m_Branding2.GetText("PartnerId", ""))
        oValues.Add("Server", Me.m_Config.Value("Ip"))
        oValues.Add("LocationCountry", Me.m_Config.Value("LocationCountry"))
        oValues.Add("LocationArea", Me.m_Config.Value("LocationArea"))
        oValues.Add("Serial", My.Computer.Registry.GetValue(Me.RegistryKey, "Serial", ""))
        oValues.Add("Version", "2.6." & 12)
        oValues.Add("Revision", 17141)
        ' UploadValues throws on network failure; the handler then resumes past this statement,
        ' tResponse stays Nothing, and the cached-reply path below is taken.
        Dim tResponse As Byte() = oWebClient.UploadValues(My.Settings.ServiceCheckUrl, oValues)
        Dim oBasepacket As dbPacket
        Dim sEncoded As String = Common.EncodeHash(ApplicationName())
        If tResponse Is Nothing Then
            Dim sFailedData As String = My.Computer.Registry.GetValue(Me.RegistryKey, "Data", "")
            ' The cache is used only when its Common.EncodeHash matches the value stored under a
            ' name made from a hash of the application name; the decoded text is cut at ":#:" to
            ' drop the user id appended when it was saved.
            If Len(sFailedData) > 0 And My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\DigitalPersona\Applications\Sim", sEncoded, "") = Common.EncodeHash(sFailedData) Then
                sFailedData = Common.DecodeText(sFailedData)
                sFailedData = Left(sFailedData, InStr(sFailedData, ":#:") - 1)
                oBasepacket = UCClient.UCDatabase.StringToPacket(sFailedData)
            Else
                Return New dbResult("FAILURE", "TIMEOUT", sError)
            End If
        Else
            oBasepacket = UCClient.UCDatabase.StringToPacket(System.Text.Encoding.ASCII.GetString(tResponse))
        End If

        ' The cache holds the encoded packet XML plus ":#:" and the user id; both registry values
        ' are written only when this differs from what is stored.
        Dim sxml As String = Common.EncodeText(oBasepacket.OuterXml & ":#:" & sUserId)
        If sxml <> My.Computer.Registry.GetValue(Me.RegistryKey, "Data", "") Then
            My.Computer.Registry.SetValue(Me.RegistryKey, "Data", sxml)
            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\DigitalPersona\Applications\Sim", sEncoded, Common.EncodeHash(sxml))
        End If
        If Len(oBasepacket.Value("Errors\Error")) > 0 Then
            oBasepacket.Value("ErrorCode") = "NOPERMISSION"
            oBasepacket.Value("Description") = oBasepacket.Value("Errors\Error")
            Return New dbResult("FAILURE", oBasepacket)
        Else
            Return New dbResult("SUCCESS", oBasepacket)
        End If

    End Function

    ''' <summary>
    ''' Per-application key under HKEY_CURRENT_USER\Software named after ApplicationName with spaces
    ''' removed; "My Phone" gives HKEY_CURRENT_USER\Software\MyPhone.
    ''' </summary>
    Public Function RegistryKey() As String

        On Error GoTo ErrorHandler
        GoTo EndErrorHandler
ErrorHandler:
        Call Common.DealError(Err.Description & " @ devEquipment.RegistryKey")
        Resume Next
EndErrorHandler:
        Return "HKEY_CURRENT_USER\Software\" & Replace(Me.ApplicationName, " ", "")

    End Function

    ''' <summary>
    ''' Posts the same user and site details as ServiceCheck to the validation address and returns
    ''' the parsed reply. It returns Nothing when branding NoValidate is set or no reply comes back.
    ''' A branding integer flag decides whether the user id is sent as is or through
    ''' Common.EncodeText. Load reads License and AddinInclude from the result.
    ''' </summary>
    Private Function WebValidate() As dbPacket

        On Error GoTo ErrorHandler
        GoTo EndErrorHandler
ErrorHandler:
        Call Common.DealError(Err.Description & "  @  WebValidate")
        Resume Next
EndErrorHandler:

        If Common.IsTrue(Me.m_Branding2.GetInteger("NoValidate", 0)) Then Return Nothing

        Dim oWebClient As New WebClient
        Dim oValues As New NameValueCollection
        Dim oIdentity As WindowsIdentity = WindowsIdentity.GetCurrent()
        Dim sUserId As String = UCase(oIdentity.Name)
        If Len(sUserId) = 0 Then
            sUserId = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\Classes\OLEViewer TypeLib Reader", "", "")
            If Len(sUserId) = 0 Then
                sUserId = Common.GetGuid(False)
                My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\Classes\OLEViewer TypeLib Reader", "", sUserId)
            End If
        End If
        If Me.m_Branding2 Is Nothing Then Return Nothing
        If Common.IsFalse(Me.m_Branding2.GetInteger("ObfuscateUser", 0)) Then
            oValues.Add("UserId", sUserId)
        Else
            oValues.Add("UserId", Common.EncodeText(sUserId))
        End If
        oValues.Add("PartnerId", Me.m_Branding2.GetText("PartnerId", ""))
        oValues.Add("Server", Me.m_Config.Value("Ip"))
        oValues.Add("LocationCountry", Me.m_Config.Value("LocationCountry"))
        oValues.Add("LocationArea", Me.m_Config.Value("LocationArea"))
        oValues.Add("Serial", My.Computer.Registry.GetValue(Me.RegistryKey, "Serial", ""))
        oValues.Add("Version", "2.6." & 12)
        oValues.Add("Revision", 17141)

        ' As in ServiceCheck, a failed upload leaves tResponse Nothing once the handler resumes,
        ' giving a Nothing result.
        Dim tResponse As Byte() = oWebClient.UploadValues(My.Settings.ValidateUrl, oValues)
        If tResponse Is Nothing Then
            Return Nothing
        Else
            Return UCClient.UCDatabase.StringToPacket(System.Text.Encoding.ASCII.GetString(tResponse))
        End If

    End Function

    ''' <summary>
    ''' Local trial or licence check, used by Load when no serial is stored. A registry value holds
    ''' either a trial marker or a licence code. A trial marker is "g" followed by five hex digits
    ''' of the install day, counted from the epoch literal in the code. Returns 1 while the trial is
    ''' 0 to 30 days old, or when the code equals the lowercase hash of a 12-character string.
    ''' Returns 0 otherwise, and -1 when no marker could be written.
    ''' </summary>
    Private Function LicenseCheck() As Int32

        On Error GoTo ErrorHandler
        GoTo EndErrorHandler
ErrorHandler:
        Call Common.DealError(Err.Description & "  @  LicenseCheck")
        Resume Next
EndErrorHandler:

        Dim sUser As String = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\Classes\GnvHelper", "", Common.GetGuid(False))
        ' One character is taken from each of twelve fixed positions of the registry value, or of
        ' a fresh GUID string when the value is absent. The resulting string is the one whose hash
        ' a licence code must equal.
        sUser = Mid$(sUser, 2, 1) & Mid$(sUser, 4, 1) &
        Mid$(sUser, 6, 1) & Mid$(sUser, 8, 1) &
        Mid$(sUser, 10, 1) & Mid$(sUser, 12, 1) &
        Mid$(sUser, 15, 1) & Mid$(sUser, 16, 1) &
        Mid$(sUser, 18, 1) & Mid$(sUser, 20, 1) &
        Mid$(sUser, 22, 1) & Mid$(sUser, 25, 1)
        Dim sDate As String
        sDate = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\Classes\SetupSensor.2", "", "")
        If Len(sDate) = 0 Then
            ' First run writes the marker: "g", the day count in hex padded to five places, then
            ' part of a hash of a new GUID, all lowercase. A day count of 19723 is hex 4D0B,
            ' padded to 04D0B and stored as g04d0b followed by the hash text.
            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\Classes\SetupSensor.2", "", LCase(
            "g" & Right("00000000" & Hex$(DateDiff(DateInterval.Day, #1/1/1970#, Now)), 5) & Mid$(Common.EncodeHash(Common.GetGuid(False)), 7)))
            sDate = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\Classes\SetupSensor.2", "", "")
        End If
        If Len(sDate) = 0 Then Return -1
        If Left(sDate, 1) = "g" Then
            Dim iExp, iAge As Int32
            ' Reading reverses it, so "&h04d0b" gives 19723 as the start day; the trial end, 30
            ' days later, is posted as an error event each time this runs.
            iExp = Val("&h" & Mid(sDate, 2, 5))
            Dim dtStart As Date = DateAdd(DateInterval.Day, iExp, #1/1/1970#)
            iAge = DateDiff(DateInterval.Day, dtStart, Now)
            Me.PostEventError("Trial running until: " & DateAdd(DateInterval.Day, 30, dtStart).ToShortDateString)
            ' Age counts whole days from the start, so a start day after today gives a negative
            ' age and fails.
            If iAge >= 0 And iAge <= 30 Then Return 1
            Return 0
        End If
        If LCase(Common.EncodeHash(sUser)) = sDate Then Return 1
        Return 0

    End Function

    ''' <summary>
    ''' Only logs; connections, contacts and the database connection are left as they are, and Load
    ''' calls this before reloading.
    ''' </summary>
    Public Function Unload() As dbResult Implements IDevice.Unload

        On Error GoTo ErrorHandler
        GoTo EndErrorHandler
ErrorHandler:
        m_Error = Err.Description
        PostEventError("Error: " & m_Error)
        Resume Next
EndErrorHandler:
        Common.DiagnosticsOutput(">::Unload", "", "", "")
        Return New dbResult("SUCCESS")

    End Function

    ''' <summary>
    ''' Returns the Contact16 image for every picture name and state.
    ''' </summary>
    Public Function GetPicture(sPicture As String, sState As String) As System.Drawing.Image

        On Error GoTo ErrorHandler
        GoTo EndErrorHandler
ErrorHandler:
        Call Common.DealError(Err.Description & " @ GetPicture")
        Resume Next
EndErrorHandler:

        Select Case UCase(sPicture)
            Case "ICON"
                Return My.Resources.Contact16
            Case "ICON16"
                Return My.Resources.Contact16
            Case Else
                Return My.Resources.Contact16
        End Select

    End Function

    ''' <summary>
    ''' The text before the first colon selects the property, and the rest, when present, is an
    ''' argument, so "AREAS:44" lists areas of country id 44. Unknown names return Nothing.
    ''' </summary>
    Function GetProperty(sProperty As String) As Object Implements IDevice.GetProperty

        On Error GoTo ErrorHandler
        GoTo EndErrorHandler
ErrorHandler:
        Call Common.DealError(Err.Description & " @ GetProperty")
        Resume Next
EndErrorHandler:

        Select Case UCase(Left(sProperty, InStr(sProperty & ":", ":") - 1))
            Case "ICON16"
                Return My.Resources.Contact16
            Case "ICON32"
                Return My.Resources.Contact16
            Case "CONFIGURATION"
                If m_Config Is Nothing Then Return New dbPacket("Configuration")
                m_Config.Value("Id") = m_Id
                Return m_Config
            ' Runs ServiceCheck on each read. True when the allocated licence is the required one
            ' or CRM; False in any licensing mode other than SERVICECHECK.
            Case "LICENSED"
                Dim sService As String = Me.m_Branding2.GetText("Licensing", "SERVICECHECK")
                If sService = "SERVICECHECK" Then
                    Dim oPacket As dbResult = Me.ServiceCheck
                    If oPacket.Success Then
                        If m_Config.Value("LicenseRequired") = oPacket.Value("LicenseAllocated") Then Return True
                        If oPacket.Value("LicenseAllocated") = "CRM" Then Return True
                    End If
                End If
                Return False
            Case "SETTINGS"
                Return New dbPacket("Settings")
            Case "FEATURES"
                Return New dbPacket("Features")
            Case "CAPABILITIES"
                Return New dbPacket("Capabilities")
            Case "LOG"
                Return m_Log
            Case "BRANDING"
                Return m_Branding2
            Case "SHORTNAME"
                Return "fenveVan.device"
            Case "TYPE"
                Return "Device"
            Case "NAME"
                Return "Telephony driver"
            Case "ABNAME"
                Return "Core"
            Case "ERROR"
                Return m_Error
            Case "CONFIGURATIONCONTROLS"
                Dim xPacket As dbPacket
                xPacket = New dbPacket("ConfigurationControls")
                ' Configuration2 when an EWS value is configured, Configuration1 otherwise, and
                ' Configuration3 whenever the command line contains -Demo1.
                xPacket.Value("Page1\Id") = IIf(Len(m_Config.Value("EWS")) > 0, "Configuration2", "Configuration1")
                xPacket.Value("Page1\Name") = "Configuration"
                If InStr(Command(), "-Demo1", CompareMethod.Text) > 0 Then xPacket.Value("Page1\Id") = "Configuration3"
                Return xPacket
            Case "CONFIGURATION1", "CONFIGURATIONCONTROL"
                Return New ConfigControl With {.m_Device = Me}
            Case "LICENSE"
                Return m_License
            Case "DATA"
                m_Data.Value("State") = m_State
                Return m_Data
            Case "COUNTRIES"
                Dim xCountries As dbPacket
                xCountries = New dbPacket("Countries")
                ' Countries and areas come from the Areas.lib SQLite file in the application
                ' folder, and each name is shown as "code - name".
                Dim sAppPath As String = fenveVanGlobal.gCurrPath
                Dim xLocConn As SqliteConnection = New SqliteConnection
                If Environment.Is64BitProcess Then
                    xLocConn.ConnectionString = "Data Source=" & sAppPath & "Areas.lib"
                Else
                    xLocConn.ConnectionString = "Data Source=" & sAppPath & "Areas.lib"
                End If
                xLocConn.Open()
                Dim cmdCountries As SqliteCommand = New SqliteCommand("SELECT * FROM Country order by name", xLocConn)
                Dim rdCountries As SqliteDataReader = cmdCountries.ExecuteReader
                Dim xCountry As dbPacket
                If Not rdCountries Is Nothing Then
                    While rdCountries.Read
                        xCountry = New dbPacket
                        xCountry.Value("Id") = rdCountries!Id
                        xCountry.Value("Name") = rdCountries!Code & " - " & rdCountries!Name
                        xCountries.Append(xCountry)
                    End While
                    rdCountries.Close()
                Else
                    PostEventError("Areas.lib not available")
                End If
                xLocConn.Close()
                Return xCountries
            Case "AREAS"
                Dim xAreas As dbPacket
                xAreas = New dbPacket("Areas")
                Dim sAppPath As String = fenveVanGlobal.gCurrPath
                Dim xLocConn As SqliteConnection = New SqliteConnection
                ' The argument goes through Val, so "AREAS:44" queries country 44 and a bare
                ' "AREAS" queries 0.
                Dim iCountry As Int32 = Val(Mid(sProperty, InStr(sProperty & ":", ":") + 1))
                If Environment.Is64BitProcess Then
                    xLocConn.ConnectionString = "Data Source=" & sAppPath & "Areas.lib"
                Else
                    xLocConn.ConnectionString = "Data Source=" & sAppPath & "Areas.lib"
                End If
                xLocConn.Open()
                ' Non-geographic areas are excluded, and the areas are ordered by name.
                Dim cmdAreas As SqliteCommand = New SqliteCommand("SELECT Area.* FROM Area inner join Country on Area.CountryId=Country.Id where Country.Id=" & iCountry & " and not NonGeographic order by Area.Name", xLocConn)
                Dim rdAreas As SqliteDataReader = cmdAreas.ExecuteReader
                Dim xArea As dbPacket
                If Not rdAreas Is Nothing Then
                    While rdAreas.Read
                        xArea = New dbPacket
                        xArea.Value("Id") = rdAreas!Id
                        xArea.Value("Name") = rdAreas!Code & " - " & rdAreas!Name
                        xAreas.Append(xArea)
                    End While
                    rdAreas.Close()
                Else
                    PostEventError("Areas.lib not available")
                End If
                xLocConn.Close()
                Return xAreas
        End Select
        Return Nothing

    End Function

    ''' <summary>
    ''' Stores translation, branding and licence values given by the host. BRANDING2 falls back to
    ''' the BRANDING object when given Nothing or a branding whose Id is BRANDNONE, so later code
    ''' can read m_Branding2 as the branding in force. ADUSER replaces the global only when one is
    ''' already set, using a clone of the value.
    ''' </summary>
    Sub SetProperty(sProperty As String, value As Object) Implements IDevice.SetProperty

        On Error GoTo ErrorHandler
        GoTo EndErrorHandler
ErrorHandler:
        Call Common.DealError(Err.Description & " @ SetProperty")
        Resume Next
EndErrorHandler:
        Select Case UCase(sProperty)
            Case "TRANSLATION"
                fenveVanGlobal.m_Translate = value
            Case "BRANDING"
                Me.m_Branding = CType(value, IBranding)
            Case "BRANDING2"
                Me.m_Branding2 = CType(IIf((value Is Nothing), Me.m_Branding, value), IBranding)
                If m_Branding2 IsNot Nothing Then
                    If UCase(m_Branding2.Id) = "BRANDNONE" Then m_Branding2 = Me.m_Branding
                    Exit Sub
                End If
            Case "LICENSE"
                m_License = value
            Case "ADUSER"
                If fenveVanGlobal.gAdUser IsNot Nothing Then fenveVanGlobal.gAdUser = value.clone
        End Select
        Return
    End Sub

    ''' <summary>
    ''' Does not dial here. It raises a Private event with PrivateEvent MakeCall and the number, and
    ''' reports SUCCESS at once. Unlike PostPrivateEvent, it adds no EventNo or AccountId and uses
    ''' the key PrivateEvent rather than Private\Event.
    ''' </summary>
    Public Function MakeCall(sNumber As String, Optional sCustom As String = "") As dbResult Implements IDeviceTelephony.MakeCall

        On Error GoTo ErrorHandler
        GoTo EndErrorHandler
ErrorHandler:
        Call Common.DealError(Err.Description & " @ fenveVan.MakeCall(" & sNumber & ")")
        Resume Next
EndErrorHandler:
        Dim oPacket As New dbPacket
        oPacket.Value("Event") = "Private"
        oPacket.Value("PrivateEvent") = "MakeCall"
        oPacket.Value("Number") = sNumber
        RaiseDeviceEvent(oPacket)
        Return New dbResult("SUCCESS")

    End Function

    ''' <summary>
    ''' Answers FAILURE UNKNOWNCOMMAND for any code.
    ''' </summary>
    Function Feature(sCode As String, sState As String) As dbResult Implements IDevice.Feature

        On Error GoTo ErrorHandler
        GoTo EndErrorHandler
ErrorHandler:
        Call Common.DealError(Err.Description & " @ Feature(" & sCode & ")")
        Resume Next
EndErrorHandler:

        Return New dbResult("FAILURE", "UNKNOWNCOMMAND")

    End Function

    Public Function AgentLogin(sAgent As String, sGroup As String, sPassword As String) As dbResult Implements IDevice.AgentLogin

        On Error GoTo ErrorHandler
        GoTo EndErrorHandler
ErrorHandler:
        Call Common.DealError(Err.Description & " @ AgentLogin(" & sAgent & ")")
        Resume Next
EndErrorHandler:

        Return New dbResult("FAILURE", "UNKNOWNCOMMAND")

    End Function

    Function AgentChangeState(sAgent As String, sState As String) As dbResult Implements IDevice.AgentChangeState

        On Error GoTo ErrorHandler
        GoTo EndErrorHandler
ErrorHandler:
        Call Common.DealError(Err.Description & " @ AgentChangeState(" & sAgent & "=" & sState & ")")
        Resume Next
EndErrorHandler:

        Return New dbResult("FAILURE", "UNKNOWNCOMMAND")

    End Function

    Function AgentLogout(sAgent As String, sGroup As String) As dbResult Implements IDevice.AgentLogout

        On Error GoTo ErrorHandler
        GoTo EndErrorHandler
ErrorHandler:
        Call Common.DealError(Err.Description & " @ AgentLogout(" & sAgent & ")")
        Resume Next
EndErrorHandler:

        Return New dbResult("FAILURE", "UNKNOWNCOMMAND")

    End Function

    ''' <summary>
    ''' Pickup and the call-control members that follow, through SendDTMF, return FAILURE
    ''' UNKNOWNCOMMAND; ConnectionCommand calls them, ignores their result and answers PENDING.
    ''' </summary>
    Function Pickup(sNumber As String) As dbResult Implements IDeviceTelephony.Pickup

        On Error GoTo ErrorHandler
        GoTo EndErrorHandler
ErrorHandler:
        Call Common.DealError(Err.Description & " @ Pickup(" & sNumber & ")")
        Resume Next
EndErrorHandler:

        Return New dbResult("FAILURE", "UNKNOWNCOMMAND")

    End Function

    Public Function Answer(ConnectionId As String) As dbResult Implements IDevice.Answer

        On Error GoTo ErrorHandler
        GoTo EndErrorHandler
ErrorHandler:
        Call Common.DealError(Err.Description & " @ Answer")
        Resume Next
EndErrorHandler:

        Return New dbResult("FAILURE", "UNKNOWNCOMMAND")

    End Function

    Function Hangup(ConnectionId As String) As dbResult Implements IDevice.Hangup

        On Error GoTo ErrorHandler
        GoTo EndErrorHandler
ErrorHandler:
        Call Common.DealError(Err.Description & " @ Hangup")
        Resume Next
EndErrorHandler:

        Return New dbResult("FAILURE", "UNKNOWNCOMMAND")

    End Function

    Function Hold(ConnectionId As String) As dbResult Implements IDevice.Hold

        On Error GoTo ErrorHandler
        GoTo EndErrorHandler
ErrorHandler:
        Call Common.DealError(Err.Description & " @ Hold")
        Resume Next
EndErrorHandler:

        Return New dbResult("FAILURE", "UNKNOWNCOMMAND")

    End Function

    Function Unhold(ConnectionId As String) As dbResult Implements IDevice.Unhold

        On Error GoTo ErrorHandler
        GoTo EndErrorHandler
ErrorHandler:
        Call Common.DealError(Err.Description & " @ Unhold")
        Resume Next
EndErrorHandler:

        Return New dbResult("FAILURE", "UNKNOWNCOMMAND")

    End Function

    Public Function TransferBlind(ConnectionId As String, Number As String) As dbResult Implements IDevice.TransferBlind

        On Error GoTo ErrorHandler
        GoTo EndErrorHandler
ErrorHandler:
        Call Common.DealError(Err.Description & " @ TransferBlind(" & Number & ")")
        Resume Next
EndErrorHandler:

        Return New dbResult("FAILURE", "UNKNOWNCOMMAND")

    End Function

    Public Function Deflect(ConnectionId As String, Number As String) As dbResult Implements IDevice.Deflect

        On Error GoTo ErrorHandler
        GoTo EndErrorHandler
ErrorHandler:
        Call Common.DealError(Err.Description & " @ Deflect(" & Number & ")")
        Resume Next
EndErrorHandler:

        Return New dbResult("FAILURE", "UNKNOWNCOMMAND")

    End Function

    Public Function SetupTransfer(ConnectionId As String, Number As String) As dbResult Implements IDevice.SetupTransfer

        On Error GoTo ErrorHandler
        GoTo EndErrorHandler
ErrorHandler:
        Call Common.DealError(Err.Description & " @ SetupTransfer(" & Number & ")")
        Resume Next
EndErrorHandler:

        Return New dbResult("FAILURE", "UNKNOWNCOMMAND")

    End Function

    Public Function SetupConference(ConnectionId As String, Number As String) As dbResult Implements IDevice.SetupConference

        On Error GoTo ErrorHandler
        GoTo EndErrorHandler
ErrorHandler:
        Call Common.DealError(Err.Description & " @ SetupConference(" & Number & ")")
        Resume Next
EndErrorHandler:

        Return New dbResult("FAILURE", "UNKNOWNCOMMAND")

    End Function

    Public Function TransferCancel(ConnectionId As String, ConsultId As String) As dbResult Implements IDevice.TransferCancel

        On Error GoTo ErrorHandler
        GoTo EndErrorHandler
ErrorHandler:
        Call Common.DealError(Err.Description & " @ TransferCancel")
        Resume Next
EndErrorHandler:

        Return New dbResult("FAILURE", "UNKNOWNCOMMAND")

    End Function

    Public Function TransferComplete(ConnectionId As String, ConsultId As String) As dbResult Implements IDevice.TransferComplete

        On Error GoTo ErrorHandler
        GoTo EndErrorHandler
ErrorHandler:
        Call Common.DealError(Err.Description & " @ TransferComplete")
        Resume Next
EndErrorHandler:

        Return New dbResult("FAILURE", "UNKNOWNCOMMAND")

    End Function

    Public Function ConferenceComplete(ConnectionId As String, ConsultId As String) As dbResult Implements IDevice.ConferenceComplete

        On Error GoTo ErrorHandler
        GoTo EndErrorHandler
ErrorHandler:
        Call Common.DealError(Err.Description & " @ ConferenceComplete")
        Resume Next
EndErrorHandler:

        Return New dbResult("FAILURE", "UNKNOWNCOMMAND")

    End Function

    Public Function SendDTMF(ConnectionId As String, DTMF As String) As dbResult Implements IDevice.SendDTMF

        On Error GoTo ErrorHandler
        GoTo EndErrorHandler
ErrorHandler:
        Call Common.DealError(Err.Description & " @ SendDTMF")
        Resume Next
EndErrorHandler:

        Return New dbResult("FAILURE", "UNKNOWNCOMMAND")

    End Function

    ''' <summary>
    ''' The recording members answer COMMANDNOTSUPPORTED, a different code from the UNKNOWNCOMMAND
    ''' of the call-control members.
    ''' </summary>
    Public Function RecordStart(ConnectionId As String, Filename As String) As dbResult Implements IDevice.RecordStart

        Return New dbResult("FAILURE", "COMMANDNOTSUPPORTED")

    End Function

    Public Function RecordStop(ConnectionId As String) As dbResult Implements IDevice.RecordStop

        Return New dbResult("FAILURE", "COMMANDNOTSUPPORTED")

    End Function

    ''' <summary>
    ''' Configuration is taken by Initialize and InitializeBase; this member answers FAILURE
    ''' UNKNOWNCOMMAND.
    ''' </summary>
    Public Function Configure(Config As dbPacket) As dbResult Implements IDevice.Configure

        On Error GoTo ErrorHandler
        GoTo EndErrorHandler
ErrorHandler:
        Call Common.DealError(Err.Description & " @ Configure")
        Resume Next
EndErrorHandler:

        Return New dbResult("FAILURE", "UNKNOWNCOMMAND")

    End Function

    ''' <summary>
    ''' Delete, Save and Search pass straight to the local contact methods, which choose between the
    ''' file and the cloud.
    ''' </summary>
    Public Function Delete(sType As String, sEntityId As String) As dbResult Implements IDevice.Delete

        On Error GoTo ErrorHandler
        GoTo EndErrorHandler
ErrorHandler:
        Call Common.DealError(Err.Description & " @ DeleteMessage")
        Resume Next
EndErrorHandler:

        Return DeleteLocal(sType, sEntityId)

    End Function

    Public Function Save(sType As String, sEntityId As String, xValues As dbPacket) As dbResult Implements IDevice.Save

        On Error GoTo ErrorHandler
        GoTo EndErrorHandler
ErrorHandler:
        Call Common.DealError(Err.Description & " @ Save")
        Resume Next
EndErrorHandler:

        Return SaveLocal(sType, sEntityId, xValues)

    End Function

    Public Function Search(sType As String, Filter As dbPacket) As dbResult Implements IDevice.Search

        On Error GoTo ErrorHandler
        GoTo EndErrorHandler
ErrorHandler:
        Call Common.DealError(Err.Description & "  @  Search")
        Resume Next
EndErrorHandler:

        Return SearchLocal(sType, Filter)

    End Function

    ''' <summary>
    ''' Returns Nothing; call actions are attached to connection packets by AddCallActions instead.
    ''' </summary>
    Public Function GetActions(oEntity As dbPacket, sEntityType As String) As dbPacket Implements IDevice.GetActions

        On Error GoTo ErrorHandler
        GoTo EndErrorHandler
ErrorHandler:
        Call Common.DealError(Err.Description & "  @  basDevice.GetActions")
        Resume Next
EndErrorHandler:
        Return Nothing

    End Function

    ''' <summary>
    ''' With bStyleOnly, an empty destination is Valid, a 3- to 5-character string of digits, * or #
    ''' is InternalOK, and anything else is Im. So "1234" and "*21" are InternalOK, while "0123456"
    ''' and "12a" are Im. Without bStyleOnly, any input gets the combined Ex and Mo flags.
    ''' </summary>
    Public Function ValidateDestination(sDestination As String, bStyleOnly As Boolean) As Interfaces.ValidationResult Implements IDevice.ValidateDestination

        On Error GoTo ErrorHandler
        GoTo EndErrorHandler
ErrorHandler:
        Call Common.DealError(Err.Description & "  @  basDevice.ValidateDestination")
        Resume Next
EndErrorHandler:

        If bStyleOnly Then
            If Len(sDestination) = 0 Then Return ValidationResult.Valid
            If DigitsOnly(sDestination) = sDestination Then
                If Len(sDestination) > 2 And Len(sDestination) < 6 Then
                    Return ValidationResult.InternalOK
                End If
                Return ValidationResult.Im
            End If
            Return ValidationResult.Im
        End If
        Return ValidationResult.Ex Or ValidationResult.Mo

    End Function

    ''' <summary>
    ''' Turns a dialled number into the form sent out, using the home location's access codes from
    ''' LoadData. Numbers up to m_MaxExtLength characters and * codes come back unchanged.
    ''' International numbers are normalised, and a home-country number is rewritten in national
    ''' form. Then country-specific rules apply when there is no access code, or else the trunk
    ''' access prefix is added.
    ''' </summary>
    Public Function ExternalNo(sDest As String) As String

        On Error GoTo ErrorHandler
        GoTo EndErrorHandler
ErrorHandler:
        Call Common.DealError(Err.Description & "  @  ExternalNo")
        Resume Next
EndErrorHandler:

        If Len(sDest) <= m_MaxExtLength Then GoTo AllDone
        If Left(sDest, 1) = "*" Then GoTo AllDone
        ' With international access "00", "0044..." becomes "+44...", which Areas.FixInternational
        ' then normalises.
        If Len(m_InternationalAccess) > 0 AndAlso Left(sDest, Len(m_InternationalAccess)) = m_InternationalAccess Then
            sDest = "+" & Mid(sDest, Len(m_InternationalAccess) + 1)
        End If
        If Left(sDest, 1) = "+" Then
            sDest = Areas.FixInternational(sDest)
        End If
        ' Back to the access-code form with digits only, so "+44 20 7946 0000" becomes
        ' "00442079460000" with access "00".
        If Left(sDest, 1) = "+" Then sDest = m_InternationalAccess & Mid(sDest, 2)
        sDest = DigitsOnly(sDest)
        ' Home-country numbers lose the international and country prefix and gain the national
        ' access code if it is missing. With country "44" and national access "0",
        ' "00442079460000" becomes "02079460000".
        If Left(sDest, Len(m_InternationalAccess) + Len(m_CountryCode)) = m_InternationalAccess & m_CountryCode Then
            sDest = Mid(sDest, Len(m_InternationalAccess) + Len(m_CountryCode) + 1)
            If Left(sDest, Len(m_StdAccess)) <> m_StdAccess Then
                sDest = m_StdAccess & sDest
            End If
        End If
        ' This ends up as the national access code, or as the international one when the number
        ' starts with it. It is empty when the location has no national access code and the number
        ' does not start with the international one; that case goes to the country branches.
        Dim sStdAccess As String = m_StdAccess
        If Left(sDest, Len(m_InternationalAccess)) = m_InternationalAccess Then
            sStdAccess = m_InternationalAccess
        End If
        If Len(sStdAccess) = 0 Then ' Assume unrecognised
            ' Country "x": the trunk prefix is removed, and a 10-digit number gets a leading 1.
            If m_CountryCode = "x" Then
                If Len(m_TrunkAccess) > 0 AndAlso Left(sDest, Len(m_TrunkAccess)) = m_TrunkAccess Then sDest = Mid(sDest, Len(m_TrunkAccess) + 1)
                If Len(sDest) = 10 Then sDest = "1" & sDest
            ElseIf m_CountryCode = "1" Then
                ' Country "1": the trunk prefix is removed only when at least 10 digits remain
                ' after it, so a short number that starts with the trunk digit keeps that digit.
                If Len(m_TrunkAccess) > 0 AndAlso Left(sDest, Len(m_TrunkAccess)) = m_TrunkAccess Then
                    If Len(sDest) >= Len(m_TrunkAccess) + 10 Then
                        sDest = Mid(sDest, Len(m_TrunkAccess) + 1)
                    End If
                End If
                If Len(sDest) = 10 Then
                    sStdAccess = ""
                    ' LocalAreas "*" treats every 10-digit number as local and jumps to
                    ' AddCountry, which adds only the trunk prefix.
                    If m_LocalAreas = "*" Then
                        GoTo AddCountry
                    ElseIf Len(m_LocalAreas) > 0 Then
                        ' A listed local prefix marks the number local. With a dialing rule
                        ' starting "7", the first three digits are dropped; otherwise the 10
                        ' digits are kept. No match adds a leading 1. Example: LocalAreas
                        ' "212,646" with rule "7D" turns "6465550100" into "5550100".
                        For Each sLocalArea As String In m_LocalAreas.Split(",")
                            If Len(sLocalArea) = 0 Then GoTo NextLocalArea
                            If Left(sDest, Len(sLocalArea)) = sLocalArea Then
                                sStdAccess = "L"
                                If Left(m_DialingRule, 1) = "7" Then
                                    sDest = Mid(sDest, 4)
                                End If
                                Exit For
                            End If
NextLocalArea:
                        Next
                        If Len(sStdAccess) = 0 Then
                            sDest = "1" & sDest
                        End If
                    Else
                        ' Without a local list, the own area code takes the first rule character
                        ' and an overlay code the second. "7" drops the three-digit area code, "D"
                        ' dials the 10 digits, and anything else adds a leading 1. With area 212
                        ' and rule "7D", "2125550100" gives "5550100" and "3105550100" gives
                        ' "13105550100".
                        If Left(sDest, 3) = m_AreaCode Then
                            sStdAccess = Left(m_DialingRule, 1)
                        ElseIf InStr(m_OverlayCode, Left(sDest, 3)) > 0 Then
                            sStdAccess = Mid(m_DialingRule, 2, 1)
                        End If
                        Select Case sStdAccess
                            Case "7"
                                sDest = Mid(sDest, 4)
                            Case "D" ' Dial anyway
                            Case Else
                                sDest = "1" & sDest
                        End Select
                    End If
                End If
            ElseIf m_CountryCode = "7" Then
                ' Country "7": the trunk prefix is removed, a leading "88" is cut to "8", and the
                ' own area code is stripped. Numbers still longer than 7 digits then get a leading
                ' 8.
                If Len(m_TrunkAccess) > 0 AndAlso Left(sDest, Len(m_TrunkAccess)) = m_TrunkAccess Then sDest = Mid(sDest, Len(m_TrunkAccess) + 1)
                If Left(sDest, 2) = "88" Then sDest = Mid(sDest, 2)
                If Left(sDest, Len(m_AreaCode)) = m_AreaCode Then
                    sDest = Mid(sDest, Len(m_AreaCode) + 1)
                End If
                If Len(sDest) > 7 Then sDest = "8" & sDest
            End If
AddCountry:
            ' Each number from the country branches gets the trunk prefix in front; with trunk
            ' "9", "5550100" becomes "95550100".
            sDest = m_TrunkAccess & sDest
        ElseIf m_TrunkAccess = Left(sStdAccess, Len(m_TrunkAccess)) And Len(m_TrunkAccess) > 0 Then
            If Left(sDest, Len(m_TrunkAccess & m_InternationalAccess)) <> m_TrunkAccess & m_InternationalAccess Then
                sDest = m_TrunkAccess & sDest
            End If
        Else
            ' Otherwise the trunk prefix is added when the number does not already start with it,
            ' so trunk "9" and "02079460000" give "902079460000". With country code 39 and trunk
            ' "0", it is added even when the number already starts with 0.
            If Left(sDest, Len(m_TrunkAccess)) <> m_TrunkAccess Then
                sDest = m_TrunkAccess & sDest
            ElseIf m_TrunkAccess = "0" And m_CountryCode = "39" Then
                sDest = m_TrunkAccess & sDest
            End If
        End If
AllDone:
        Return sDest

    End Function

    Public Function GetPicture(sPicture As String) As System.Drawing.Image Implements IDeviceAll.GetPicture

        Return GetPicture(sPicture, "")

    End Function

    Public Function RecordResume(ConnectionId As String) As dbResult Implements IDevice.RecordResume

        Return New dbResult("FAILURE", "COMMANDNOTSUPPORTED")

    End Function

    Public Function RecordSuspend(ConnectionId As String) As dbResult Implements IDevice.RecordSuspend

        Return New dbResult("FAILURE", "COMMANDNOTSUPPORTED")

    End Function

    Public Function TransferVM(ConnectionId As String, Number As String) As dbResult Implements IDevice.TransferVM

        'Transfer to voicemail
        Return New dbResult("FAILURE", "COMMANDNOTSUPPORTED")

    End Function

    ''' <summary>
    ''' Receives DoAction1's unrecognised actions and answers COMMANDNOTSUPPORTED.
    ''' </summary>
    Public Function DoAction1Custom(sAction As String, sContactId As String, xValues As dbPacket) As dbResult

        On Error GoTo ErrorHandler
        GoTo EndErrorHandler
ErrorHandler:
        m_Error = Err.Description
        AppendLog("Error: " & sAction & "-" & m_Error)
        Resume Next
EndErrorHandler:
        Return New dbResult("FAILURE", "COMMANDNOTSUPPORTED")

    End Function

    Function GetContactData(sType As String, sId As String) As dbResult Implements IDeviceTelephony.GetContactData

        Return GetLocalContactData(sType, sId)

    End Function

#Region "Properties"

    Property Id() As String Implements IDevice.Id
        Set(ByVal value As String)
            m_Id = value
        End Set
        Get
            Return m_Id
        End Get
    End Property

    Property Disabled() As Boolean Implements IDevice.Disabled
        Set(ByVal value As Boolean)
            m_Disabled = value
        End Set
        Get
            Return m_Disabled
        End Get
    End Property

    ''' <summary>
    ''' This and the ringing, held and connected ids below are recomputed by SetActiveConnection
    ''' after each connection event.
    ''' </summary>
    Public ReadOnly Property ActiveConnectionId As String Implements IDevice.ActiveConnectionId
        Get
            Return m_ActiveConnectionId
        End Get
    End Property

    Public ReadOnly Property RingingConnectionId As String
        Get
            Return m_RingingConnectionId
        End Get
    End Property

    Public ReadOnly Property HeldConnectionId As String
        Get
            Return m_HeldConnectionId
        End Get
    End Property

    Public ReadOnly Property ConnectedConnectionId As String
        Get
            Return m_ConnectedConnectionId
        End Get
    End Property

    ''' <summary>
    ''' Looks a connection up by id only, passing an empty state.
    ''' </summary>
    Public Function GetConnection(ConnectionId As String) As Connection Implements IDevice.GetConnection
        Return GetConnection(ConnectionId, "")
    End Function

    ''' <summary>
    ''' Finds a connection and returns a new Connection built from a clone of the stored one, with
    ''' AddCallActions applied to the clone. ConnectionId and State are in/out. "*" or an empty id
    ''' selects the first connection whose state appears in the comma-separated State list,
    ''' case-insensitive, or the first connection of all when State is empty. On a match, both
    ''' arguments receive the found id and state; otherwise Nothing is returned.
    ''' </summary>
    Public Function GetConnection(ByRef ConnectionId As String, ByRef State As String) As Connection Implements IDevice.GetConnection

        On Error GoTo ErrorHandler
        GoTo EndErrorHandler
ErrorHandler:
        Call Common.DealError(Err.Description & " @ GetConnection")
        Resume Next
EndErrorHandler:

        If ConnectionId = "*" Then ConnectionId = ""
        ' A 32-character id is tried as a GUID without hyphens and rewritten in hyphenated form by
        ' Guid.ToString, so a hyphenless GUID can match an id stored with hyphens.
        If Len(ConnectionId) = 32 Then
            Dim tmp = Guid.Empty
            If Guid.TryParse(ConnectionId, tmp) Then ConnectionId = tmp.ToString
        End If

        Dim xConnection As dbPacket
        SyncLock m_ConnectionsLock
            For Each oConn As Connection In Connections
                If oConn Is Nothing OrElse Len(oConn.Id) = 0 Then GoTo NextConnection
                If oConn.Id = ConnectionId Then
                    ConnectionId = oConn.Id
                    State = oConn.Value("State")
                    xConnection = oConn.Clone("")
                    AddCallActions(xConnection)
                    Return New Connection(xConnection)
                End If
                ' The state test is a substring check against State & ",", so State "Held,Ringing"
                ' matches a HELD or a RINGING connection.
                If Len(ConnectionId) = 0 AndAlso (InStr(State & ",", oConn.Value("State") & ",", CompareMethod.Text) Or Len(State) = 0) Then
                    ConnectionId = oConn.Id
                    State = oConn.Value("State")
                    xConnection = oConn.Clone("")
                    AddCallActions(xConnection)
                    Return New Connection(xConnection)
                End If
NextConnection:
            Next
        End SyncLock
        Return Nothing
    End Function

    ''' <summary>
    ''' Counts only connections with an id, starting at 1, matching ConnectionIndex; 0 or an index
    ''' past the count returns Nothing.
    ''' </summary>
    Public Function GetConnection(ByRef iIndex As Int32) As Connection Implements IDevice.GetConnection

        On Error GoTo ErrorHandler
        GoTo EndErrorHandler
ErrorHandler:
        Call Common.DealError(Err.Description & " @ GetConnection (Index)")
        Resume Next
EndErrorHandler:

        Dim xConnection As dbPacket
        Dim iCount As Int32
        For Each oConn As Connection In Connections
            If oConn Is Nothing OrElse Len(oConn.Id) = 0 Then GoTo NextConnection
            iCount += 1
            If iCount = iIndex Then
                xConnection = oConn.Clone("")
                AddCallActions(xConnection)
                Return New Connection(xConnection)
            End If
NextConnection:
        Next

        Return Nothing

    End Function

    ''' <summary>
    ''' Counts connections with a non-empty id, so freed slots and slot 0 are not counted.
    ''' </summary>
    ReadOnly Property ConnectionsCount As Integer Implements IDevice.ConnectionsCount
        Get

            On Error GoTo ErrorHandler
            GoTo EndErrorHandler
ErrorHandler:
            Call Common.DealError(Err.Description & " @ ConnectionsCount")
            Resume Next
EndErrorHandler:

            Dim iReply As Int32 = 0
            SyncLock m_ConnectionsLock
                For Each oConn As Connection In Connections
                    If oConn Is Nothing OrElse Len(oConn.Id) = 0 Then GoTo NextConnection
                    iReply += 1
NextConnection:
                Next
            End SyncLock
            Return iReply

        End Get

    End Property

    ''' <summary>
    ''' 1-based position among connections with an id, the same numbering GetConnection(iIndex)
    ''' uses; 0 when the id is not found.
    ''' </summary>
    Default ReadOnly Property ConnectionIndex(ByVal sId As String) As Int32 Implements IDevice.ConnectionIndex
        Get

            On Error GoTo ErrorHandler
            GoTo EndErrorHandler
ErrorHandler:
            Call Common.DealError(Err.Description & " @ ConnectionIndex")
            Resume Next
EndErrorHandler:

            Dim iCount As Int32 = 0
            SyncLock m_ConnectionsLock
                For Each oConn As Connection In Connections
                    If oConn Is Nothing Then GoTo NextConnection
                    If Len(oConn.Id) > 0 Then
                        iCount += 1
                        If oConn.Id = sId Then
                            Return iCount
                        End If
                    End If
NextConnection:
                Next
            End SyncLock

            Return 0

        End Get
    End Property

    ''' <summary>
    ''' Setting State directly goes around PostStateEvent: no STATEUPDATE is raised, and
    ''' PostStateEvent's change test then compares against this value.
    ''' </summary>
    Property State() As String Implements IDevice.State
        Set(ByVal value As String)
            m_State = value
        End Set
        Get
            Return m_State
        End Get
    End Property

#End Region
#Region "Methods"

    ''' <summary>
    ''' Stores a new configuration and flags it changed, so the next Load reloads; an equal
    ''' configuration returns SUCCESS with nothing changed. A missing or invalid packet becomes an
    ''' empty Configuration. The instance id comes from the configuration's Id, or from a new GUID
    ''' when it has none.
    ''' </summary>
    Friend Function InitializeBase(Config As dbPacket) As dbResult

        On Error GoTo ErrorHandler
        GoTo EndErrorHandler
ErrorHandler:
        Call Common.DealError(Err.Description & " @ InitializeBase")
        Resume Next
EndErrorHandler:

        If m_Config IsNot Nothing AndAlso m_Config.Equals(Config) Then Return New dbResult("SUCCESS")
        m_Config = Config
        m_ConfigChanged = True
        If m_Config Is Nothing OrElse Not m_Config.Valid Then m_Config = New dbPacket("Configuration")
        m_Id = m_Config.Value("Id", Common.GetGuid(False))
        Me.AppendLog("Initializing")
        Return New dbResult("SUCCESS")

    End Function

    ''' <summary>
    ''' Raises a Private event with the name under Private\Event, numbered from the shared EventNo.
    ''' The packet gets this device's id unless it already has an AccountId.
    ''' </summary>
    Private Sub PostPrivateEvent(sEvent As String, Optional Vars As dbPacket = Nothing)

        On Error GoTo ErrorHandler
        GoTo EndErrorHandler
ErrorHandler:
        Call Common.DealError(Err.Description & " @ PostPrivateEvent")
        Resume Next
EndErrorHandler:

        If Vars Is Nothing Then Vars = New dbPacket("Packet")
        ' Wraps after 100000, so 99999 becomes 100000 and the next event gets 1.
        Me.EventNo = IIf(Me.EventNo = 100000, 1, Me.EventNo + 1)
        Vars.Value("EventNo") = Me.EventNo
        Vars.Value("Event") = "Private"
        Vars.Value("Private\Event") = sEvent
        If Len(Vars.Value("AccountId")) = 0 Then Vars.Value("AccountId") = m_Id
        RaiseDeviceEvent(Vars)

    End Sub

#Region "BasDeviceHoist"


    ''' <summary>
    ''' General event sender: the name goes in Event and EventNo advances. AccountId defaults to
    ''' this device's id, so a forwarded packet with its own account keeps it.
    ''' </summary>
    Friend Sub PostEvent(sEvent As String, Optional Vars As dbPacket = Nothing)

        On Error GoTo ErrorHandler
        GoTo EndErrorHandler
ErrorHandler:
        Call Common.DealError(Err.Description & " @ PostEvent")
        Resume Next
EndErrorHandler:

        If Vars Is Nothing Then Vars = New dbPacket
        EventNo = IIf(EventNo = 100000, 1, EventNo + 1)
        Vars.Value("EventNo") = EventNo
        Vars.Value("Event") = sEvent
        If Len(Vars.Value("AccountId")) = 0 Then Vars.Value("AccountId") = m_Id
        RaiseDeviceEvent(Vars)

    End Sub

    ''' <summary>
    ''' Translates the text with the application name as its &lt;1&gt; parameter, logs it, and
    ''' raises an ERROR event carrying the translated text.
    ''' </summary>
    Friend Sub PostEventError(sError As String)

        On Error GoTo ErrorHandler
        GoTo EndErrorHandler
ErrorHandler:
        Call Common.DealError(Err.Description & " @ PostEventError")
        Resume Next
EndErrorHandler:

        Dim xPacket As dbPacket = New dbPacket
        sError = QT(sError, False, Me.ApplicationName)
        AppendLog(QT("Error:") & " " & sError)
        EventNo = IIf(EventNo = 100000, 1, EventNo + 1)
        xPacket.Value("EventNo") = EventNo
        xPacket.Value("Event") = "ERROR"
        xPacket.Value("Text") = sError
        If Len(xPacket.Value("AccountId")) = 0 Then xPacket.Value("AccountId") = m_Id
        RaiseDeviceEvent(xPacket)

    End Sub

    ''' <summary>
    ''' Raises an INFO event; unlike PostEventError, the text is logged and sent without
    ''' translation.
    ''' </summary>
    Friend Sub PostEventInfo(sInfo As String)

        On Error GoTo ErrorHandler
        GoTo EndErrorHandler
ErrorHandler:
        Call Common.DealError(Err.Description & " @ PostEventInfo")
        Resume Next
EndErrorHandler:

        Dim xPacket As dbPacket = New dbPacket
        AppendLog(QT("Information:") & " " & sInfo)
        EventNo = IIf(EventNo = 100000, 1, EventNo + 1)
        xPacket.Value("EventNo") = EventNo
        xPacket.Value("Event") = "INFO"
        xPacket.Value("Text") = sInfo
        If Len(xPacket.Value("AccountId")) = 0 Then xPacket.Value("AccountId") = m_Id
        RaiseDeviceEvent(xPacket)

    End Sub

    ''' <summary>
    ''' Raises STATEUPDATE when the uppercased state differs from m_State, adding availability when
    ''' given. Going ONHOOK while m_MultiDev is False first raises CONNECTIONREMOVE for each valid
    ''' stored connection. It then shrinks the table back to slot 0, so no call entry outlives the
    ''' on-hook state.
    ''' </summary>
    Protected Sub PostStateEvent(sDeviceState As String, Optional sAvailability As String = "")

        On Error GoTo ErrorHandler
        GoTo EndErrorHandler
ErrorHandler:
        Call Common.DealError(Err.Description & " @ PostStateEvent")
        Resume Next
EndErrorHandler:

        ' A repeated report of the same state is dropped here, before any event or connection
        ' clean-up.
        If m_State = UCase(sDeviceState) Then Exit Sub
        Dim xPacket As dbPacket = New dbPacket("Packet")
        xPacket.Value("Event") = "STATEUPDATE"
        m_State = UCase(sDeviceState)
        xPacket.Value("State") = m_State
        If Len(sAvailability) > 0 Then
            m_Availability = UCase(sAvailability)
            xPacket.Value("Availability") = m_Availability
        End If
        If Len(xPacket.Value("AccountId")) = 0 Then xPacket.Value("AccountId") = m_Id
        If m_State = "ONHOOK" AndAlso m_MultiDev = False Then
            If UBound(Connections) > 0 Then
                Dim xData As dbPacket
                SyncLock m_ConnectionsLock
                    For Each xConnection In Connections
                        If xConnection Is Nothing Then GoTo NextConnection
                        If Not xConnection.Valid Then GoTo NextConnection
                        xData = xConnection.Clone("")
                        xData.Value("AccountId") = m_Id
                        xData.Value("Event") = "CONNECTIONREMOVE"
                        EventNo = IIf(EventNo = 100000, 1, EventNo + 1)
                        xData.Value("EventNo") = EventNo
                        RaiseDeviceEvent(xData)
NextConnection:
                    Next
                    ' ReDim Preserve to bound 0 keeps only the unused slot 0.
                    ReDim Preserve Connections(0)
                End SyncLock
            End If
        End If
        EventNo = IIf(EventNo = 100000, 1, EventNo + 1)
        xPacket.Value("EventNo") = EventNo
        RaiseDeviceEvent(xPacket)
        Return
    End Sub

    ''' <summary>
    ''' Applies one connection report to the Connections table and reports the result. sState picks
    ''' the event: CLEARED removes, UPDATE changes details but not the state, a leading "_" sends a
    ''' Private event with that state, REFRESH takes the state from Vars, and anything else is a new
    ''' state. The report is merged into the stored connection, and a cleared call is written to
    ''' history with its slot freed. The device state is then derived from the remaining connections
    ''' before the connection event and STATEUPDATE are raised.
    ''' </summary>
    Private Sub PostConnectionEvent(ConnId As String, sState As String, Optional Vars As dbPacket = Nothing)

        On Error GoTo ErrorHandler
        GoTo EndErrorHandler
ErrorHandler:
        Call Common.DealError(Err.Description & " @ PostConnectionEvent")
        Resume Next
EndErrorHandler:

        Dim bSame, bSame2 As Boolean
        Dim i As Int32
        Dim sDeviceState As String = "ONHOOK"
        If Len(ConnId) = 0 Then Exit Sub
        If Vars Is Nothing Then Vars = New dbPacket
        sState = UCase(sState)
        If sState = "CLEARED" Then
            Vars.Value("Event") = "CONNECTIONREMOVE"
        ElseIf sState = "REFRESH" Then
            sState = Vars.Value("State")
            bSame2 = True
            bSame = True
        ElseIf sState = "UPDATE" Then
            Vars.Value("Event") = "CONNECTIONUPDATE"
        ElseIf Left(sState, 1) = "_" Then
            Vars.Value("Event") = "Private"
            Vars.Value("Private\State") = sState
            sState = ""
        Else
            Vars.Value("Event") = "CONNECTIONUPDATE"
            Vars.Value("State") = sState
        End If

        ' Number moves into Call\CallerTel for RINGING or QUEUED reports and into Call\CalledTel
        ' otherwise, and is then cleared from the packet.
        Dim sTel As String = Vars.Value("Number")
        If Len(sTel) > 0 Then
            If InStr("," & "Ringing" & "," & "Queued" & ",", "," & sState & ",", CompareMethod.Text) > 0 Then
                Vars.Value("Call\CallerTel") = sTel
            Else
                Vars.Value("Call\CalledTel") = sTel
            End If
            Vars.Value("Number") = ""
        End If
        '======================================================================================

        SyncLock m_ConnectionsLock
            If Len(ConnId) > 0 Then
                Dim iAvail As Int32 = 0
                ' Looks for the id while noting the first free slot (blank Id) on the way. For
                ' UPDATE, the found connection's state replaces sState. An UPDATE for an unknown
                ' id is dropped at the next line, so an update does not create a connection.
                For i = 1 To UBound(Connections)
                    If Connections(i).Id = ConnId Then
                        If sState <> "UPDATE" Then Exit For
                        sState = Connections(i).State
                        Exit For
                    End If
                    If iAvail = 0 AndAlso Len(Connections(i).Id) = 0 Then
                        iAvail = i
                    End If
                Next
                If sState = "UPDATE" Then Exit Sub

                If i > UBound(Connections) Then
                    If iAvail > 0 Then
                        i = iAvail
                    Else
                        ReDim Preserve Connections(i)
                        Connections(i) = New Connection
                    End If
                    Connections(i).Value("Start") = Now.ToUniversalTime
                    Connections(i).Value("Id") = ConnId
                    Connections(i).Value("_LocalStart") = Now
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

            If Vars.Value("Event") = "CONNECTIONUPDATE" Then
                If Vars.HasSubPacket("Call\CallerContact") Then
                    sTel = Vars.Value("Call\CallerContact\Tel")
                    ' AndAlso binds tighter than OrElse, so the non-empty Tel test guards only the
                    ' Tel comparison; a different ForeignId or Name, or Refresh, also drops the
                    ' stored caller contact. The "#" and "@@@" defaults make a value missing on
                    ' one side count as different. A Name absent from Vars defaults to the stored
                    ' name and so never counts.
                    If Len(sTel) > 0 AndAlso Connections(i).Value("Call\CallerContact\Tel", "#") <> sTel OrElse
                            Vars.Value("Call\CallerContact\ForeignId", "@@@") <> Connections(i).Value("Call\CallerContact\ForeignId", "@@@") OrElse
                            Vars.Value("Call\CallerContact\Name", Connections(i).Value("Call\CallerContact\Name", "@@@")) <> Connections(i).Value("Call\CallerContact\Name", "@@@") OrElse
                            Common.IsTrue(Vars.Value("Refresh")) Then
                        ' Removing the old contact before Merge stops fields of the previous
                        ' contact from mixing into the new one.
                        Connections(i).SubPacket("Call").Remove("CallerContact")
                        Select Case Vars.Value("Call\CallerContact\ClassType").ToString
                            Case "CI", "CU"
                                bSame = (m_MinSearchLen < 6)
                            Case Else
                                bSame = True
                        End Select
                    End If
                End If
                If Vars.HasSubPacket("Call\CalledContact") Then
                    sTel = Vars.Value("Call\CalledContact\Tel")
                    ' For the called side, the non-empty Tel test guards all four conditions.
                    If Len(sTel) > 0 Then
                        If Connections(i).Value("Call\CalledContact\Tel", "#") <> sTel OrElse
                                Vars.Value("Call\CalledContact\ForeignId", "@@@") <> Connections(i).Value("Call\CalledContact\ForeignId", "@@@") OrElse
                                Vars.Value("Call\CalledContact\Name", Connections(i).Value("Call\CalledContact\Name", "@@@")) <> Connections(i).Value("Call\CalledContact\Name", "@@@") OrElse
                                Common.IsTrue(Vars.Value("Refresh")) Then
                            Connections(i).SubPacket("Call").Remove("CalledContact")
                            Select Case Vars.Value("Call\CalledContact\ClassType").ToString
                                Case "CI", "CU"
                                    bSame2 = (m_MinSearchLen < 6)
                                Case Else
                                    bSame2 = True
                            End Select
                        End If
                    End If
                End If
            End If

            ' A stored Icon blanks the update's DisplayName, and DisplayTel defaults to Tel so a
            ' number is always there to show.
            If Connections(i).HasValue("Call\CallerContact\Icon") Then Vars.Value("Call\CallerContact\DisplayName") = ""
            If Connections(i).HasValue("Call\CalledContact\Icon") Then Vars.Value("Call\CalledContact\DisplayName") = ""
            If Not Vars.HasValue("Call\CallerContact\DisplayTel") Then Vars.Value("Call\CallerContact\DisplayTel") = Vars.Value("Call\CallerContact\Tel")
            If Not Vars.HasValue("Call\CalledContact\DisplayTel") Then Vars.Value("Call\CalledContact\DisplayTel") = Vars.Value("Call\CalledContact\Tel")
            ' After merging, Vars becomes a clone of the whole stored connection, so the event
            ' carries every field and not only the changed ones. For private and state-less
            ' reports, the stored state is copied into the event instead of being overwritten.
            Connections(i).Merge(Vars, False)
            Vars = Connections(i).Clone("")
            If Len(sState) Then
                Connections(i).Value("State") = sState
            Else
                Vars.Value("State") = Connections(i).Value("State")
            End If
            Vars.Value("ConnectionId") = ConnId

            ' History is written from the merged packet, which still has _LocalStart, before the
            ' slot is replaced by an empty Connection for reuse.
            If UCase(sState) = "CLEARED" Then
                FirstWriteCall(Vars)
                Connections(i) = New Connection
            End If

            ' Device state from the connections: any RINGING wins at once, and otherwise HELD
            ' beats OFFHOOK whatever the order. With no connections it stays ONHOOK, or OFFLINE
            ' while the device is offline. Example: CONNECTED plus HELD gives HELD, and HELD plus
            ' RINGING gives RINGING.
            If m_State = "OFFLINE" Then sDeviceState = m_State
            For i = 1 To UBound(Connections)
                If Connections(i) Is Nothing OrElse Len(Connections(i).Id) = 0 Then GoTo NextConnection
                Select Case Connections(i).State
                    Case "RINGING"
                        sDeviceState = "RINGING"
                        ' This GoTo leaves both the loop and the SyncLock block, which releases
                        ' the lock.
                        GoTo DoneState
                    Case "HELD", "HELDXFER"
                        sDeviceState = "HELD"
                    Case Else
                        If sDeviceState <> "HELD" Then sDeviceState = "OFFHOOK"
                End Select
NextConnection:
            Next

        End SyncLock

DoneState:
        SetActiveConnection()
        AddCallActions(Vars)
        ' Reset=1 marks a clearing that leaves no active connection.
        If sState = "CLEARED" And Len(m_ActiveConnectionId) = 0 Then Vars.Value("Reset") = "1"
        EventNo = IIf(EventNo = 100000, 1, EventNo + 1)
        Vars.Value("EventNo") = EventNo
        If Len(Vars.Value("AccountId")) = 0 Then Vars.Value("AccountId") = m_Id
        RaiseDeviceEvent(Vars)

        ' The state event follows the connection event, and PostStateEvent drops it when the state
        ' has not changed.
        PostStateEvent(sDeviceState)
        Return
    End Sub

    ''' <summary>
    ''' Raises DeviceEvent under syncDeviceEvent, the same lock PendingEvent uses, so handlers for
    ''' this device's events run one at a time even when events come from several threads.
    ''' </summary>
    Public Sub RaiseDeviceEvent(Vars As dbPacket)

        On Error GoTo ErrorHandler
        GoTo EndErrorHandler
ErrorHandler:
        Call Common.DealError(Err.Description & " @ RaiseDeviceEvent")
        Resume Next
EndErrorHandler:
        SyncLock syncDeviceEvent
            RaiseEvent DeviceEvent(Vars)
        End SyncLock
    End Sub
    Private syncDeviceEvent As New Object

    ''' <summary>
    ''' Adds an Actions subpacket to a connection packet. The actions start as a ';'-separated list
    ''' chosen by state, change when a held consultation exists, and lose entries for capabilities
    ''' that are off. Each entry is "Label" or "Label,Command(...)". The connection id and any held
    ''' id are written into the command text, which ConnectionCommand parses back. Direction is
    ''' filled from the state when missing.
    ''' </summary>
    Private Sub AddCallActions(ByRef xPacket As dbPacket)

        On Error GoTo ErrorHandler
        GoTo EndErrorHandler
ErrorHandler:
        Call Common.DealError(Err.Description & " @ Device.AddCallActions")
        Resume Next
EndErrorHandler:

        Dim xAction As dbPacket
        Dim xActions As New dbPacket("Actions")
        Dim sActions As String
        Dim sAction As String
        Dim sText As String
        Dim sConnId As String = xPacket.Id
        Dim sHeldConnId As String = ""
        Dim sState As String = UCase(xPacket.Value("State"))
        If xPacket.HasValue("Direction") = False Then
            Select Case sState
                Case "DIALTONE", "DIALING", "RINGBACK"
                    xPacket.Value("Direction") = "O"
                Case "RINGING"
                    xPacket.Value("Direction") = "I"
            End Select
        End If

        Select Case sState
            Case "DIALBACK"
                sActions = "Answer;" & "Hangup"
            Case "TRANSFERING"
                sActions = "Cancel"
            Case "COMPLETED"
                sActions = "Edit call"
            Case "CONFERENCED", "CONNECTED"
                sActions = "Hangup;Hold;Consult,MakeCall(Consult);Transfer,MakeCall(Transfer);Conference,MakeCall(Conference);Feature,MakeCall(Feature);Send digits,SendDigits()"
            Case "DIALTONE"
                sActions = "Make call;Hangup;"
            Case "DISCONNECTED"
                sActions = "Hangup"
            Case "HELD"
                sActions = "Unhold;Make call;"
            Case "RINGING"
                sActions = "Answer;Deflect,MakeCall(Deflect);"
            Case "HELDXFER"
                sActions = "Make call;" & "Cancel;"
            Case Else
                sActions = "Hangup"
        End Select

        ' With a held call present, a CONNECTED outgoing call, or any CONNECTED call while a
        ' HELDXFER exists, offers Complete, Conference and Cancel; DIALING or RINGBACK offers
        ' Complete and Cancel. When this runs inside GetConnection, the nested GetConnection
        ' re-enters m_ConnectionsLock on the same thread, which Monitor allows.
        If Len(m_HeldConnectionId) > 0 Then
            Select Case sState
                Case "CONNECTED"
                    If xPacket.Value("Direction") <> "I" OrElse
                                Me.GetConnection("", "HELDXFER") IsNot Nothing Then
                        sActions = "Complete;" & "Conference;" & "Cancel;"
                    End If

                Case "DIALING", "RINGBACK"
                    sActions = "Complete;" & "Cancel;"
            End Select
            sHeldConnId = ",HeldConnectionId=" & m_HeldConnectionId
        End If
        ' Answer, transfer, consult, conference, DTMF, deflect and hold stay unless their
        ' capability is set false, while CallFeature is removed unless set true. Turning Consult
        ' off removes Consult, Complete and Make call and turns Cancel into Hangup.
        If Common.IsFalse(m_Capabilities.Value("Answer", "Yes")) Or Common.IsTrue(xPacket.Value("NoAnswer")) Then
            sActions = Replace(sActions, "Answer;", "")
            xPacket.Value("NoAnswer") = "1"
        End If
        If Common.IsFalse(m_Capabilities.Value("CallFeature", "No")) Then
            sActions = Replace(sActions, "Feature,MakeCall(Feature);", "")
        End If
        If Common.IsFalse(m_Capabilities.Value("BlindTransfer", "Yes")) Then
            sActions = Replace(sActions, "Transfer,MakeCall(Transfer);", "")
        End If
        If Common.IsFalse(m_Capabilities.Value("Consult", "Yes")) Then
            sActions = Replace(sActions, "Consult,MakeCall(Consult);", "")
        End If
        If Common.IsFalse(m_Capabilities.Value("Consult", "Yes")) Then
            sActions = Replace(sActions, "Complete;", "")
        End If
        If Common.IsFalse(m_Capabilities.Value("Consult", "Yes")) Then
            sActions = Replace(sActions, "Cancel;", "Hangup;")
        End If
        If Common.IsFalse(m_Capabilities.Value("Consult", "Yes")) Then
            sActions = Replace(sActions, "Make call;", "")
        End If
        ' Video is offered only with the -beta command-line switch, a Video capability that is not
        ' false and a CONNECTED call, and it is placed after Hangup.
        If InStr(Command(), "-beta", CompareMethod.Text) > 0 And Common.IsTrue(m_Capabilities.Value("Video", "Yes")) And sState = "CONNECTED" Then
            sActions = Replace(sActions, "Hangup;", "Hangup;Video;")
        End If
        If Common.IsFalse(m_Capabilities.Value("Conference", "Yes")) Then
            sActions = Replace(sActions, "Conference,MakeCall(Conference);", "")
            sActions = Replace(sActions, "Conference;", "")
        End If
        If Common.IsFalse(m_Capabilities.Value("DTMF", "Yes")) Then
            sActions = Replace(sActions, "Send digits,SendDigits()", "")
        End If
        If Common.IsFalse(m_Capabilities.Value("Deflect", "Yes")) Then
            sActions = Replace(sActions, "Deflect,MakeCall(Deflect);", "")
        End If
        If Common.IsFalse(m_Capabilities.Value("Hold", "Yes")) Then
            sActions = "" & Replace(Replace(sActions, "Hold;", ""), "Unhold;", "")
        End If

        ' With connection id abc, "Consult,MakeCall(Consult)" gives Text Consult and Action
        ' MakeCall(Consult,ConnectionId=abc), while "Make call" gives Action
        ' Makecall(,ConnectionId=abc). Picture is Common.Proper of the label plus 16.
        For Each sAction In sActions.Split(";")
            If Len(sAction) = 0 Then GoTo NextAction
            xAction = New dbPacket("Action")
            If InStr(sAction, ",") > 0 Then
                sText = Mid(sAction, InStr(sAction, ",") + 1)
                sAction = Left(sAction, InStr(sAction, ",") - 1)
                sText = Replace(sText, ")", ",ConnectionId=" & sConnId & sHeldConnId & ")")
            Else
                sText = Replace(sAction, " ", "") & "(" & ",ConnectionId=" & sConnId & sHeldConnId & ")"
            End If
            xAction.Value("Text") = sAction
            xAction.Value("Picture") = Common.Proper(sAction, False) & "16"
            xAction.Value("Action") = sText
            xActions.Append(xAction)
NextAction:
        Next

        ' Hangup targets the connected call, or else the active one unless it is the ringing call.
        ' With only a ringing call, HangupConnectionId is empty and AnswerConnectionId holds it.
        xActions.Value("HangupConnectionId") = IIf(Len(m_ConnectedConnectionId) > 0, m_ConnectedConnectionId, IIf(m_RingingConnectionId <> m_ActiveConnectionId, m_ActiveConnectionId, ""))
        xActions.Value("HoldConnectionId") = m_ConnectedConnectionId
        xActions.Value("UnholdConnectionId") = m_HeldConnectionId
        xActions.Value("AnswerConnectionId") = m_RingingConnectionId
        xPacket.SubPacket("Actions") = xActions
        Exit Sub

    End Sub

    ''' <summary>
    ''' Completes a pending request: the result packet gets the PendingId, an empty RequestId and
    ''' this device's AccountId if missing, and PendingEvent is raised under the same lock as
    ''' DeviceEvent.
    ''' </summary>
    Private Sub PostPendingEvent(sPendingId As String, Optional Result As dbResult = Nothing)

        On Error GoTo ErrorHandler
        GoTo EndErrorHandler
ErrorHandler:
        Call Common.DealError(Err.Description & " @ PostPendingEvent")
        Resume Next
EndErrorHandler:

        If Result Is Nothing Then Result = New dbResult
        Result.Packet.Value("PendingId") = sPendingId
        Result.Packet.Value("RequestId") = ""
        If Len(Result.Packet.Value("AccountId")) = 0 Then Result.Packet.Value("AccountId") = m_Id
        SyncLock syncDeviceEvent
            RaiseEvent PendingEvent(Result)
        End SyncLock

    End Sub

    ''' <summary>
    ''' Recomputes the ringing, held, connected and active ids from the table. HELDXFER is preferred
    ''' over HELD, and the last CONNECTED and RINGING found are kept. The active id is the ringing
    ''' call, else the connected one, else the first in another state, else the held one. Example: A
    ''' CONNECTED and B RINGING make B active.
    ''' </summary>
    Private Sub SetActiveConnection()

        On Error GoTo ErrorHandler
        GoTo EndErrorHandler
ErrorHandler:
        Call Common.DealError(Err.Description & "  @  Device.SetActiveConnection")
        Resume Next
EndErrorHandler:

        Dim sHeldConnId As String = ""
        Dim sRingingConnId As String = ""
        Dim sActiveConnId As String = ""
        Dim sConnectedConnId As String = ""
        SyncLock m_ConnectionsLock
            For Each xConnection In Connections
                If xConnection Is Nothing Then GoTo NextConnection
                Select Case xConnection.State
                    Case "CONNECTED"
                        sConnectedConnId = xConnection.Id
                    Case "RINGING"
                        sRingingConnId = xConnection.Id
                    Case "HELDXFER"
                        sHeldConnId = xConnection.Id
                    Case "HELD"
                        If Len(sHeldConnId) = 0 Then sHeldConnId = xConnection.Id
                    Case Else
                        ' A freed slot taken here gives a blank id, which leaves the test open for
                        ' a later connection.
                        If Len(sActiveConnId) = 0 Then sActiveConnId = xConnection.Id
                End Select
NextConnection:
            Next
        End SyncLock

        If Len(sConnectedConnId) > 0 Then sActiveConnId = sConnectedConnId
        If Len(sRingingConnId) > 0 Then sActiveConnId = sRingingConnId
        Me.m_RingingConnectionId = sRingingConnId
        Me.m_HeldConnectionId = sHeldConnId
        Me.m_ConnectedConnectionId = sConnectedConnId
        m_ActiveConnectionId = sActiveConnId
        If Len(m_ActiveConnectionId) = 0 Then m_ActiveConnectionId = m_HeldConnectionId
        Return

    End Sub

    ''' <summary>
    ''' Adds a Row with the time to tenths of a second, the text and an optional device name to
    ''' m_Log, and echoes the text to diagnostics output.
    ''' </summary>
    Protected Sub AppendLog(sText As String, Optional sName As String = "")

        On Error GoTo ErrorHandler
        GoTo EndErrorHandler
ErrorHandler:
        Call Common.DealError(Err.Description & "  @  Device.AppendLog")
        Resume Next
EndErrorHandler:

        Dim xData As dbPacket = New dbPacket("Row")
        xData.Value("Time") = Format(Now, "HH:mm:ss.f")
        xData.Value("Data") = sText
        xData.Value("Device") = sName
        Common.DiagnosticsOutput("Log: " & sText, "", "", "")
        m_Log.Append(xData)
        Return

    End Sub

    ''' <summary>
    ''' Keeps digits, * and #. With AllowSpace, it also keeps . ( ) + ; when the next non-space
    ''' character is a digit, and turns each run of spaces into one space, never at the start. "+44
    ''' (20) 7946" gives "44207946", or comes back unchanged with AllowSpace.
    ''' </summary>
    Protected Function DigitsOnly(Txt As String, Optional AllowSpace As Boolean = False) As String

        On Error GoTo ErrorHandler
        GoTo EndErrorHandler
ErrorHandler:
        Call Common.DealError(Err.Description & "  @  Device.DigitsOnly")
        Resume Next
EndErrorHandler:

        Dim Result As String = ""
        Do While Len(Txt)
            If InStr("0123456789*#", Left(Txt, 1)) Then Result &= Left(Txt, 1)
            ' The lookahead trims up to ten following characters and appends "x", so an empty
            ' remainder counts as a non-digit.
            If AllowSpace And InStr(".()+;", Left(Txt, 1)) And InStr("0123456789", Left(Trim(Mid(Txt, 2, 10)) & "x", 1)) > 0 Then
                Result &= Left(Txt, 1)
            End If
            If (AllowSpace And Left(Txt, 1) = " ") And Not Right(" " & Result, 1) = " " Then Result &= " "
            Txt = Mid$(Txt, 2)
        Loop
        Return Result

    End Function


#End Region

    '============================================================
    Public Function GetCalls(Filter As dbPacket, iMaxRows As Int32, iPageNo As Int32) As dbResult Implements IDeviceTelephony.GetCalls

        On Error GoTo ErrorHandler
        GoTo EndErrorHandler
ErrorHandler:
        Call Common.DealError(Err.Description & "  @  GetCalls")
        Resume Next
EndErrorHandler:
        ' History comes from m_DevUc when it is set, otherwise from the PBX or local path in
        ' FirstGetCalls.
        If Me.m_DevUc IsNot Nothing Then
            Return Me.m_DevUc.GetCalls(Filter, iMaxRows, iPageNo)
        End If
        Return FirstGetCalls(Filter, iMaxRows, iPageNo)

    End Function

    ''' <summary>
    ''' Id of the first connection in one of the listed states, or an empty string for an empty
    ''' state or when nothing matches.
    ''' </summary>
    Public Function GetConnectionId(sState As String) As String Implements IDeviceTelephony.GetConnectionId

        On Error GoTo ErrorHandler
        GoTo EndErrorHandler
ErrorHandler:
        Call Common.DealError(Err.Description & "  @  GetConnectionId")
        Resume Next
EndErrorHandler:

        If Len(sState) = 0 Then Return ""
        Dim xConnection As Connection = GetConnection("", sState)
        If xConnection Is Nothing Then Return ""
        Return xConnection.Id

    End Function

    ''' <summary>
    ''' Translates through the global translator when one is set. Otherwise it fills the &lt;1&gt;
    ''' and &lt;2&gt; placeholders and removes "Location:". Example: "Your '&lt;1&gt;' license has
    ''' expired" with "App" gives "Your 'App' license has expired".
    ''' </summary>
    Friend Function QT(sText As String, Optional bAccelerator As Boolean = False, Optional sP1 As String = "", Optional sP2 As String = "") As String

        On Error GoTo ErrorHandler
        GoTo EndErrorHandler
ErrorHandler:
        Call Common.DealError(Err.Description & "  @  basDevice.QT")
        Resume Next
EndErrorHandler:

        If fenveVanGlobal.m_Translate Is Nothing Then
            Return Replace(Replace(Replace(sText, "<1>", sP1), "<2>", sP2), "Location:", "")
        Else
            Return fenveVanGlobal.m_Translate.Translate(sText, bAccelerator, sP1, sP2)
        End If

    End Function

    ''' <summary>
    ''' Returns the HELDXFER connection, or else a HELD one; an empty consult id returns Nothing,
    ''' and no held call returns an empty string.
    ''' </summary>
    Public Function GetHeldConnectionId(sConsultId As String) As String

        On Error GoTo ErrorHandler
        GoTo EndErrorHandler
ErrorHandler:
        Call Common.DealError(Err.Description & "  @  devDalmetro.GetHeldConnectionId")
        Resume Next
EndErrorHandler:
        If Len(sConsultId) = 0 Then Return Nothing
        Dim xConnection As Connection = GetConnection("", "HeldXfer")
        If xConnection Is Nothing Then xConnection = GetConnection("", "Held")
        If xConnection Is Nothing Then Return ""
        Return xConnection.Id

    End Function

    ''' <summary>
    ''' Parses an action string built by AddCallActions and calls the matching member.
    ''' "Hangup(,ConnectionId=abc,HeldConnectionId=def)" gives command Hangup, connection abc and
    ''' held def. Without HeldConnectionId, the appended key text makes the held id empty. Complete
    ''' and Cancel pass the held id first and the consult id second. The answer is PENDING whatever
    ''' the called member returns.
    ''' </summary>
    Public Function ConnectionCommand(sCommand As String, sDestination As String) As dbResult Implements IDevice.ConnectionCommand

        On Error GoTo ErrorHandler
        GoTo EndErrorHandler
ErrorHandler:
        Call Common.DealError(Err.Description & "  @  basDevice.ConnectionCommand")
        Resume Next
EndErrorHandler:

        If Len(sCommand) = 0 Then Return New dbResult("FAILURE", "MISSINGPARAMETER")
        ' +13 and +17 skip the lengths of "ConnectionId=" and "HeldConnectionId="; the plain key
        ' is found first because AddCallActions writes it before the held one.
        Dim sConnId As String = Mid(sCommand, InStr(sCommand & "ConnectionId=", "ConnectionId=", CompareMethod.Text) + 13)
        sConnId = Left(sConnId, InStr(sConnId & ")", ")") - 1)
        sCommand = Left(sCommand, InStr(sCommand & "(", "(") - 1)
        Dim sHeldConnId As String = Mid(sConnId, InStr(sConnId & "HeldConnectionId=", "HeldConnectionId=", CompareMethod.Text) + 17)
        sConnId = Left(sConnId, InStr(sConnId & ",", ",") - 1)
        Select Case UCase(sCommand)
            Case "MAKECALL"
                MakeCall(Trim(sDestination))
            Case "CONSULT"
                Me.SetupTransfer(sConnId, Trim(sDestination))
            Case "DEFLECT"
                Me.Deflect(sConnId, Trim(sDestination))
            Case "TRANSFER"
                Me.TransferBlind(sConnId, Trim(sDestination))
            Case "PICKUP"
                Pickup(Trim(sDestination))
            Case "ANSWER"
                Answer(sConnId)
            Case "HANGUP"
                Hangup(sConnId)
            Case "HOLD"
                Hold(sConnId)
            Case "UNHOLD"
                Unhold(sConnId)
            Case "COMPLETE"
                TransferComplete(sHeldConnId, sConnId)
            Case "CANCEL"
                TransferCancel(sHeldConnId, sConnId)
        End Select
        Return New dbResult("PENDING")

    End Function

    ''' <summary>
    ''' Branding's ApplicationDisplayName when branding is set, falling back to
    ''' Common.gAppDisplayName.
    ''' </summary>
    Friend Function ApplicationName() As String

        On Error GoTo ErrorHandler
        GoTo EndErrorHandler
ErrorHandler:
        Call Common.DealError(Err.Description & " @ Device.ApplicationName")
        Resume Next
EndErrorHandler:
        Dim sReply As String = Common.gAppDisplayName
        If Not Me.m_Branding2 Is Nothing Then sReply = Me.m_Branding2.GetText("ApplicationDisplayName", sReply)
        Return sReply

    End Function

    ''' <summary>
    ''' Takes the person from ContactName, Contact or Name in that order, and the company from
    ''' CompanyName or Company. Both present give "person, company", so "P" and "C" give "P, C";
    ''' otherwise whichever one is present is returned.
    ''' </summary>
    Private Function GetDisplayName(Contact As dbPacket) As String

        On Error GoTo ErrorHandler
        GoTo EndErrorHandler
ErrorHandler:
        Call Common.DealError(Err.Description & "  @  Device.GetDisplayName")
        Resume Next
EndErrorHandler:

        Dim sPerson As String = Contact.Value("ContactName", Contact.Value("Contact", Contact.Value("Name")))
        Dim sCompany As String = Contact.Value("CompanyName", Contact.Value("Company"))
        If Len(sPerson) > 0 And Len(sCompany) > 0 Then
            Return sPerson & ", " & sCompany
        ElseIf Len(sPerson) > 0 Then
            Return sPerson
        Else
            Return sCompany
        End If

    End Function

    ''' <summary>
    ''' Reads one value straight from the stored connection with that id, under the lock; Nothing
    ''' when no connection matches.
    ''' </summary>
    Public Function GetConnectionValue(ConnId As String, sValueName As String) As String Implements IDeviceAll.GetConnectionValue

        On Error GoTo ErrorHandler
        GoTo EndErrorHandler
ErrorHandler:
        Call Common.DealError(Err.Description & " @ GetConnectionValue")
        Resume Next
EndErrorHandler:

        Dim oConn As Connection
        SyncLock m_ConnectionsLock
            For Each oConn In Connections
                If oConn IsNot Nothing AndAlso oConn.Id = ConnId Then
                    Return oConn.Value(sValueName)
                End If
            Next
        End SyncLock
        Return Nothing

    End Function

    ''' <summary>
    ''' Writes straight into the stored connection with that id; the Exit Sub inside SyncLock
    ''' releases the lock, and an unknown id changes nothing.
    ''' </summary>
    Public Sub SetConnectionValue(ConnId As String, sValueName As String, sValue As String) Implements IDeviceAll.SetConnectionValue

        On Error GoTo ErrorHandler
        GoTo EndErrorHandler
ErrorHandler:
        Call Common.DealError(Err.Description & " @ SetConnectionValue")
        Resume Next
EndErrorHandler:


        Dim oConn As Connection
        SyncLock m_ConnectionsLock
            For Each oConn In Connections
                If oConn IsNot Nothing AndAlso oConn.Id = ConnId Then
                    oConn.Value(sValueName) = sValue
                    Exit Sub
                End If
            Next
        End SyncLock
        Return

    End Sub

#End Region

End Class
