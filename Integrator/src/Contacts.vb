' Exposes the contact integration to a host program as a MarshalByRefObject whose public methods
' take and return strings, most of them the OuterXml of a dbResult carrying SUCCESS or FAILURE.
' Licensed calls first refresh the cached licence flag from gDevice and return the NoLicense code
' while it is still false. Calls that open or change forms are handed to the splash form's UI
' thread, either queued with BeginInvoke and answered at once, or run with Invoke and awaited.
' Events travel through one shared slot: PostEvent fills it and signals gwhEvent, and the host's
' GetEvent empties it and resets the handle. KeepAlive runs on its own thread and shuts the
' application down once the host's named event disappears.
Option Explicit On

Imports System.Collections.Generic
Imports System.Reflection
Imports System.IO

Imports UCClient
Imports UCClient.Interfaces
Imports UCClientUI

<Serializable()> Public Class Contacts
    Inherits MarshalByRefObject

#Region "Integration Interface"
#Region "Contacts: Callbacks triggered"
    Delegate Sub Callback_Delegate(iEvent As Integer, iAsyncRef As Integer, xEvent As String)
#End Region
#Region "Contacts: Passed in by client code"
    ''' <summary>
    ''' KeepAlive builds the name of the event it watches from this value, so an Id of "42" makes it
    ''' watch "T-42".
    ''' </summary>
    Public Shared Id As String
#End Region
#Region "Contacts: Error Codes"
    Enum ErrorCode
        NotStarted = -1
        NotAttached = -2
        InsufficientSpace = -3
        NoLicense = -4
        Generic = -99
    End Enum
#End Region
#End Region

    Private m_Licensed As Boolean = False
    ''' <summary>
    ''' Shared so that Quit, called on an instance, ends the shared KeepAlive loop on its own thread
    ''' and stops KeepAlive from starting a second shutdown.
    ''' </summary>
    Private Shared m_Quit As Boolean = False

    Public Sub New()
        ' Every method here logs an error through DealError and then resumes at the statement
        ' after the one that failed, so one failed step does not stop the remaining ones.
        On Error GoTo L0
        Common.DiagnosticsOutput(">::New", "", "", "")
        m_Licensed = False
        ' A licence that is not granted here is checked again on each licensed call until it
        ' is granted, and it is never checked again after that.
        ' Assigned directly: a block If whose condition throws would resume inside the block.
        m_Licensed = CType(gDevice.GetProperty("Licensed"), Boolean)
        Exit Sub
L0:
        Common.DealError(Err.Description & "  @  Integrator.Contacts.New")
        Resume Next
    End Sub

#Region "Quit: Quit the application"
    Public Function Quit() As String
        On Error GoTo L0
        Common.DiagnosticsOutput(">::Quit", "", "", "")
        m_Quit = True
        ' The shutdown runs on a pool thread, so this call returns its SUCCESS result without
        ' waiting for DoAction "Quit" to finish.
        Threading.ThreadPool.QueueUserWorkItem(AddressOf Quit_Async)
        Quit = New dbResult("SUCCESS").OuterXml
        Exit Function
L0:
        Common.DealError(Err.Description & "  @  Integrator.Contacts.Quit")
        Resume Next
    End Function

    Private Shared Sub Quit_Async(state As [Object])
        On Error GoTo L0
        Common.DiagnosticsOutput(">::Quit_Async", "", "", "")
        basIntegrator.DoAction("Quit", Nothing)
        Exit Sub
L0:
        Common.DealError(Err.Description & "  @  Integrator.Contacts.Quit_Async")
        Resume Next
    End Sub
#End Region

#Region "Configure: Configure Integration Settings"
    Public Function Configure(sCaption As String) As String
        On Error GoTo L0
        Dim xConfig As dbPacket = New dbPacket()
        xConfig.Value("Caption", Nothing) = sCaption
        ' Queued on the splash form's UI thread without waiting, so SUCCESS means only that the
        ' request was posted, not that configuration finished.
        gfrmSplash.BeginInvoke(New Delegate_Async_Configure(AddressOf Async_Configure), xConfig)
        Configure = New dbResult("SUCCESS").OuterXml
        Exit Function
L0:
        Common.DealError(Err.Description & "  @  Integrator.Contacts.Configure")
        Resume Next
    End Function
#End Region

