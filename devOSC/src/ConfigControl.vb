' Lets the user pick a social network provider and enter a username and password, stored as keys
' of a dbPacket. SetValues fills the provider list according to Branding's PartnerId, selects the
' stored provider and fills the text boxes. GetValues builds a new packet from the current
' selection and text boxes. Changing the selection updates the note label. Each method logs errors
' through DealError and then resumes at the next statement.
Imports UCClient
Public Class ConfigControl
    Inherits System.Windows.Forms.UserControl

    Private m_Config As dbPacket = New dbPacket

    Public Sub New()
        'This call is required by the Windows Form Designer.
        InitializeComponent()
        'Add any initialization after the InitializeComponent() call

    End Sub

    ''' <summary>
    ''' Builds a fresh packet, so keys from the packet given to SetValues are not carried over. A
    ''' failed step is logged and skipped, and the packet is returned without that key.
    ''' </summary>
    Public Function GetValues() As dbPacket
        On Error GoTo ErrorHandler

        If m_Config Is Nothing Then m_Config = New dbPacket

        m_Config = New dbPacket
        m_Config.Value("Caption") = "OSC"
        m_Config.Value("Provider") = cmbProvider.SelectedItem.Id
        ' SetValues gives each item a ToStringName of Name, so Type holds the display name next to
        ' the Id.
        m_Config.Value("Type") = cmbProvider.SelectedItem.ToString
        m_Config.Value("Username") = txtUser.Text
        m_Config.Value("Password") = txtPassword.Text

        Return m_Config

ErrorHandler:
        DealError(Err.Description & " @ devOSC.ConfigControl_GetValues")
        Resume Next
    End Function

    Public Sub SetValues(ByVal _Config As dbPacket)
        On Error GoTo ErrorHandler

        m_Config = _Config
        If m_Config Is Nothing Then m_Config = New dbPacket

        ' Each call rebuilds the list, so calling it twice does not duplicate entries.
        cmbProvider.Items.Clear()
        ' bTelrirel is True only when Branding exists and PartnerId is "TELRIREL" in any letter case.
        Dim bTelrirel As Boolean = Not Branding Is Nothing AndAlso UCase(Branding.GetText("PartnerId", "")) = "TELRIREL"
        Dim packet As dbPacket

        ' With no Branding the list holds four items: Facebook, MySpace, Xing and Windows Live. A
        ' PartnerId of "telrirel" leaves only LinkedIn.
        If Not bTelrirel Then
            packet = New dbPacket
            packet.Value("Id") = "OscAddin.FacebookProvider"
            packet.Value("Name") = "Facebook"
            packet.ToStringName = "Name"
            Me.cmbProvider.Items.Add(packet)


            packet = New dbPacket
            packet.Value("Id") = "MySpace.OSC"
            packet.Value("Name") = "MySpace"
            packet.ToStringName = "Name"
            Me.cmbProvider.Items.Add(packet)
        End If


        ' LinkedIn is offered only when Branding exists and PartnerId is not "SELSALIO".
        If Not Branding Is Nothing AndAlso UCase(Branding.GetText("PartnerId", "")) <> "SELSALIO" Then
            packet = New dbPacket
            packet.Value("Id") = "LinkedInSocialConnector.LinkedInSocialProvider"
            packet.Value("Name") = "LinkedIn"
            packet.ToStringName = "Name"
            Me.cmbProvider.Items.Add(packet)
        End If

        If Not bTelrirel Then
            packet = New dbPacket
            packet.Value("Id") = "Xing.OSCProvider"
            packet.Value("Name") = "Xing"
            packet.ToStringName = "Name"
            Me.cmbProvider.Items.Add(packet)

            packet = New dbPacket
            packet.Value("Id") = "OscAddin.WindowsLiveProvider"
            packet.Value("Name") = "Windows Live"
            packet.ToStringName = "Name"
            Me.cmbProvider.Items.Add(packet)
        End If

        ' If the stored Provider matches no item, or is missing, nothing is selected, and the next
        ' line falls back to the first item. That index always exists.
        SetComboId(Me.cmbProvider, m_Config.Value("Provider", Nothing))
        If Me.cmbProvider.SelectedIndex = -1 Then Me.cmbProvider.SelectedIndex = 0

        txtUser.Text = m_Config.Value("Username", Nothing)
        txtPassword.Text = m_Config.Value("Password", Nothing)

        Exit Sub
ErrorHandler:
        DealError(Err.Description & " @ devOSC.ConfigControl_SetValues")
        Resume Next
    End Sub

    Private Sub cmbProvider_SelectedValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbProvider.SelectedValueChanged
        On Error GoTo ErrorHandler

        ' Matching is case-insensitive against the Id values added in SetValues. An Id not listed
        ' here leaves the note text unchanged.
        Select Case UCase(cmbProvider.SelectedItem("Id"))
            Case "OSCADDIN.FACEBOOKPROVIDER"
                lNote.Text = QT("Searching will include all network users.", False, "", "")
            Case "MYSPACE.OSC", "XING.OSCPROVIDER", "LINKEDINSOCIALCONNECTOR.LINKEDINSOCIALPROVIDER", "OSCADDIN.WINDOWSLIVEPROVIDER"
                lNote.Text = QT("Searching will only include friends.", False, "", "")

        End Select
        Exit Sub
ErrorHandler:
        DealError(Err.Description & " @ devOSC.cmbProvider_SelectedValueChanged")
        Resume Next
    End Sub


End Class
