Imports System.Net
Imports System.Windows.Forms
Imports Microsoft.Win32
Imports UCClient

' devDalmetro on its devUC base (devUC), loaded through UCClient's loader as the programs load
' it, against the Dalmetro service stand-in (stubs/Dalmetro), which refuses every licence. Apart from
' the refusal itself, the tests begin behind the licence check (Device.LoadLicensed).
<Collection("devDalmetro")>
Public Class DevDalmetroTests
    Implements IDisposable

    ''' <summary>
    ''' A branding stub that hands back the caller's defaults for every text and number, and an
    ''' image only for AboutLogo.
    ''' </summary>
    Private Class Branding
        Implements Interfaces.IBranding
        ''' <summary>
        ''' One bitmap for the object's life, so the configuration test can check by identity that
        ''' its screen shows this logo.
        ''' </summary>
        Public ReadOnly Logo As New Drawing.Bitmap(4, 4)
        Public ReadOnly Property Id As String Implements Interfaces.IBranding.Id
            Get
                Return "TEST"
            End Get
        End Property
        Public Function GetText(sName As String, Optional sDefault As String = "") As String Implements Interfaces.IBranding.GetText
            Return sDefault
        End Function
        Public Function GetInteger(sName As String, Optional iDefault As Integer = 0) As Integer Implements Interfaces.IBranding.GetInteger
            Return iDefault
        End Function
        Public Function GetImage(sName As String) As Drawing.Image Implements Interfaces.IBranding.GetImage
            Return If(sName = "AboutLogo", Logo, Nothing)
        End Function
        Public Function GetProperty(sName As String) As Object Implements Interfaces.IBranding.GetProperty
            Return Nothing
        End Function
    End Class

    ''' <summary>The host's configuration form, with its licence-mode combo.</summary>
    Public Class HostForm
        Inherits Form
        ''' <summary>
        ''' The configuration test checks that this combo ends up with a NONE entry selected and
        ''' disabled once the account's control is added.
        ''' </summary>
        Public cmbmode As New ComboBox
    End Class

    Private ReadOnly m_Host As New UCClient.Device
    Private ReadOnly m_Session As New dbSession
    Private ReadOnly m_Dal As devDalmetro.Device
    Private ReadOnly m_Events As New List(Of dbPacket)
    ''' <summary>
    ''' A fresh Id per test instance, so no test finds an account registered under the same Id by
    ''' another.
    ''' </summary>
    Private ReadOnly m_Id As String = "dal" & Guid.NewGuid.ToString("N")

    Public Sub New()
        Dim xConfig As New dbPacket("Accounts")
        ' The password is stored encoded; the service later receives the plain "4321" as its Pin.
        xConfig.Append(New dbPacket("Account", "Id=" & m_Id & ",Class=devDalmetro.Device,Server=127.0.0.1:8473,Customer=1001,Device=201,Password=" & Common.EncodeText("4321")))
        xConfig.SubPacket(1).Value("Dll") = GetType(devDalmetro.Device).Assembly.Location
        Assert.True(m_Host.Initialize(xConfig).Success)
        m_Host.SetProperty("Session", m_Session)
        ' Each event is stored as a clone; the tests search this list afterwards.
        AddHandler m_Host.DeviceEvent, Sub(p) m_Events.Add(p.Clone)
        ' The loaded account is fetched from the global registry by its Id for direct calls such
        ' as LoadLicensed.
        m_Dal = CType(AccountManagementGlobal.GetDevice(m_Id), devDalmetro.Device)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_Host.Unload()
    End Sub

    <Fact>
    Public Sub LoadReportsTheLicenceRefusal()
        Dim oService As New Client.Tests.DalmetroService
        ' The certificate callback is process-wide, so the old one is kept and put back in
        ' Finally.
        Dim oTrust As Security.RemoteCertificateValidationCallback = ServicePointManager.ServerCertificateValidationCallback
        ServicePointManager.ServerCertificateValidationCallback = Function(s, c, ch, e) c.GetCertHashString() = oService.Certificate.GetCertHashString()
        oService.Start()
        Try
            ' Load runs the licence check against the service, which refuses, so the result is
            ' NOPERMISSION.
            Dim r As dbResult = m_Host.Load()
            Assert.Equal("NOPERMISSION", r.ErrorCode)
            Assert.Equal("Customer 1001, extension 201: no CTI licence", r.ErrorText)
            Assert.Equal("4321", oService.Requests(0)("Pin"))
            Assert.Equal("application/json", oService.Requests(0)("Accept"))
            ' The refusal is also raised as a NOLICENSE state event carrying the account's Id.
            Assert.Contains(m_Events, Function(p) p.Value("Event") = "STATEUPDATE" AndAlso p.Value("State") = "NOLICENSE" AndAlso p.Value("AccountId") = m_Id)
        Finally
            oService.Stop()
            ServicePointManager.ServerCertificateValidationCallback = oTrust
        End Try
    End Sub

    <Fact>
    Public Sub BehindTheLicenceTheDeviceIsLoadedWithItsNameAndDepartment()
        Const sKey As String = "HKEY_CURRENT_USER\Software\Classes\mschat"
        ' LoadLicensed writes this value, so its earlier state is saved here and restored in
        ' Finally.
        Dim vStamp As Object = Registry.GetValue(sKey, "URLProtocol", Nothing)
        Try
            Assert.True(m_Dal.LoadLicensed("Alice", "Sales").Success)
            ' The device record is read back from the session by the account's Id.
            Dim xDevice As dbPacket = m_Session.dbSet("DEVICE", New dbFilter("Id", m_Id), New dbValues).FirstEntity
            Assert.Equal("201|Alice|Sales", xDevice.Value("ShortName") & "|" & xDevice.Value("Name") & "|" & xDevice.Value("Department"))
            Assert.Contains(m_Events, Function(p) p.Value("Event") = "STATEUPDATE" AndAlso p.Value("State") = "READY")
            ' The stored value is a count of minutes from a fixed start and must lie within one
            ' minute of the count for now.
            Assert.True(Math.Abs(CLng(Registry.GetValue(sKey, "URLProtocol", 0)) - DateDiff(DateInterval.Minute, #1/1/2015#, Now)) <= 1)
        Finally
            ' The offline grace is not left open by this test.
            Using k As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\Classes\mschat")
                ' Deletes the value if there was none before, otherwise writes back the old one.
                If vStamp Is Nothing Then k.DeleteValue("URLProtocol", False) Else k.SetValue("URLProtocol", vStamp)
            End Using
        End Try
        ' Without a session the base refuses to load.
        m_Host.SetProperty("Session", Nothing)
        Assert.Equal("NOSESSION", m_Dal.LoadLicensed("Alice", "Sales").ErrorCode)
    End Sub

    <Fact>
    Public Sub ConfigurationScreenShowsTheAccountAndLocksTheLicenceMode()
        Dim oBranding As New Branding
        m_Host.SetProperty("Branding", oBranding)
        m_Host.SetProperty("Branding2", Nothing)
        ' This ADUser setting gives Customer 2002, which replaces the configured 1001 in the
        ' control and locks the field.
        m_Host.SetProperty("ADUser", New dbPacket("ADUser", "Settings\Machine.Devices.MainDevice.Customer=2002"))
        Using frm As New HostForm
            frm.cmbmode.Items.Add(New dbPacket("Mode", "Id=CLIENT,Name=Client"))
            Dim ctl As devDalmetro.ConfigControl = m_Host.GetProperty("ConfigurationControl")
            frm.Controls.Add(ctl)
            ctl.SetValues(m_Host.GetProperty("Configuration"))
            ' The PIN box shows the decoded password, "4321".
            Assert.Equal("127.0.0.1:8473|2002|201|4321", String.Join("|", ctl.txtServer.Text, ctl.txtCustomer.Text, ctl.txtDevice.Text, ctl.txtPIN.Text))
            Assert.False(ctl.txtCustomer.Enabled)
            Assert.Same(oBranding.Logo, ctl.lLogo.Image)
            ' SetLicense: the licence the check left (none) is added, chosen and locked.
            Assert.Equal("NONE", CType(frm.cmbmode.SelectedItem, dbPacket).Id)
            Assert.False(frm.cmbmode.Enabled)
            ctl.txtPIN.Text = "9876"
            Dim xValues As dbPacket = ctl.GetValues()
            ' GetValues encodes the edited PIN again, so decoding gives back "9876".
            Assert.Equal("9876", Common.DecodeText(xValues.Value("Password")))
            Assert.Equal("127.0.0.1:8473", xValues.Value("Server"))
        End Using
        ' Clears the override so the ADUser property no longer names a customer.
        m_Host.SetProperty("ADUser", New dbPacket("ADUser"))
    End Sub
End Class