#Region "AddressBook: Launch Address Book"
    Public Function AddressBook(sCaption As String, sFilter As String) As String
        On Error GoTo L0
        If m_Licensed = False Then m_Licensed = CType(gDevice.GetProperty("Licensed"), Boolean)
        ' The failure detail is the enum's integer as text, so an unlicensed call returns FAILURE
        ' with "-4".
        If m_Licensed = False Then Return New dbResult("FAILURE", CStr(ErrorCode.NoLicense)).OuterXml

        Dim xConfig As dbPacket = New dbPacket()

        xConfig.Value("Caption", Nothing) = sCaption

        Dim xParams As dbPacket = UCDatabase.StringToPacket(sFilter)
        xConfig.SubPacket("Filter", True) = xParams
        ' When the parsed filter's inner text is exactly "25", the Filter subpacket is removed
        ' again. Async_AddressBook then finds no Filter\Telephone value and leaves txtWho empty.
        If xParams.InnerText = "25" Then
            xConfig.Remove("Filter")
        End If

        ' Same pattern as Configure: the form work is posted to the UI thread and success is
        ' reported before it runs.
        gfrmSplash.BeginInvoke(New Delegate_Async_AddressBook(AddressOf Async_AddressBook), xConfig)
        AddressBook = New dbResult("SUCCESS").OuterXml
        Exit Function
L0:
        Common.DealError(Err.Description & "  @  Integrator.Contacts.AddressBook")
        Resume Next
    End Function

    Private Delegate Sub Delegate_Async_AddressBook(xConfig As dbPacket)
    Private Sub Async_AddressBook(xConfig As dbPacket)
        On Error GoTo L0
        ' Restored first so that Show and Focus bring up a visible window rather than a minimized
        ' one.
        If frmAB.WindowState = FormWindowState.Minimized Then frmAB.WindowState = FormWindowState.Normal
        ' The current form text is the default, so a missing Caption keeps the previous caption.
        frmAB.Text = xConfig.Value("Caption", frmAB.Text)
        frmAB.txtWho.Text = xConfig.Value("Filter\Telephone", "")
        frmAB.Show()
        frmAB.Focus()
        Dim xFilter As dbFilter = New dbFilter(xConfig.SubPacket("Filter", True))
        ' The results list is re-initialised with the new filter on every call, after the form is
        ' shown.
        frmAB.ABResults.Initialize(Nothing, xFilter)
        Exit Sub
L0:
        Common.DealError(Err.Description & "  @  Integrator.Contacts.Async_AddressBook")
        Resume Next
    End Sub
#End Region

#Region "GetAddressBooks: Gets the available address books"
    Public Function GetAddressBooks() As String
        On Error GoTo L0
        If m_Licensed = False Then m_Licensed = CType(gDevice.GetProperty("Licensed"), Boolean)
        If m_Licensed = False Then Return New dbResult("FAILURE", CStr(ErrorCode.NoLicense)).OuterXml

        Dim xResult As dbResult = New dbResult("SUCCESS")

        Dim xAddressBooks As dbPacket = xResult.Packet.SubPacket("AddressBooks", True)
        ' Each account registered for IDeviceContacts becomes one AddressBook entry with its Id
        ' and Name; when there are none, SUCCESS is still returned.
        For Each device As IDeviceContacts In New AccountManagement("IDeviceContacts")
            Dim xAddressBook As dbPacket = New dbPacket("AddressBook")
            xAddressBook.Value("Id", Nothing) = device.Id
            xAddressBook.Value("Name", Nothing) = device.GetProperty("Name")
            xAddressBooks.Append(xAddressBook)
        Next

        GetAddressBooks = xResult.OuterXml
        Exit Function
L0:
        Common.DealError(Err.Description & "  @  Integrator.Contacts.GetAddressBooks")
        Resume Next
    End Function
#End Region

#Region "Search: Search by name, number, address, etc"
    Public Function Search(sAddressBookId As String, sFilter As String) As String
        On Error GoTo L0
        If m_Licensed = False Then m_Licensed = CType(gDevice.GetProperty("Licensed"), Boolean)
        If m_Licensed = False Then Return New dbResult("FAILURE", CStr(ErrorCode.NoLicense)).OuterXml

        Dim xParams As dbPacket = UCDatabase.StringToPacket(sFilter)

        Dim DeviceContact As IDevice = Nothing
        ' Len treats Nothing as length 0, so both an empty id and a Nothing id search the default
        ' gDevice.
        If Len(sAddressBookId) > 0 Then
            DeviceContact = AccountManagementGlobal.GetDevice(sAddressBookId)
        Else
            DeviceContact = gDevice
        End If
        ' The double negative reads as DeviceContact Is Nothing. A null device yields FAILURE with
        ' NOTAVAILABLE instead of a call on Nothing.
        If Not DeviceContact IsNot Nothing Then
            Return New dbResult("FAILURE", "NOTAVAILABLE").OuterXml
        Else
            ' The device's own dbResult is returned as it is, whether it reports success or
            ' failure.
            Search = DeviceContact.Search("Contact", xParams).OuterXml
        End If
        Exit Function
