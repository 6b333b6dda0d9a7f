Imports System.Windows.Forms
Imports UCClient

' fenveVan, loaded through UCClient's loader, on the stand-ins of stubs/FenveVanServices (licence service:
' refuses; CloudContacts API). Apart from the licence refusal itself, the tests begin behind the licence check
' (Device.LoadData, what Load does once the licence is granted).
<Collection("fenveVan")>
Public Class FenveVanTests
    Implements IDisposable

    ''' <summary>
    ''' Branding that answers GetText and GetInteger from a dbPacket parsed out of a comma-separated
    ''' Name=Value string, with a fixed Id and no images or properties. Account builds it from
    ''' "ApplicationDisplayName=FenveVan Tests" plus its sBranding argument, so that argument must
    ''' start with a comma: ",CloudContacts=partner1" adds a second pair.
    ''' </summary>
    Private Class Branding
        Implements Interfaces.IBranding
        Private ReadOnly m_Values As dbPacket
        Public Sub New(sValues As String)
            m_Values = New dbPacket("Branding", sValues)
        End Sub
        Public ReadOnly Property Id As String Implements Interfaces.IBranding.Id
            Get
                Return "TEST"
            End Get
        End Property
        Public Function GetText(sName As String, Optional sDefault As String = "") As String Implements Interfaces.IBranding.GetText
            ' A missing name yields sDefault, which is passed on as the default of the packet
            ' lookup.
            Return m_Values.Value(sName, sDefault)
        End Function
        Public Function GetInteger(sName As String, Optional iDefault As Integer = 0) As Integer Implements Interfaces.IBranding.GetInteger
            ' The stored text is converted with CInt, so a value that is not a number makes CInt
            ' throw instead of falling back on iDefault.
            Return CInt(m_Values.Value(sName, iDefault))
        End Function
        Public Function GetImage(sName As String) As Drawing.Image Implements Interfaces.IBranding.GetImage
            Return Nothing
        End Function
        Public Function GetProperty(sName As String) As Object Implements Interfaces.IBranding.GetProperty
            Return Nothing
        End Function
    End Class

    ''' <summary>
    ''' Registry key the serial is read from and written to; every test that stores a serial here
    ''' relies on Dispose to clear it again.
    ''' </summary>
    Private Const AppKey As String = "HKEY_CURRENT_USER\Software\FenveVanTests"
    ''' <summary>
    ''' xUnit builds the class once per test, so the services are started in the constructor and
    ''' stopped in Dispose around every test; LicenceRequests records what the device sent.
    ''' </summary>
    Private ReadOnly m_Services As New Client.Tests.FenveVanServices
    ''' <summary>
    ''' Every DeviceEvent of the accounts made by Account, cloned as it arrives and kept in arrival
    ''' order; Ev searches it from the newest end.
    ''' </summary>
    Private ReadOnly m_Events As New List(Of dbPacket)
    ''' <summary>
    ''' Contacts created through Save with an empty id, each paired with the account that made it,
    ''' so Dispose can delete them again.
    ''' </summary>
    Private ReadOnly m_Saved As New List(Of KeyValuePair(Of fenveVan.Device, String))
    ''' <summary>
    ''' Every account id Account has handed out; Dispose removes each one's Device-&lt;id&gt; folder
    ''' under the roaming application data.
    ''' </summary>
    Private ReadOnly m_Ids As New List(Of String)

    Public Sub New()
        ' Points the device's global path at the folder holding fenveVan.dll, with a closing
        ' backslash, so that files the device loads beside itself, such as Areas.lib, are found
        ' from the test run.
        fenveVan.fenveVanGlobal.gCurrPath = IO.Path.GetDirectoryName(GetType(fenveVan.Device).Assembly.Location) & "\"
        m_Services.Start()
    End Sub

    ''' <summary>
    ''' Cleanup runs in this order: saved contacts are deleted while the services are still up, then
    ''' the services stop, the serial is reset to the empty no-serial state the refusal test begins
    ''' from, and the per-account data folders go.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        For Each p In m_Saved
            p.Key.Delete("Contact", p.Value)
        Next
        m_Services.Stop()
        My.Computer.Registry.SetValue(AppKey, "Serial", "")
        For Each sId As String In m_Ids
            ' The account keeps its data, including DeviceData.mdb, in this folder; Delete with
            ' True removes the folder with its contents.
            Dim sDir As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Device-" & sId)
            If IO.Directory.Exists(sDir) Then IO.Directory.Delete(sDir, True)
        Next
    End Sub

    ''' <summary>The account as the host sets it up: loaded by UCClient, branded, configured.</summary>
    Private Function Account(Optional sBranding As String = "", Optional sLocation As String = "LocationAreaId=4420,LocationCountry=44,LocationArea=20") As fenveVan.Device
        ' Loads the class by name from fenveVan.dll the way UCClient does, then casts to the
        ' concrete type so the tests can reach its own members.
        Dim oDev As fenveVan.Device = CType(AccountManagementGlobal.CreateDevice("fenveVan.dll", "fenveVan.Device"), fenveVan.Device)
        oDev.SetProperty("Branding", New Branding("ApplicationDisplayName=FenveVan Tests" & sBranding))
        oDev.SetProperty("Branding2", Nothing)
        ' A fresh id per account (32 hex digits, no hyphens) gives each account its own data
        ' folder, so tests never see one another's contacts or calls.
        Dim sId As String = "fvt" & Guid.NewGuid.ToString("N")
        m_Ids.Add(sId)
        ' Initialize must succeed before anything else; the default location is area 4420 in
        ' country 44, which makes that area the home area that ExternalNo dials against.
        Assert.True(oDev.Initialize(New dbPacket("Configuration", "Id=" & sId & ",User=alice,Password=pw,Ip=pbx.test," & sLocation)).Success)
        ' The handler is attached only after Initialize, so events raised while initializing are
        ' not recorded and cannot satisfy Ev.
        AddHandler oDev.DeviceEvent, Sub(p) m_Events.Add(p.Clone(""))
        Return oDev
    End Function

    ''' <summary>The account loaded behind the licence check.</summary>
    Private Function Loaded(Optional sBranding As String = "") As fenveVan.Device
        Dim oDev As fenveVan.Device = Account(sBranding)
        ' LoadData is what Load runs once the licence is granted; it answers Pending rather than
        ' Success.
        Assert.True(oDev.LoadData().Pending)
        Return oDev
    End Function

    ''' <summary>
    ''' Finds the newest recorded event in which every Name=Value pair of sMatch is present with
    ''' exactly that text: "Event=STATEUPDATE,State=FAILED" needs both values. If none matches, the
    ''' assertion fails and its message holds the XML of all recorded events.
    ''' </summary>
    Private Function Ev(sMatch As String) As dbPacket
        Dim xMatch As New dbPacket("M", sMatch)
        Dim x As dbPacket = m_Events.LastOrDefault(Function(e) xMatch.SubPackets.All(Function(v) CStr(e.Value(v.XmlElement.Name)) = v.InnerText))
        Assert.True(x IsNot Nothing, "No event " & sMatch & " in " & String.Join(" ", m_Events.Select(Function(e) e.OuterXml)))
        Return x
    End Function

    Private Function Save(oDev As fenveVan.Device, sId As String, sValues As String) As dbResult
        Dim r As dbResult = oDev.Save("Contact", sId, New dbPacket("Values", sValues))
        Assert.True(r.Success, r.ErrorText)
        ' Only new contacts (empty sId) are recorded, under the id the result carries; an update
        ' of an existing id adds nothing, so Dispose deletes each contact once.
        If Len(sId) = 0 Then m_Saved.Add(New KeyValuePair(Of fenveVan.Device, String)(oDev, r.Value("Id")))
        Return r
    End Function

    <Fact>
    Public Sub LoadIsRefusedByTheLicenceServiceWithOrWithoutASerialAndOffline()
        ' With no serial stored, the refusal comes straight back in Load's ErrorCode.
        Assert.Equal("NOPERMISSION", Account().Load().ErrorCode) ' no serial: validate.php refuses
        My.Computer.Registry.SetValue(AppKey, "Serial", "ABCDEFGH")
        Dim oDev As fenveVan.Device = Account()
        Dim r As dbResult = oDev.Load()
        Assert.Equal("NOPERMISSION", r.ErrorCode)
        ' A refused serial also raises an ERROR event naming the serial and a STATEUPDATE to
        ' FAILED, and the licence request carries the configured Ip as its Server.
        Assert.Contains("No CRM licence is available for serial 'ABCDEFGH'", Ev("Event=ERROR").Value("Text"))
        Ev("Event=STATEUPDATE,State=FAILED")
        Assert.Equal("pbx.test", m_Services.LicenceRequests.Last()("Server"))
        Assert.False(CBool(oDev.GetProperty("LICENSED")))
        ' The service is gone: the answer kept from its last reply refuses as the reply did.
        m_Services.Stop()
        Assert.Equal("NOPERMISSION", oDev.ServiceCheck().ErrorCode)
    End Sub

    <Fact>
    Public Sub LoadSetsUpLocationContactsAndHistory()
        Dim oDev As fenveVan.Device = Loaded()
        Assert.Equal("01619460000", oDev.ExternalNo("+44 161 946 0000"))  ' the home location, from Areas.lib
        Assert.Empty(oDev.GetCalls(Nothing, 10, 1).Entities)  ' the empty history, from UCClientUI's ContactCache
        ' On an empty store, a search that finds nothing answers NODATA.
        Assert.Equal("NODATA", oDev.Search("Contact", New dbPacket("Filter", "Who=nobody-by-this-name")).ErrorCode)
        oDev.SetProperty("LICENSE", "CRM")
        Assert.Equal("CRM", oDev.GetProperty("LICENSE"))
        Assert.Equal("fenveVan.device", oDev.GetProperty("SHORTNAME"))
        ' A New York line (no local-area list) dials its own area in 7 digits.
        oDev = Account("", "LocationAreaId=1212,LocationCountry=1,LocationArea=212")
        Assert.True(oDev.LoadData().Pending)
        Assert.Equal("5551234", oDev.ExternalNo("212 555 1234"))
    End Sub

    <Fact>
    Public Sub MakeCallRaisesThePrivateEventTheIntegratorDials()
        Dim oDev As fenveVan.Device = Account()
        ' MakeCall does not dial by itself: it raises a Private event with the number. The same
        ' verb sent through ConnectionCommand answers Pending, and its event carries the number
        ' with the spaces gone, so " 0456 " becomes "0456".
        Assert.True(oDev.MakeCall("0123").Success)
        Ev("Event=Private,PrivateEvent=MakeCall,Number=0123")
        Assert.True(oDev.ConnectionCommand("MakeCall()", " 0456 ").Pending)
        Ev("Event=Private,PrivateEvent=MakeCall,Number=0456")
        ' Hangup is not supported here and answers UNKNOWNCOMMAND.
        Assert.Equal("UNKNOWNCOMMAND", oDev.Hangup("x").ErrorCode)
    End Sub

    <Fact>
    Public Sub ContactsAreSavedSearchedAndDeletedLocally()
        Dim oDev As fenveVan.Device = Loaded()
        ' Backslashes in a name build nested values, as in Telephone\Phone1 and Address\Main\Town.
        Dim sId As String = Save(oDev, "", "Contact=Ada Lovelace,Company=Engines Ltd,Telephone\Phone1=+44 20 7946 0001,Address\Main\Town=London").Value("Id")
        Assert.Equal(sId, Ev("Event=CONTACTUPDATE").Value("Id"))
        ' The number is searched in another format, with brackets and a dash added, and still
        ' finds the contact; the display name joins contact and company with a comma.
        Dim r As dbResult = oDev.Search("Contact", New dbPacket("Filter", "Telephone=+44 (20) 7946-0001"))
        Assert.True(r.Success, r.ErrorCode)
        Assert.Equal("Ada Lovelace, Engines Ltd", r.FirstEntity.Value("DisplayName"))
        ' Who and Where match in lower case against the name and the town.
        Assert.Equal(sId, oDev.Search("Contact", New dbPacket("Filter", "Who=ada,Where=london")).FirstEntity.Value("Id"))
        Assert.Equal("Engines Ltd", oDev.GetContactData("Contact", sId).Value("Company"))
        Assert.True(oDev.Delete("Contact", sId).Success)
        Assert.Equal(sId, Ev("Event=CONTACTREMOVE").Value("Id"))
        ' After Delete and its CONTACTREMOVE event, the same search no longer succeeds.
        Assert.False(oDev.Search("Contact", New dbPacket("Filter", "Who=ada,Where=london")).Success)
    End Sub

    <Fact>
    Public Sub ContactsGoToTheCloudService()
        ' The CloudContacts pair in the branding sends contacts to the cloud service instead of
        ' the local store.
        Dim oDev As fenveVan.Device = Loaded(",CloudContacts=partner1")
        Dim xValues As New dbPacket("Values", "Contact=Grace Hopper,Company=Navy,Telephone\Phone1=+1 212 555 0100")
        ' Saved directly rather than through Save, so the contact is not in m_Saved and the test
        ' deletes it itself at the end.
        Assert.True(oDev.Save("Contact", "", xValues).Success)
        Dim r As dbResult = oDev.Search("Contact", New dbPacket("Filter", "Telephone=+1 (212) 555-0100"))
        Assert.True(r.Success, r.ErrorCode)
        Dim sId As String = r.FirstEntity.Value("Id")
        Assert.Equal("Grace Hopper, Navy", r.FirstEntity.Value("DisplayName"))
        ' The same Values packet, with one field changed and saved under the found id, updates
        ' that contact.
        xValues.Value("Company") = "US Navy"
        Assert.True(oDev.Save("Contact", sId, xValues).Success)
        Assert.Equal("US Navy", oDev.GetContactData("Contact", sId).Value("Company"))
        Assert.Equal(sId, oDev.Search("Contact", New dbPacket("Filter", "Who=grace navy")).FirstEntity.Value("Id"))
        ' A contact with neither a name nor a company is refused with this text.
        Assert.Equal("A name or a company is required.", oDev.Save("Contact", "", New dbPacket("Values", "Notes=nameless")).ErrorText)
        Assert.True(oDev.Delete("Contact", sId).Success)
        Assert.Equal("NODATA", oDev.Search("Contact", New dbPacket("Filter", "Id=" & sId)).ErrorCode)
    End Sub

    <Fact>
    Public Sub ContactCardShowsAndCreatesContacts()
        Dim oDev As fenveVan.Device = Loaded()
        Dim sId As String = Save(oDev, "", "Contact=Alan Turing,Company=Bletchley").Value("Id")
        ' ShowContact opens a contact form; the newest open frmContact is the one just shown.
        Assert.True(oDev.DoAction("ShowContact", sId).Success)
        Dim oCard As fenveVan.frmContact = Application.OpenForms.OfType(Of fenveVan.frmContact).Last()
        Assert.Equal("Alan Turing", oCard.txtName.Text)
        oCard.Close()
        Dim xCall As New dbPacket("Call", "Tel=02079460002,DisplayTel=020 7946 0002")
        ' CreateContact takes a Call packet; the area name under Location fills the new card's
        ' town.
        xCall.Value("Location\Area\Name") = "London"
        xCall.Value("Location\Area\NonGeographic") = "0"
        Assert.True(oDev.DoAction("CreateContact", "", xCall).Success)
        oCard = Application.OpenForms.OfType(Of fenveVan.frmContact).Last()
        Assert.Equal("London", oCard.txtTown.Text)
        oCard.Close()
        ' ShowPhone is not an action this device supports.
        Assert.Equal("COMMANDNOTSUPPORTED", oDev.DoAction("ShowPhone", "", Nothing).ErrorCode)
    End Sub

    <Fact>
    Public Sub CallHistoryPagesThroughTheCacheWithNames()
        Dim oDev As fenveVan.Device = Loaded()
        Save(oDev, "", "Contact=Ada Lovelace,Telephone\Phone1=020 7946 0001")
        ' The call history lives in an SQLite file named DeviceData.mdb in the account's data
        ' folder; the rows are written straight into its Calls table.
        Dim sDb As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Device-" & oDev.Id, "DeviceData.mdb")
        Using c As New Mono.Data.Sqlite.SqliteConnection("Data Source=" & sDb)
            c.Open()
            For i As Integer = 1 To 3
                ' Values are given by position, so they must follow the column order of Calls.
                Dim cmd As New Mono.Data.Sqlite.SqliteCommand("insert into [Calls] values (@Start, 60, @Caller, '201', 'I', 0, 0)", c)
                cmd.Parameters.AddWithValue("@Start", New Date(2026, 1, i, 9, 0, 0))
                ' Only the second row's caller is the saved contact's number, written without
                ' spaces.
                cmd.Parameters.AddWithValue("@Caller", If(i = 2, "02079460001", "0700000000" & i))
                cmd.ExecuteNonQuery()
            Next
        End Using
        ' One call per page, page 2: of three rows the middle one is on page 2 whichever way they
        ' are sorted, so the single entry is the contact's call, named from the saved contact. Ten
        ' per page then returns all three.
        Dim r As dbResult = oDev.GetCalls(Nothing, 1, 2)
        Assert.True(r.Success, r.ErrorCode)
        Assert.Single(r.Entities)
        Assert.Equal("02079460001", r.FirstEntity.Value("CallHistory\CallerTel"))
        Assert.Equal("Ada Lovelace", r.FirstEntity.Value("CallerContact\Name"))
        Assert.Equal(3, oDev.GetCalls(Nothing, 10, 1).Entities.Count)
    End Sub

    <Fact>
    Public Sub CountryAndAreaListsComeFromAreasLib()
        Dim oDev As fenveVan.Device = Account()
        ' Country entries are named "code - name".
        Dim xCountries As dbPacket = oDev.GetProperty("COUNTRIES")
        Assert.Contains("44 - United Kingdom", xCountries.SubPackets.Select(Function(p) CStr(p.Value("Name"))))
        Dim xAreas As dbPacket = oDev.GetProperty("AREAS:220")
        ' The area list holds exactly these two entries, in this order.
        Assert.Equal({"4420 - London", "44161 - Manchester"}, xAreas.SubPackets.Select(Function(p) CStr(p.Value("Name"))).ToArray)
    End Sub

    ''' <summary>
    ''' Holds the configuration page while it is shown; ClickThroughMessages skips forms of this
    ''' type, so only dialogs get answered.
    ''' </summary>
    Private Class HostForm
        Inherits Form
        Public cmbmode As New ComboBox
    End Class

    ''' <summary>Clicks b; each message box it opens is answered OK; returns their captions.</summary>
    Private Function ClickThroughMessages(b As Button) As String
        Dim sSeen As String = ""
        ' A Forms timer ticks on this thread. While the click below runs a modal dialog, that
        ' dialog's message loop still delivers the ticks, so the handler can answer the dialog and
        ' PerformClick can return. Each answered caption is added with a closing bar: two
        ' Registration boxes give "Registration|Registration|".
        Dim t As New Timer With {.Interval = 100}
        AddHandler t.Tick, Sub()
                               ' OpenForms is copied first because answering a dialog closes it
                               ' and changes the collection; non-modal forms and the host are left
                               ' alone, and a dialog without an OK button is closed.
                               For Each f As Form In Application.OpenForms.Cast(Of Form).ToArray
                                   If TypeOf f Is HostForm OrElse Not f.Modal Then Continue For
                                   sSeen &= f.Text & "|"
                                   Dim ok As Button = f.Controls.OfType(Of Button).FirstOrDefault(Function(x) x.Text = "OK")
                                   If ok IsNot Nothing Then ok.PerformClick() Else f.Close()
                               Next
                           End Sub
        t.Start()
        b.PerformClick()
        t.Stop()
        Return sSeen
    End Function

    <Fact>
    Public Sub ConfigurationPageShowsLocationAndRegistersSerialsWithTheRefusingService()
        Dim oDev As fenveVan.Device = Account()
        My.Computer.Registry.SetValue(AppKey, "Serial", "ABCDEFGH")
        ' The page comes from the device as a property and is shown in a real form so its controls
        ' get handles.
        Dim oPage As fenveVan.ConfigControl = oDev.GetProperty("CONFIGURATIONCONTROL")
        Using oHost As New HostForm
            oHost.Controls.Add(oPage)
            oHost.Show()
            ' An empty Configuration lets the page fill in its own location defaults, which the
            ' asserts read back after DoEvents has processed the pending messages.
            oPage.SetValues(New dbPacket("Configuration"))
            Application.DoEvents()
            Dim xConfig As dbPacket = oPage.GetValues()
            Assert.Equal("1", xConfig.Value("LocationCountry"))
            Assert.Equal("1312", xConfig.Value("LocationAreaId"))
            Assert.Equal("312", xConfig.Value("LocationArea"))
            Assert.Equal("011", xConfig.Value("InternationalAccess"))
            ' Release (a serial is stored): confirmed, the serial and cached licence go.
            Assert.Equal("Registration|Registration|", ClickThroughMessages(oPage.licSetRelease))
            Assert.Equal("", My.Computer.Registry.GetValue(AppKey, "Serial", "x"))
            ' Register: the service refuses, the serial is not kept.
            oPage.licSerial.Text = "ABCDEFG1"
            Assert.Equal("Error|", ClickThroughMessages(oPage.licSetRelease))
            ' The register request carried the typed serial; after the refusal the button's Tag is
            ' REGISTER again, so the button still offers registration.
            Assert.Equal("ABCDEFG1", m_Services.LicenceRequests.Last()("Serial"))
            Assert.Equal("", My.Computer.Registry.GetValue(AppKey, "Serial", "x"))
            Assert.Equal("REGISTER", oPage.licSetRelease.Tag)
        End Using
    End Sub

End Class
