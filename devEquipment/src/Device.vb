' Keeps a first-party call history for the device in a local SQLite file, loads the user's contact
' list, and opens contact windows. FirstLoad must run first: it finds or creates the history file
' and sets gContactCache, which FirstWriteCall and FirstGetCalls both read, and it fills
' m_Contacts. FirstWriteCall stores each finished call and posts a CONNECTIONCOMPLETE event.
' FirstGetCalls returns a page of history from the PBX feature or from the local table, and names
' each number from m_Directory and then from local contacts. FirstDoAction shows frmContact for an
' existing or a new contact.
Imports Mono.Data.Sqlite
Imports System.Threading
Imports System.Timers
Imports System.Runtime.InteropServices

Partial Public Class Device
    Implements UCClient.Interfaces.IDeviceAll
    Implements UCClient.Interfaces.IDevice
    ''' <summary>
    ''' Open SQLite connection to the call history file, set by FirstLoad; it is Nothing when the
    ''' file could not be opened, and the call history methods then do nothing or report NOSESSION.
    ''' </summary>
    Private gContactCache As SqliteConnection = Nothing
    Private m_LocationId As Long
    ''' <summary>
    ''' Roaming copy of the contact list; FirstLoad reads it after the local-application-data copy,
    ''' so when both exist this one wins.
    ''' </summary>
    Private m_ContactFile As String = System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData) & "\Contacts.dat"
    Friend m_Contacts As UCClient.dbPacket = Nothing
    Dim m_Device As String = ""
    Private WithEvents m_Equipment As UCClient.Interfaces.IEquipment = Nothing
    ''' <summary>
    ''' Device directory whose sub-packets are keyed "Dev" followed by an extension number; the call
    ''' history code looks names up there.
    ''' </summary>
    Dim m_Directory As New UCClient.dbPacket
    Dim m_Data As New UCClient.dbPacket("Data")
    Dim m_Connected As Boolean = False
    Private m_MaxExtLength As Integer = 6
    Private m_InternationalAccess As String = "00" 'Outside access on big we hope
    Private m_StdAccess As String = "0"
    Private m_CountryCode As String = ""
    Private m_AreaCode As String = ""
    Private m_MyNumber As String = ""
    Private m_TrunkAccess As String = ""
    Private m_LocalAreas As String = ""
    Private m_DialingRule As String = ""
    Private m_OverlayCode As String
    ''' <summary>
    ''' Directory resync period in minutes; 1440 is one day.
    ''' </summary>
    Private m_DirectoryResync As Integer = 1440 'Minutes - 24 hours
    Private m_AllConnections(0) As clsConnection
    ''' <summary>
    ''' Fixed object for locking m_AllConnections, which is a resizable array and so can't be its
    ''' own lock.
    ''' </summary>
    Private ReadOnly m_AllConnectionsLock As New Object
    Private WithEvents m_DirTimer As System.Threading.Timer
    Friend m_DevTelephony As UCClient.Interfaces.IDeviceTelephony = Nothing
    Friend m_DeviceLocation As Boolean = False
    Friend m_License As String = "CLIENT,CRM"
    Friend m_Branding As UCClient.Interfaces.IBranding = Nothing
    Friend m_Branding2 As UCClient.Interfaces.IBranding = Nothing
    Private m_PeerMonitors As String = ","
    Private m_SoftphoneLicense As Boolean

    Private mrSync As New Object 'For synchronisation locking
    ''' <summary>
    ''' TAPI's lineTranslateAddress, with the input address passed as a by-reference VB string so
    ''' the native side can read it.
    ''' </summary>
    Declare Function lineTranslateAddress Lib "tapi32.DLL" (hLineApp As Integer, dwDeviceID As Integer, dwAPIVersion As Integer, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpszAddressIn As String, dwCard As Integer, dwTranslateOptions As Integer, ByRef lpTranslateOutput As LINETRANSLATEOUTPUT) As Integer

#Region "IDevice"
    Private WithEvents m_DevUc As UCClient.Interfaces.IDeviceAll = Nothing
    '***
    Protected m_Error As String
    Protected m_Id As String = ""
    Protected m_State As String = "INITIALIZING"
    Protected m_UserState As String = "ONLINE"
    Protected m_Availability As String = "UNKNOWN"
    Protected m_Config As New UCClient.dbPacket("Configuration")
    Protected m_Ready As Boolean = False
    Protected m_ConfigChanged As Boolean = False
    Protected m_Log As New UCClient.dbPacket("Log")
    Protected m_Capabilities As New UCClient.dbPacket("Capabilities")
    Protected m_Location As New UCClient.dbPacket("Location")
    Protected m_Intersite As String = ""
    Private EventNo As Integer = 0
    Private m_Disabled As Boolean = False
    Private m_MultiDev As Boolean = False
    Private m_PopDDI As Boolean
    Dim m_ActiveConnectionId As String = "", m_RingingConnectionId As String = "", m_HeldConnectionId As String = "", m_ConnectedConnectionId As String = ""
    Private m_LastMeetingId As String = ""
    Dim m_Meeting As New UCClient.dbPacket

    Dim Connections(0) As Connection
    ' Connections is replaced when it grows, so it is locked through this fixed object.
    Private ReadOnly m_ConnectionsLock As New Object
    'AdQuery
    Dim m_MinSearchLen As Integer = 6
    Dim syncDeviceEvent As New Object
#End Region
#Region "FirstCRM"
    Private Sub FirstLoad()
        On Error GoTo ErrorHandler

        GoTo Proceed
ErrorHandler:
        Call Common.DealError(Err.Description & "  @  DeviceFirst.FirstLoad")
        Resume Next
Proceed:
        ' Per-device folder name, shared by the default, migrated and newly created history file
        ' paths.
        Dim DbAl As String = "Device-" & Id

        Dim DbFile As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\UC", "CallHistory", "")

        ' Appending "-callhistory=" makes InStr always find a match: for a command line of "-x
        ' -callhistory=C:\a.db -y" it finds position 4, and Mid from 17 gives "C:\a.db -y"; with
        ' no switch the position lies past the end, so the result is empty.
        If Len(DbFile) = 0 Then DbFile = Trim(Mid(Command(), InStr(Command() & "-callhistory=", "-callhistory=") + 13))
        DbFile = System.Environment.ExpandEnvironmentVariables(DbFile)
        ' The registry value is also cut here, so an unquoted path ends at its first space;
        ' "C:\a.db -y" becomes "C:\a.db".
        If Len(DbFile) > 0 Then
            If Left(DbFile, 1) = """" Then
                ' Takes the text between the opening quote and the next quote, so a quoted path
                ' may contain spaces; a missing closing quote takes the rest of the string.
                DbFile = Mid(DbFile, 2, InStr(2, DbFile & """", """") - 2)
            Else
                DbFile = Left(DbFile, InStr(DbFile & " ", " ") - 1)
            End If
        End If
        If Len(DbFile) = 0 Then
            DbFile = System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData) & "\" & DbAl & "\" & "DeviceData.mdb"
        End If

        m_Config.Value("FirstParty") = "1"

        ' Three cases: the file exists and is opened in place; an older copy under local
        ' application data is copied to the roaming path and opened; otherwise an empty database
        ' from the embedded resource is written out.
        If System.IO.File.Exists(DbFile) Then
            If System.Environment.Is64BitProcess Then
                gContactCache = New SqliteConnection("Data Source=" & DbFile)
                gContactCache.Open()
            Else
                gContactCache = New SqliteConnection("Data Source=" & DbFile)
                gContactCache.Open()
            End If
        Else
            If System.IO.File.Exists(System.Environment.GetFolderPath(System.Environment.SpecialFolder.LocalApplicationData) & "\" & DbAl & "\" & "DeviceData.mdb") Then
                'We are migrating from the local application data dir to the roaming one!
                MkDir(System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData) & "\" & DbAl)
                FileCopy(System.Environment.GetFolderPath(System.Environment.SpecialFolder.LocalApplicationData) & "\" & DbAl & "\" & "DeviceData.mdb", DbFile)
                If System.Environment.Is64BitProcess Then
                    gContactCache = New SqliteConnection("Data Source=" & DbFile)
                    gContactCache.Open()
                Else
                    gContactCache = New SqliteConnection("Data Source=" & DbFile)
                    gContactCache.Open()
                End If
            Else ' If file does not exist, create it frm res file
                Dim byData() As Byte
                byData = UCClientUI.Resources.GetFile("ContactCache")
                ' MkDir fails when the folder already exists, so that error is ignored here and
                ' normal handling resumes right after.
                On Error Resume Next
                MkDir(System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData) & "\" & DbAl) 'Create the dir
                On Error GoTo ErrorHandler
                Dim fsWrite As New System.IO.FileStream(DbFile, System.IO.FileMode.Create)
                fsWrite.Write(byData, 0, byData.Length)
                fsWrite.Close()

                If System.Environment.Is64BitProcess Then
                    gContactCache = New SqliteConnection("Data Source=" & DbFile)
                    gContactCache.Open()
                Else
                    gContactCache = New SqliteConnection("Data Source=" & DbFile)
                    gContactCache.Open()
                End If
            End If
        End If
        ' A failed Open is logged and resumed past, which leaves the connection closed. The call
        ' history is then off; the contacts below still load.
        If gContactCache.State = ConnectionState.Closed Then
            gContactCache = Nothing
        End If

        'outlook contacts
        If Common.Exist(System.Environment.GetFolderPath(System.Environment.SpecialFolder.LocalApplicationData) & "\Contacts.dat") Then
            ' The local copy is read first and the roaming copy then overwrites it, so the roaming
            ' file takes precedence.
            m_Contacts = UCClient.UCDatabase.StringToPacket(My.Computer.FileSystem.ReadAllText(System.Environment.GetFolderPath(System.Environment.SpecialFolder.LocalApplicationData) & "\Contacts.dat"))
        End If

        If Common.Exist(m_ContactFile) Then
            m_Contacts = UCClient.UCDatabase.StringToPacket(My.Computer.FileSystem.ReadAllText(m_ContactFile))
        End If

        ' A missing or unreadable contact file leaves an empty, valid Contacts packet, so later
        ' code never meets Nothing.
        If m_Contacts Is Nothing OrElse Not m_Contacts.Valid Then
            m_Contacts = New UCClient.dbPacket("Contacts")
        End If
    End Sub

    Private Sub FirstWriteCall(xCall As UCClient.dbPacket)
        On Error GoTo ErrorHandler

        GoTo Proceed
ErrorHandler:
        Call Common.DealError(Err.Description & "  @  DeviceFirst.FirstWriteCall")
        Resume Next
Proceed:
        ' Duration runs from the call's local start to now; with no _LocalStart the default is
        ' now, so the duration is 0 and the call is skipped below.
        Dim dur As Long = DateDiff(DateInterval.Second, CDate(xCall.Value("_LocalStart", Now)), Now)

        If gContactCache Is Nothing Then Exit Sub
        ' Calls of two seconds or less are neither stored nor posted.
        If dur <= 2 Then Exit Sub

        ' Start is stored in UTC, so rows sort correctly across time-zone changes.
        Dim startTime As DateTime = CDate(xCall.Value("_LocalStart", Now)).ToUniversalTime

        Dim sql As String = "insert into [Calls] ([Start], [Duration], [CallerTel], [CalledTel], [Direction], [Missed],[Recorded]) values (@Start, @Duration, @CallerTel, @CalledTel, @Direction, @Missed, @Recorded)"
        Dim Command As New SqliteCommand(sql, gContactCache)
        Command.Parameters.AddWithValue("@Start", startTime)
        Command.Parameters.AddWithValue("@Duration", dur)
        ' Numbers are cut to 25 characters and direction to one letter, so "IN" is stored as "I".
        Command.Parameters.AddWithValue("@CallerTel", Left(xCall.Value("Call\CallerContact\Tel"), 25))
        Command.Parameters.AddWithValue("@CalledTel", Left(xCall.Value("Call\CalledContact\Tel"), 25))
        Command.Parameters.AddWithValue("@Direction", Left(xCall.Value("Direction"), 1))
        ' Missed and Recorded count as "1" when the call packet lacks them.
        Command.Parameters.AddWithValue("@Missed", xCall.Value("Missed", "1"))
        Command.Parameters.AddWithValue("@Recorded", xCall.Value("Recorded", "1"))
        Command.ExecuteNonQuery()

        ' The event packet mirrors a history row but also carries the full caller and called
        ' contact sub-packets.
        Dim newpacket As New UCClient.dbPacket("ConnectionHistory")
        newpacket.Value("NoShow") = "1"
        newpacket.Value("Start") = startTime
        newpacket.Value("DurationTotal") = DateDiff(DateInterval.Second, CDate(xCall.Value("_LocalStart", Now)), Now) 'int, stored in db as seconds
        newpacket.Value("Direction") = Left(xCall.Value("Direction"), 1)
        'Caller
        newpacket.Value("CallHistory\CallerTel") = xCall.Value("Call\CallerContact\Tel")
        newpacket.SubPacket("CallerContact") = xCall.SubPacket("Call\CallerContact")
        'Called
        newpacket.Value("CallHistory\CalledTel") = xCall.Value("Call\CalledContact\Tel")
        newpacket.SubPacket("CalledContact") = xCall.SubPacket("Call\CalledContact")
        'Missed
        newpacket.Value("CallHistory\Missed") = xCall.Value("Missed", "1")
        newpacket.Value("CallHistory\Recorded") = xCall.Value("Recorded", "1")

        PostEvent("CONNECTIONCOMPLETE", newpacket)
    End Sub

    Private Function FirstGetCalls(Filter As UCClient.dbPacket, iMaxRows As Integer, iPageNo As Integer) As UCClient.dbResult
        On Error GoTo ErrorHandler

        GoTo Proceed
ErrorHandler:
        Call Common.DealError(Err.Description & "  @  FirstGetCalls")
        Resume Next
Proceed:

        ' When branding turns on PBX call history, the PBX Feature call replaces the local table;
        ' a setting of 2 also requests the enhanced form.
        If m_Branding2 IsNot Nothing AndAlso Common.IsTrue(m_Branding2.GetInteger("PbxCallHistory", 0)) Then
            If Filter Is Nothing Then Filter = New UCClient.dbPacket("Filter")
            Filter.Value("Rows") = iMaxRows
            Filter.Value("Page") = iPageNo
            Filter.Value("Enhanced") = IIf(m_Branding2.GetInteger("PbxCallHistory", 0) = 2, "1", "0")
            Dim xResults As UCClient.dbResult = Feature("CallHistory", Filter.OuterXml)
            'resolve names
            For Each xconhist As UCClient.dbPacket In xResults.Entities
                xconhist.Value("noshow") = "1"
                ' The PBX gives only the far-end number, so the near end is filled with this
                ' device's number, and the far end is named from the directory and then, if found,
                ' from local contacts, which take precedence.
                Select Case xconhist.Value("Direction")
                    Case "IN"
                        xconhist.Value("CallHistory\CalledTel") = m_Device
                        Dim xDir As UCClient.dbPacket = m_Directory.SubPacket("Dev" & xconhist.Value("CallHistory\CallerTel"))
                        If xDir.Valid Then
                            xconhist.Value("CallerContact\Name") = xDir.Value("Name")
                        End If
                        'cellPhone.
                        Dim xres As UCClient.dbResult = SearchLocal("Contact", New UCClient.dbFilter("Telephone", xconhist.Value("CallHistory\CallerTel")))
                        If xres.Success Then
                            xconhist.Value("CallerContact\Name") = xres.FirstEntity.Value("DisplayName")
                            xconhist.Value("CallerContact\ForeignId") = xres.FirstEntity.Id
                        End If
                    Case "OUT"
                        xconhist.Value("CallHistory\CallerTel") = m_Device
                        Dim xDir As UCClient.dbPacket = m_Directory.SubPacket("Dev" & xconhist.Value("CallHistory\CalledTel"))
                        If xDir.Valid Then
                            xconhist.Value("CalledContact\Name") = xDir.Value("Name")
                        End If
                        Dim xres As UCClient.dbResult = SearchLocal("Contact", New UCClient.dbFilter("Telephone", xconhist.Value("CallHistory\CalledTel")))
                        If xres.Success Then
                            xconhist.Value("CalledContact\Name") = xres.FirstEntity.Value("DisplayName")
                            xconhist.Value("CalledContact\ForeignId") = xres.FirstEntity.Id
                        End If
                End Select
            Next
            Return xResults
        End If
        Dim I As Integer = 0
        If gContactCache Is Nothing Then
            Return New UCClient.dbResult("FAILURE", "NOSESSION")
        End If

        Dim hist As UCClient.dbPacket
        Dim xContact As UCClient.dbPacket
        Dim xCon As UCClient.dbResult

        Dim xReply As New UCClient.dbPacket("Packet")
        Dim xHist As UCClient.dbPacket = xReply.SubPacket("Entities", True)

        ' Rows come newest first; paging is done by skipping rows in the loop, not in SQL.
        Dim Command As New SqliteCommand("select * from [Calls] order by start desc", gContactCache)
        Dim Reader As SqliteDataReader = Command.ExecuteReader()
        If Reader Is Nothing Then
            Command.Dispose()
            Return New UCClient.dbResult("FAILURE", "NOROWS")
        End If

        ' A row count of zero or less means the default of 50 rows per page.
        If iMaxRows <= 0 Then iMaxRows = 50
        ' Rows to skip are counted in pages of iMaxRows. Page 1 skips none, and page 0 or below
        ' gives a negative count, so it also skips none.
        iPageNo = (iPageNo - 1) * iMaxRows

        Do While Reader.Read
            If iPageNo > 0 Then
                iPageNo -= 1
            Else
                I += 1

                hist = New UCClient.dbPacket("ConnectionHistory")
                hist.Value("NoShow") = "1"
                ' Values are copied as stored: Start is the UTC time and Direction the single
                ' letter written by FirstWriteCall.
                hist.Value("Start") = Reader.Item("Start")
                hist.Value("DurationTotal") = Reader.Item("Duration")
                hist.Value("Direction") = Reader.Item("Direction")

                'Caller
                hist.Value("CallHistory\CallerTel") = Reader.Item("CallerTel")
                ' The directory name is set first, even if empty, and a local contact match then
                ' overrides it.
                xContact = m_Directory.SubPacket("Dev" & Reader.Item("CallerTel"))
                hist.Value("CallerContact\Name") = xContact.Value("Name")
                xCon = SearchLocal("Contact", New UCClient.dbFilter("Telephone", Reader.Item("CallerTel")))
                If xCon.Success Then
                    hist.Value("CallerContact\Name") = xCon.FirstEntity.Value("DisplayName")
                    hist.Value("CallerContact\ForeignId") = xCon.FirstEntity.Id
                End If

                'Called
                hist.Value("CallHistory\CalledTel") = Reader.Item("CalledTel")
                xContact = m_Directory.SubPacket("Dev" & Reader.Item("CalledTel"))
                hist.Value("CalledContact\Name") = xContact.Value("Name")
                xCon = SearchLocal("Contact", New UCClient.dbFilter("Telephone", Reader.Item("CalledTel")))
                If xCon.Success Then
                    hist.Value("CalledContact\Name") = xCon.FirstEntity.Value("DisplayName")
                    hist.Value("CalledContact\ForeignId") = xCon.FirstEntity.Id
                End If

                'Missed
                hist.Value("CallHistory\Missed") = Reader.Item("Missed")
                hist.Value("CallHistory\Recorded") = Reader.Item("Recorded")

                xHist.Append(hist)
                ' iMaxRows counts down the rows left on the page; the loop stops once the page is
                ' full or the rows run out.
                iMaxRows -= 1
                If iMaxRows <= 0 Then Exit Do
            End If
        Loop

        Reader.Close()
        Command.Dispose()
        ' Entities sit under the reply's Entities sub-packet; an empty page is still SUCCESS.
        Return New UCClient.dbResult("SUCCESS", xReply)
    End Function
#End Region
    Public Function FirstDoAction(sAction As String, sContactId As String, xValues As UCClient.dbPacket) As UCClient.dbResult
        On Error GoTo ErrorHandler

        GoTo Proceed
ErrorHandler:
        Call Common.DealError(Err.Description & "  @  FirstDoAction")
        Resume Next
Proceed:

        ' The form is created before the action is checked, but it is shown only for supported
        ' actions.
        Dim newForm As New frmContact
        newForm.m_Translate = m_Translate
        Select Case UCase(sAction)
            Case "SHOWCONTACT"
                ' SHOWCONTACT needs a contact id; without one the call fails and no form is shown.
                If Len(sContactId) = 0 Then Return New UCClient.dbResult("FAILURE", "MISSINGPARAMETER")
                newForm.m_Device = Me
                newForm.Id = sContactId
                newForm.Packet = xValues

            Case "CREATECONTACT"
                newForm.Packet = xValues
                If xValues IsNot Nothing Then
                    ' A new contact's first phone is DisplayTel, or Tel when DisplayTel is
                    ' missing.
                    newForm.Packet.Value("Telephone\Phone1") = xValues.Value("DisplayTel", xValues.Value("Tel"))
                    ' The town is filled only when Common.IsFalse accepts the NonGeographic flag,
                    ' taken from the area name or else from Town.
                    If Common.IsFalse(xValues.Value("Location\Area\NonGeographic")) Then
                        newForm.Packet.Value("Address\Main\Town") = xValues.Value("Location\Area\Name", xValues.Value("Town"))
                    End If
                End If
                newForm.m_Device = Me
            Case Else
                Return New UCClient.dbResult("FAILURE", "COMMANDNOTSUPPORTED")
        End Select

        newForm.Show()
        ' Setting TopMost and then clearing it lifts the window above others once, without keeping
        ' it always on top.
        newForm.TopMost = True
        newForm.TopMost = False
        newForm.BringToFront()

        Return New UCClient.dbResult("SUCCESS")

    End Function

End Class