L0:
        Common.DealError(Err.Description & "  @  Integrator.Contacts.Search")
        Resume Next
    End Function

    Enum PictureType
        Crm16 = 1
        Crm32 = 2
        Contact = 3
    End Enum
    ''' <summary>
    ''' Unlike the other calls it checks no licence and returns a Base64 PNG string. It returns ""
    ''' when iType is not 1, 2 or 3, or when the device gives no image for sId.
    ''' </summary>
    Public Function GetPicture(iType As Integer, sId As String) As String
        On Error GoTo L0
        Dim xImage As Image = Nothing

        If (iType = PictureType.Crm16) Then
            xImage = gDevice.GetPicture("Icon16", sId)
        ElseIf (iType = PictureType.Crm32) Then
            xImage = gDevice.GetPicture("Icon32", sId)
        ElseIf (iType = PictureType.Contact) Then
            xImage = gDevice.GetPicture("Photo", sId)
        End If

        If xImage Is Nothing Then Return ""

        Dim memoryStream As New MemoryStream()
        ' Encoded as PNG whatever the source image's format, so callers always decode one format.
        xImage.Save(memoryStream, System.Drawing.Imaging.ImageFormat.Png)
        Return Convert.ToBase64String(memoryStream.ToArray())
        Exit Function
L0:
        Common.DealError(Err.Description & "  @  Integrator.Contacts.GetPicture")
        Resume Next
    End Function

#End Region

#Region "GetActions: Returns a list of actions can be done with current application"
    ''' <summary>
    ''' sContactId is not consulted: every licensed call returns the same single ShowContact action,
    ''' with its text passed through QT.
    ''' </summary>
    Public Function GetActions(sContactId As String) As String
        On Error GoTo L0
        If m_Licensed = False Then m_Licensed = CType(gDevice.GetProperty("Licensed"), Boolean)
        If m_Licensed = False Then Return New dbResult("FAILURE", CStr(ErrorCode.NoLicense)).OuterXml

        Dim xResult As dbPacket = New dbPacket("Result")
        Dim xActions As dbPacket = xResult.SubPacket("Actions", True)
        Dim xAction As dbPacket = xActions.SubPacket("Action", True)
        xAction.Value("Id", Nothing) = "ShowContact"
        xAction.Value("Text", Nothing) = QT("Show Contact", False, "", "")
        Return New dbResult("SUCCESS", xResult).OuterXml
        Exit Function
L0:
        Common.DealError(Err.Description & "  @  Integrator.Contacts.GetActions")
        Resume Next
    End Function
#End Region

#Region "DoAction: Performs an action"
    Public Function DoAction(sAction As String, sContactId As String, sOptionalValues As String) As String
        On Error GoTo L0
        If m_Licensed = False Then m_Licensed = CType(gDevice.GetProperty("Licensed"), Boolean)
        If m_Licensed = False Then Return New dbResult("FAILURE", CStr(ErrorCode.NoLicense)).OuterXml

        Dim xParams As dbPacket = UCDatabase.StringToPacket(sOptionalValues)

        ' The device's result is passed back to the host unchanged. The action may open the
        ' account's forms, so it runs on the splash form's UI thread, which this call waits for.
        Dim xResult As dbResult = gfrmSplash.Invoke(New Func(Of String, String, dbPacket, dbResult)(AddressOf gDevice.DoAction), sAction, sContactId, xParams)

        DoAction = xResult.OuterXml
        Exit Function
L0:
        Common.DealError(Err.Description & "  @  Integrator.Contacts.DoAction")
        Resume Next
    End Function
#End Region

