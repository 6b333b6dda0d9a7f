Imports UCClient
Public Class ConfigControl
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' Must be assigned before SetValues is called, because SetValues reads its translation and
    ''' branding members without checking it for Nothing.
    ''' </summary>
    Public m_Device As Device = Nothing

    ''' <summary>
    ''' Holds the packet last passed to SetValues, or a new empty one; GetValues writes into this
    ''' same packet and returns it, so keys other than the four edited here carry through.
    ''' </summary>
    Private m_Config As New UCClient.dbPacket
    Public Function GetValues() As UCClient.dbPacket

        ' Any error is reported through DealError with a location tag, and execution resumes at
        ' the next statement, so one failing field does not stop the rest.
        On Error GoTo ErrorHandler
        GoTo EndErrorHandler
ErrorHandler:
        DealError(Err.Description & " @ devDalmetro.ConfigControl_GetValues")
        Resume Next
EndErrorHandler:

        With m_Config
            .Value("Server", True) = Trim(Me.txtServer.Text)
            .Value("Customer", True) = Trim(Me.txtCustomer.Text)
            .Value("Device", True) = Trim(Me.txtDevice.Text)
            ' The PIN is stored through EncodeText, the counterpart of the DecodeText call in
            ' SetValues.
            .Value("Password", True) = EncodeText(Trim(txtPIN.Text))
        End With
        Return m_Config
    End Function
    Public Sub SetValues(ByVal _Config As UCClient.dbPacket)
        On Error GoTo ErrorHandler
        GoTo EndErrorHandler
ErrorHandler:
        DealError(Err.Description & " @ devDalmetro.ConfigControl_SetValues")
        Resume Next
EndErrorHandler:

        If Not m_Device.m_Translate Is Nothing Then m_Device.m_Translate.TranslateComponent(Me)

        If Not m_Device.m_Branding2 Is Nothing Then
            Me.lLogo.Image = m_Device.m_Branding2.GetImage("AboutLogo")
        End If

        ' A Nothing packet is replaced by an empty one so the reads below have something to query.
        m_Config = _Config
        If m_Config Is Nothing Then
            m_Config = New UCClient.dbPacket
        End If

        With Me
            .txtServer.Text = m_Config.Value("Server")
            .txtCustomer.Text = m_Config.Value("Customer")
            .txtDevice.Text = m_Config.Value("Device")
            .txtPIN.Text = DecodeText(m_Config.Value("Password"))
        End With

        ' A value present in gAdUser overrides the packet and locks its box; because GetValues
        ' reads the text boxes, the override is what gets returned.
        If gAdUser.HasValue("Settings\Machine.Devices.MainDevice.Server") Then
            txtServer.Enabled = False
            txtServer.Text = gAdUser.Value("Settings\Machine.Devices.MainDevice.Server")
        End If
        If gAdUser.HasValue("Settings\Machine.Devices.MainDevice.Customer") Then
            txtCustomer.Enabled = False
            txtCustomer.Text = gAdUser.Value("Settings\Machine.Devices.MainDevice.Customer")
        End If
        If gAdUser.HasValue("Settings\Machine.Devices.MainDevice.Device") Then
            txtDevice.Enabled = False
            txtDevice.Text = gAdUser.Value("Settings\Machine.Devices.MainDevice.Device")
        End If
        If gAdUser.HasValue("Settings\Machine.Devices.MainDevice.Pin") Then
            txtPIN.Enabled = False
            ' The PIN from gAdUser is never shown; the box only displays a placeholder.
            txtPIN.Text = "*"
        End If

        SetLicense()
    End Sub
    Public Sub SetLicense()
        On Error GoTo ErrorHandler
        GoTo EndErrorHandler
ErrorHandler:
        DealError(Err.Description & "  @  SetLicense")
        Resume Next
EndErrorHandler:
        ' Late-bound lookup: if the parent form has no cmbmode, _c stays Nothing and the method
        ' exits at the next check.
        On Error Resume Next ' not an error if not assigned ...
        Dim _c As ComboBox = CObj(Me.ParentForm).cmbmode
        On Error GoTo ErrorHandler
        If _c Is Nothing Then Exit Sub
        If Len(m_Licence) > 0 Then
            Common.SetComboId(_c, m_Licence)
            ' SetComboId found no matching entry, so an item whose Id and Name both equal the
            ' licence is added and selected.
            If _c.SelectedIndex = -1 Then
                Dim _it As New dbPacket
                _it.Value("Id") = m_Licence
                _it.Value("Name") = m_Licence
                _it.ToStringName = "Name"
                _c.Items.Add(_it)
                Common.SetComboId(_c, m_Licence)
            End If
            _c.Enabled = False
        Else
            _c.Enabled = True
        End If
    End Sub

End Class