#Region "SetState: Set the State"
    ''' <summary>
    ''' Each flag counts as on when nonzero. SetState(1, 0, 1) sends OFFHOOK and OFF to Lync, and
    ''' sends OFFHOOK, OFF and ON (for the third flag) to the busy light.
    ''' </summary>
    Public Function SetState(bOnCall As Integer, bDnd As Integer, bVM As Integer) As String
        On Error GoTo L0
        If m_Licensed = False Then m_Licensed = CType(gDevice.GetProperty("Licensed"), Boolean)
        If m_Licensed = False Then Return New dbResult("FAILURE", CStr(ErrorCode.NoLicense)).OuterXml

        modLync.SetLyncState(IIf(bOnCall <> 0, "OFFHOOK", "ONHOOK"), IIf(bDnd <> 0, "ON", "OFF"), Nothing, Nothing)
        modBusyLight.SetBusyLight(IIf(bOnCall <> 0, "OFFHOOK", "ONHOOK"), Nothing, Nothing, IIf(bDnd <> 0, "ON", "OFF"), IIf(bVM <> 0, "ON", "OFF"))

        SetState = New dbResult("SUCCESS").OuterXml
        Exit Function
L0:
        Common.DealError(Err.Description & "  @  Integrator.Contacts.SetState")
        Resume Next
    End Function
#End Region

#Region "Events"
    Enum EventType
        Connect = 1
        Search = 2
        DoAction = 3
        ConfigurationChanged = 4
        MakeCall = 5
        OutOfService = 6
    End Enum
    ''' <summary>
    ''' Holds at most one pending event. A second PostEvent before GetEvent replaces the first,
    ''' which is then lost.
    ''' </summary>
    Private Shared xNextEvent As dbPacket = Nothing
    Friend Shared Sub PostEvent(iEvent As EventType, xEvent As dbPacket)
        On Error GoTo L0
        ' A Nothing packet is ignored, leaving any pending event and the wait handle untouched.
        If xEvent Is Nothing Then Return
        ' The event type is stamped into the packet itself, so the host reads it as the Event
        ' value, for example 5 for MakeCall.
        xEvent.Value("Event", Nothing) = CInt(iEvent)
        xNextEvent = xEvent.Clone("")

        ' The handle is signalled only after the slot is filled, so a waiter woken by it finds the
        ' event.
        If gwhEvent IsNot Nothing Then
            gwhEvent.Set()
        End If
        Exit Sub
L0:
        Common.DealError(Err.Description & "  @  Integrator.Contacts.PostEvent")
        Resume Next
    End Sub

    Public Function GetEvent() As String
        On Error GoTo L0
        Dim xResult As dbResult = Nothing
        If xNextEvent IsNot Nothing Then
            xResult = New dbResult("SUCCESS", xNextEvent)
            xNextEvent = Nothing
        End If
        ' Reset on every call, whether or not an event was found, so the handle stays unsignalled
        ' until the next PostEvent.
        gwhEvent.Reset()
        ' An empty slot gives FAILURE with NODATA.
        If xResult Is Nothing Then xResult = New dbResult("FAILURE", "NODATA")

        Common.DiagnosticsOutput(">::GetEvent:" & xResult.OuterXml, "", "", "")
        Return xResult.OuterXml
        Exit Function
L0:
        Common.DealError(Err.Description & "  @  Integrator.Contacts.GetEvent")
        Resume Next
    End Function
#End Region

    Public Shared Sub KeepAlive(state As [Object])
        On Error GoTo L0
        ' Polls every 2.5 seconds to see whether the host still holds the event named "T-" plus
        ' Id. The handle is closed straight away because only its existence matters.
        Do While Not m_Quit
            If m_Quit = True Then
                Common.DiagnosticsOutput(">::KeepAlive-Quit1", "", "", "")
                Return
            End If

            Dim ewhKeepAlive As Threading.EventWaitHandle = Nothing
            ' OpenExisting throws when the event does not exist. Errors are ignored here so that
            ' ewhKeepAlive stays Nothing and the loop ends, and then the L0 handling is restored.
            On Error Resume Next
            ewhKeepAlive = Threading.EventWaitHandle.OpenExisting("T-" & Id)
            On Error GoTo L0
            If ewhKeepAlive Is Nothing Then
                Common.DiagnosticsOutput(">::KeepAlive-Exit", "", "", "")
                Exit Do
            End If
            ewhKeepAlive.Close()

            Threading.Thread.Sleep(2500)
        Loop

        Common.DiagnosticsOutput(">::KeepAlive-Quit2", "", "", "")
        ' This is reached when the handle is gone or when Quit has set the flag; Quit has then
        ' queued the shutdown itself.
        If Not m_Quit Then Quit_Async(Nothing)
        Exit Sub
L0:
        Common.DealError(Err.Description & " @ ClientApp.KeepAlive")
        Resume Next
    End Sub
End Class
