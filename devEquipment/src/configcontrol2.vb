' A configuration panel that loads a device's settings packet into its text boxes and combo boxes
' and writes them back. SetValues fills the controls from the packet, branding text and
' command-line switches. It then calls InitLocation, which opens the Areas.lib SQLite database
' beside the executable and fills the country list. Choosing a country queues a reload of the area
' list through BeginInvoke over the same shared connection. GetValues reads the controls back into
' the same packet, adding server hosts, dialling codes cached in three fields, and softphone
' flags. Each non-empty routine reports an error through DealError and resumes at the next
' statement, so a failure skips one step rather than the rest.
Imports Mono.Data.Sqlite
Imports UCClient

Public Class ConfigControl2
    ''' <summary>
    ''' Checked every tenth area row while InitLocation_old loads, so that loading loop can stop
    ''' early.
    ''' </summary>
    Dim m_Quit As Boolean = False
    Public m_Device As Device = Nothing
    ''' <summary>
    ''' The packet handed in by SetValues; GetValues updates and returns this same object.
    ''' </summary>
    Dim m_Config As New dbPacket
    Public Function GetValues() As dbPacket
        On Error GoTo DealError
L0:     Dim equipment As String = UCase(m_Config.Value("Equipment"))
        ' The return value is set before any field is written, so even if a later step fails and
        ' is resumed past, the caller still gets the packet.
        GetValues = m_Config
        m_Config.Value("Password", True) = EncodeText(Trim(txtPassword.Text))
        Select Case equipment
            ' For these equipment types the text box holds the user name, so Device is blanked;
            ' for any other type it holds the device name.
            Case "EQUBROADSOFT", "EQUBROADSOFT2", "EQUBROADSOFT3"
                m_Config.Value("User", True) = Trim(txtDevice.Text)
                m_Config.Value("Device", True) = ""
            Case Else
                m_Config.Value("Device", True) = Trim(txtDevice.Text)
        End Select
        If cmbDirectoryMode.SelectedItem IsNot Nothing Then
            m_Config.Value("DirectoryMode", True) = cmbDirectoryMode.SelectedItem.Id
        End If
        ' CommonMode is looked up in branding, keyed by the directory mode just stored.
        m_Config.Value("CommonMode") = m_Device.m_Branding2.GetText("CommonMode", m_Config.Value("DirectoryMode"))
        If Not m_Device.m_Branding Is Nothing Then
            If Len(m_Device.m_Branding2.GetText("EWS", "")) > 0 Or Len(m_Device.m_Branding2.GetText("XSI", "")) > 0 Then
L1:             Dim sDomain As String = m_Config.Value("User")
                ' Keeps the text after the first "@": for "abc@def", InStr finds position 4 and
                ' Mid from 5 gives "def". A name with no "@" yields "", because the "@" appended
                ' for the search sits past the end.
                sDomain = Mid(sDomain, InStr(sDomain & "@", "@") + 1)
                m_Config.Value("Ip") = cmbServer.SelectedItem("EWS")
                m_Config.Value("Xsi") = cmbServer.SelectedItem("XSI")
                m_Config.Value("XsiPort") = m_Device.m_Branding2.GetText("XSIPORT", "")
                ' Branding can override the selected EWS and XSI hosts per domain through
                ' "EWS-<domain>" and "XSI-<domain>" keys, falling back to the combo box values.
                m_Config.Value("Ip") = m_Device.m_Branding2.GetText("EWS-" & sDomain, m_Config.Value("Ip"))
                m_Config.Value("Xsi") = m_Device.m_Branding2.GetText("XSI-" & sDomain, m_Config.Value("Xsi"))
' Two fixed domain suffixes force a fixed EWS host. A "LAB:" prefix instead takes the lab hosts
' from branding, is stripped from User, and sets Lab, so that SetValues puts the prefix back into
' the text box.
L2:             If UCase(Strings.Right(m_Config.Value("User"), 17)) = "VMLAB.VELTEREN.NL" Then
                    m_Config.Value("Ip") = "apps.vmlab.velteren.nl"
                ElseIf UCase(Strings.Right(m_Config.Value("User"), 15)) = "LAB.VELTEREN.NL" Then
                    m_Config.Value("Ip") = "prov.lab.velteren.nl"
                ElseIf UCase(Strings.Left(m_Config.Value("User"), 4)) = "LAB:" Then
                    m_Config.Value("Ip") = m_Device.m_Branding2.GetText("LAB-EWS", m_Config.Value("Ip"))
                    m_Config.Value("Xsi") = m_Device.m_Branding2.GetText("LAB-XSI", m_Config.Value("Xsi"))
                    m_Config.Value("User") = Mid(m_Config.Value("User"), 5)
                    m_Config.Value("Lab") = "1"
                End If
            End If
L3:         If locCountry.SelectedItem IsNot Nothing Then
' Keeps only the first word of the shown text, which is the country code from
' clsLocation.ToString: "1 - Name" gives InStr 2 and Mid length 1, so "1".
L4:             m_Config.Value("LocationCountry", True) = Mid(locCountry.Text, 1, InStr(locCountry.Text & " ", " ") - 1)
                ' The three cached fields are written to the packet further down; they keep their
                ' earlier values when no country is selected.
                m_CountryId = locCountry.SelectedItem.Id
                m_IntAccess = locCountry.SelectedItem.InternationalAccess
                m_StdAccess = locCountry.SelectedItem.StdAccess
            ElseIf Len(m_Device.m_Branding2.GetText("Country", "")) > 0 Then
L5:             m_Config.Value("LocationCountry") = m_Device.m_Branding2.GetText("Country", "")
            End If
        End If
        m_Config.Value("Equipment") = equipment
L11:    If locArea.SelectedItem IsNot Nothing Then
            m_Config.Value("LocationAreaId", True) = locArea.SelectedItem.Id
            m_Config.Value("LocationArea", True) = Mid(locArea.Text, 1, InStr(locArea.Text & " ", " ") - 1)
        End If
' Location is written even when no area is selected, taking the first word of whatever text the
' area box shows.
L12:    m_Config.Value("Location", True) = Mid(locArea.Text, 1, InStr(locArea.Text & " ", " ") - 1)
L16:    m_Config.Value("LocationCountryId") = m_CountryId
        m_Config.Value("InternationalAccess") = m_IntAccess
        m_Config.Value("StdAccess") = m_StdAccess
        m_Config.Value("Softphone") = IIf(chkSoftphone.Checked, "1", "0")
        If chkSoftphone.Checked Then
            m_Config.Value("ShortName") = "devSip.Device"
        End If
        Exit Function
DealError:
        DealError(Err.Description & " @ devEquipment.ConfigControl_GetValues")
        Resume Next
    End Function

    Dim m_IntAccess As String = ""
    Dim m_StdAccess As String = ""
    Dim m_CountryId As Integer = 0
    Public Sub SetValues(_Config As dbPacket)
        On Error GoTo DealError
' Translation runs first so that labels set below are not overwritten by it.
L0:     If m_Translate IsNot Nothing Then m_Translate.TranslateComponent(Me)
        PLabel.Text = m_Device.QT("&Password:", True, "", "")
        m_Config = _Config
        If m_Config Is Nothing Then m_Config = New dbPacket
' Suppresses txtPassword_TextChanged while the boxes are filled from stored values.
L10:    bIgnoreChange = True
        txtPassword.Text = DecodeText(m_Config.Value("Password"))
' Restores the "LAB:" prefix that GetValues strips when it sets Lab.
L11:    txtDevice.Text = IIf(IsTrue(m_Config.Value("Lab")), "LAB:", "") & m_Config.Value("User")
L12:    chkSoftphone.Checked = IsTrue(m_Config.Value("Softphone"))
        ' The softphone option is offered only when the command line contains "-sip", matched
        ' without regard to case; otherwise it is hidden and cleared.
        If InStr(Command, "-sip", CompareMethod.Text) = 0 Then
            chkSoftphone.Visible = False
            chkSoftphone.Checked = False
        End If
        bIgnoreChange = False
L13:
        Dim ews As String = m_Device.m_Branding2.GetText("EWS", "")
        Dim ewsa() As String = ews.Split(";")
        Dim xsi As String = m_Device.m_Branding2.GetText("XSI", "")
        Dim xsia() As String = xsi.Split(";")
        cmbServer.Items.Clear()

        ' EWS and XSI lists are paired by position, and any extra entries in the longer list are
        ' dropped: "a;b;c" with "x;y" gives two servers.
        For i As Integer = 1 To Math.Min(ewsa.Length, xsia.Length)

            Dim c1 As New dbPacket
            c1.ToStringName = "Name"
            c1.Value("EWS") = ewsa(i - 1)
            c1.Value("XSI") = xsia(i - 1)
            c1.Value("Id") = ewsa(i - 1)
            ' An entry of the form "name=value" is shown by its translated name. The stored EWS
            ' and Id values keep the whole entry.
            If InStr(ewsa(i - 1), "=") > 0 Then
                c1.Value("Name") = QT(Strings.Left(ewsa(i - 1), InStr(ewsa(i - 1) & "=", "=") - 1), False, "", "")
            Else
                c1.Value("Name") = ewsa(i - 1)
            End If
            cmbServer.Items.Add(c1)
        Next
        SetComboId(cmbServer, m_Config.Value("IP", ""))
        ' Falls back to the first server; with an empty list Math.Min(0, -1) gives -1, leaving
        ' nothing selected.
        If cmbServer.SelectedIndex = -1 Then cmbServer.SelectedIndex = Math.Min(0, cmbServer.Items.Count - 1)
        pnlServer.Visible = cmbServer.Items.Count > 1
        cmbDirectoryMode.Items.Clear()
        Dim config As dbPacket
        config = New dbPacket("Mode", "Id=Group")
        config.Value("Name") = QT("Group", False, "", "")
        config.ToStringName = "Name"
        cmbDirectoryMode.Items.Add(config)

        config = New dbPacket("Mode", "Id=Enterprise")
        config.Value("Name") = QT("Enterprise", False, "", "")
        config.ToStringName = "Name"
        cmbDirectoryMode.Items.Add(config)

        config = New dbPacket("Mode", "Id=Auto")
        config.Value("Name") = QT("Auto detect", False, "", "")
        config.ToStringName = "Name"
        cmbDirectoryMode.Items.Add(config)

        Dim mode As String = m_Device.m_Branding2.GetText("DirectoryMode", "")
        ' Command-line switches override the branding mode, and a later check wins, so
        ' "-DirMode=Auto" beats the other two.
        If InStr(Command, "-DirMode=Group", CompareMethod.Text) Then
            mode = "GROUP"
        End If
        If InStr(Command, "-DirMode=Enterprise", CompareMethod.Text) Then
            mode = "ENTERPRISE"
        End If
        If InStr(Command, "-DirMode=Auto", CompareMethod.Text) Then
            mode = "AUTO"
        End If

        ' A forced mode hides the choice and selects it, adding an item named after the mode when
        ' it is not one of the three built-in ones. The softphone box moves up into the hidden
        ' combo box's place.
        If Len(mode) > 0 Then
            cmbDirectoryMode.Visible = False
            lDirectoryMode.Visible = False
            SetComboId(cmbDirectoryMode, mode)
            If cmbDirectoryMode.SelectedIndex = -1 Then
                config = New dbPacket("Mode", "Id=" & mode)
                config.Value("Name") = mode
                config.ToStringName = "Name"
                cmbDirectoryMode.Items.Add(config)
                SetComboId(cmbDirectoryMode, mode)
            End If
            chkSoftphone.Top = cmbDirectoryMode.Top
        Else
L14:        SetComboId(cmbDirectoryMode, m_Config.Value("DirectoryMode", "Group"))
        End If
L15:    Dim equipment As String = UCase(m_Config.Value("Equipment"))
        m_Config.Value("Password", True) = EncodeText(Trim(txtPassword.Text))
        Select Case equipment
            Case "EQUBROADSOFT", "EQUBROADSOFT2", "EQUBROADSOFT3"
' Values found in gAdUser lock the fields; the password box then holds only a "*" placeholder.
L18:            If gAdUser.hasValue("Settings\Machine.Devices.MainDevice.User") Then
                    txtDevice.Enabled = False
                    txtDevice.Text = gAdUser.Value("Settings\Machine.Devices.MainDevice.User")
                End If
                If gAdUser.hasValue("Settings\Machine.Devices.MainDevice.Password") Then
                    txtPassword.Enabled = False
                    txtPassword.Text = "*"
                End If
        End Select
        ' A session-only packet shrinks the control to the basic panel. Branding DeviceLocation
        ' hides the location panel unless "-configurelocation" is on the command line.
        If IsTrue(m_Config.Value("SessionOnly")) Then
            Me.Height = pnlBasic.Bottom
        ElseIf IsTrue(m_Device.m_Branding2.GetText("DeviceLocation", "0")) And InStr(Command, "-configurelocation", CompareMethod.Text) = 0 Then
            pnlLocation.Visible = False
        Else
L19:        InitLocation()
L20:        Dim c As String
            If Len(m_Device.m_Branding2.GetText("Country", "")) > 0 Then
                c = m_Device.m_Branding2.GetText("Country", "")
                ' Branding country "1" selects by id; any other value selects by the text of its
                ' first comma-separated code.
                If c = "1" Then
                    SetComboId(locCountry, 221)
                Else
                    SetComboText(locCountry, Strings.Left(c, InStr(c & ",", ",") - 1))
                End If
                locCountry.Enabled = False
            Else
                c = m_Config.Value("LocationCountryId")
                If Len(c) > 0 Then SetComboId(locCountry, c)
                ' With no stored country or no match, a fixed entry is selected by its text.
                If locCountry.SelectedIndex = -1 Then SetComboText(locCountry, "1 - United States")
            End If
L21:        c = m_Config.Value("LocationAreaId")
            If Len(c) Then SetComboId(locArea, c)
        End If
        ' Applies the registry licence mode to the parent form's combo box; the argument is not
        ' used.
        SetValuesLic(Nothing)
        Exit Sub
DealError:
        DealError(Err.Description & " @ devEquipment.ConfigControl_SetValues")
        Resume Next
    End Sub

    Class clsLocation
        ''' <summary>
        ''' Text shown by the country and area combo boxes. Code "44" with Name "X" gives "44 - X";
        ''' an empty code shows the name alone.
        ''' </summary>
        Public Overrides Function ToString() As String
L0:         Return Code & IIf(Len(Code) > 0, " - ", "") & Name
        End Function
        Public Id As Integer
        Public Code As String
        Public Name As String
        ''' <summary>
        ''' The national trunk prefix taken from StdAccess. It is left empty when StdAccess is "1"
        ''' and is put in front of each area code.
        ''' </summary>
        Public Prefix As String
        Public InternationalAccess As String
        Public StdAccess As String
    End Class
    Dim gLocPath As String
    ''' <summary>
    ''' Shared connection opened by InitLocation and queried again on every country change, so it
    ''' must stay open after InitLocation returns.
    ''' </summary>
    Dim gLocConn As New SqliteConnection

    Sub InitLocation_old()
        On Error GoTo DealError
L1:
        gLocPath = My.Application.Info.DirectoryPath & "\"
        gLocConn = New SqliteConnection
        If Environment.Is64BitProcess Then
            gLocConn.ConnectionString = "Data Source=" & gLocPath & "Areas.lib" & ";FailIfMissing=True"
        Else
            gLocConn.ConnectionString = "Data Source=" & gLocPath & "Areas.lib" & ";FailIfMissing=True"
        End If
        gLocConn.Open()
        Dim cmd As SqliteCommand
        Dim c As clsLocation
        Dim i As Integer
L2:
        Dim dr As SqliteDataReader

        Dim sCountryCodes As String = m_Device.m_Branding2.GetText("Country", "1")
        Dim sWhere As String = ""
        ' Builds one placeholder per code and then trims the trailing " or ": "1,44" gives "Code=?
        ' or Code=?".
        For Each sCode As String In sCountryCodes.Split(",")
            sWhere = sWhere & "Code=? or "
        Next
        cmd = New SqliteCommand("SELECT * FROM Country where " & Strings.Left(sWhere, Len(sWhere) - 4), gLocConn)
        For Each sCode As String In sCountryCodes.Split(",")
            ' Parameters are added unnamed and in order, matching the "?" placeholders by
            ' position.
            cmd.Parameters.AddWithValue(Nothing, sCode)
        Next
        dr = cmd.ExecuteReader
        Dim oCountry As New clsLocation
        If Not dr Is Nothing Then
            ' With several matching countries, the last row read wins for both oCountry and the
            ' cached access fields.
            While dr.Read
L3:             oCountry.Id = dr("Id")
                oCountry.Name = QT("Location:" & dr("Name"), False, "", "")
                oCountry.Code = dr("Code") & ""
                oCountry.Prefix = IIf(dr("StdAccess") & "" <> "1", dr("StdAccess") & "", "")
                m_CountryId = dr("Id")
                m_IntAccess = dr("InternationalAccess")
                m_StdAccess = dr("StdAccess")
            End While
            dr.Close()
        End If
        cmd = New SqliteCommand("SELECT Area.* FROM Area inner join Country on Area.CountryId=Country.Id where Country.Id=" & oCountry.Id & " and not NonGeographic order by Area.Name", gLocConn)
        dr = cmd.ExecuteReader
        If dr Is Nothing Then
            Exit Sub
        End If
        locArea.Enabled = False
        Dim tLocation As String = locArea.Text
        locArea.Text = "..."
        locArea.Text = m_Device.QT("Please wait", False, "", "") & "..."
        locArea.Items.Clear()

        While dr.Read
            c = New clsLocation
            c.Id = dr("Id")
            ' Strips the country code from the front of the area code and adds the trunk prefix:
            ' country "31" with prefix "0" turns area "3120" into "020".
            c.Code = oCountry.Prefix & Mid(dr("Code"), Len(oCountry.Code) + 1)
            c.Name = QT("Location:" & dr("Name"), False, "", "")
            locArea.Items.Add(c)
            i = i + 1
            ' Every tenth row lets the message loop run so the form stays responsive, and checks
            ' m_Quit to stop early.
            If (i Mod 10) = 0 Then
                If m_Quit Then Exit While
                Application.DoEvents()
            End If
        End While
        dr.Close()
        locArea.Enabled = True
        locArea.Text = tLocation
        Exit Sub
DealError:
        DealError(Err.Description & "  @  InitLocation")
        Resume Next
    End Sub
    Dim bIgnoreChange As Boolean = False

    Private Sub locCountry_SelectedValueChanged(sender As Object, e As EventArgs) Handles locCountry.SelectedValueChanged
        On Error GoTo DealError
' Deferred with BeginInvoke so the area reload runs after the current selection change has
' finished, not inside the event.
L0:     Me.BeginInvoke(New Delegate_locCountry_SelectedValueChanged2(AddressOf locCountry_SelectedValueChanged2))
        Exit Sub
DealError:
        DealError(Err.Description & "  @  locCountry_SelectedValueChanged")
        Resume Next
    End Sub
    Delegate Sub Delegate_locCountry_SelectedValueChanged2()
    Sub locCountry_SelectedValueChanged2()
        On Error GoTo DealError
L1:     Dim oCountry As New clsLocation
        oCountry = locCountry.SelectedItem
        Dim cmd As New SqliteCommand("SELECT Area.* FROM Area inner join Country on Area.CountryId=Country.Id where Country.Id=" & oCountry.Id & " and not NonGeographic order by Area.Name", gLocConn)
        Dim dr As SqliteDataReader = cmd.ExecuteReader
        If dr Is Nothing Then
            Exit Sub
        End If
        ' Both combo boxes are disabled while rows load, because DoEvents below lets the user act
        ' mid-load.
        locArea.Enabled = False
        locCountry.Enabled = False
        Dim tLocation As String = locArea.Text
        locArea.Text = "..."
        locArea.Text = m_Device.QT("Please wait", False, "", "") & "..."
        locArea.Items.Clear()
        Dim oArea As clsLocation
        Dim i As Integer
L2:     While dr.Read
            oArea = New clsLocation
            oArea.Id = dr("Id")
            oArea.Code = oCountry.Prefix & Mid(dr("Code"), Len(oCountry.Code) + 1)
            oArea.Name = QT("Location:" & dr("Name"), False, "", "")
            locArea.Items.Add(oArea)
            i = i + 1
            If (i Mod 10) = 0 Then
                Application.DoEvents()
            End If
        End While
        dr.Close()
        locCountry.Enabled = True
        locArea.Enabled = True
        Dim sAreaId As String
        sAreaId = m_Config.Value("LocationAreaId")
        ' Selection order: the stored area id, then the text shown before the reload, then the
        ' first item.
        If Len(sAreaId) > 0 Then SetComboId(locArea, sAreaId)
        If locArea.SelectedItem Is Nothing Then locArea.Text = tLocation
        If locArea.Items.Count > 0 AndAlso locArea.SelectedIndex = -1 Then
            locArea.SelectedIndex = 0
        End If
        ' The area box and its label are shown only when there is a real choice of more than one
        ' area.
        locArea.Visible = locArea.Items.Count > 1
        lLocArea.Visible = locArea.Items.Count > 1
        Exit Sub
DealError:
        DealError(Err.Description & "  @  locCountry_SelectedValueChanged2")
        Resume Next
    End Sub
    Sub InitLocation()
        On Error GoTo DealError
L1:
        gLocPath = My.Application.Info.DirectoryPath & "\"
        gLocConn = New SqliteConnection
        If Environment.Is64BitProcess Then
            gLocConn.ConnectionString = "Data Source=" & gLocPath & "Areas.lib" & ";FailIfMissing=True"
        Else
            gLocConn.ConnectionString = "Data Source=" & gLocPath & "Areas.lib" & ";FailIfMissing=True"
        End If
        gLocConn.Open()
        Dim cmd As SqliteCommand
        Dim dr As SqliteDataReader
        Dim oCountry As clsLocation
        Dim sCountryCodes As String = m_Device.m_Branding2.GetText("Country", "1")
        Dim sWhere As String = ""
        For Each sCode As String In sCountryCodes.Split(",")
            sWhere = sWhere & "Code=? or "
        Next
        ' A single configured code turns the country box into a drop-down list without free
        ' typing.
        If InStr(sCountryCodes, ",") = 0 Then
            locCountry.DropDownStyle = ComboBoxStyle.DropDownList
        End If
L3:     cmd = New SqliteCommand("SELECT * FROM Country where " & Strings.Left(sWhere, Len(sWhere) - 4) & " order by name", gLocConn)
        For Each sCode As String In sCountryCodes.Split(",")
            cmd.Parameters.AddWithValue(Nothing, sCode)
        Next
        dr = cmd.ExecuteReader
        If Not dr Is Nothing Then
            While dr.Read
                oCountry = New clsLocation
L4:             oCountry.Id = dr("Id")
                oCountry.Name = dr("Name") & ""
                oCountry.Code = dr("Code") & ""
                oCountry.Prefix = IIf(dr("StdAccess") & "" <> "1", dr("StdAccess") & "", "")
                locCountry.Items.Add(oCountry)
            End While
            dr.Close()
        End If
' Val turns a missing id into 0, so the branding codes decide instead: "1" selects id 221,
' otherwise the text of the first code is used.
L5:     If Val(m_Config.Value("LocationCountryId")) > 0 Then
            SetComboId(locCountry, Val(m_Config.Value("LocationCountryId")))
        ElseIf sCountryCodes = "1" Then
            SetComboId(locCountry, "221")
        Else
            SetComboText(locCountry, Strings.Left(sCountryCodes, InStr(sCountryCodes & ",", ",") - 1))
        End If
        Exit Sub
DealError:
        DealError(Err.Description & "  @  InitLocation")
        Resume Next
    End Sub

    Private Sub txtPassword_TextChanged(sender As Object, e As EventArgs) Handles txtPassword.TextChanged, txtDevice.TextChanged
        On Error GoTo DealError
        If bIgnoreChange Then Exit Sub
' Both boxes share this handler; any difference from the stored user or password writes
' PasswordFail "0" under the per-user UC registry key.
L0:     If txtPassword.Text = DecodeText(Trim(m_Config.Value("Password"))) And txtDevice.Text = m_Config.Value("User") Then
        Else
            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\UC", "PasswordFail", "0")
        End If
        Exit Sub
DealError:
        DealError(Err.Description & "  @  txtPassword_TextChanged")
        Resume Next
    End Sub

    Private Sub pnlLocation_Paint(sender As Object, e As System.Windows.Forms.PaintEventArgs) Handles pnlLocation.Paint

    End Sub

    Public Sub SetValuesLic(res As dbResult)
        On Error GoTo DealError
L1:
        ' The licence mode comes from a per-user registry value; empty means the user may choose.
        Dim _Mode As String = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\Classes\Evtavan", "Mode", "")
L5:     Dim cmbMode As ComboBox
        ' The parent form is reached late-bound. A parent without cmbmode raises an error that is
        ' ignored here, leaving cmbMode as Nothing.
        On Error Resume Next
L6:     cmbMode = CObj(Me.ParentForm).cmbmode
        On Error GoTo DealError
        If cmbMode IsNot Nothing Then
L7:         If Len(_Mode) > 0 Then
                SetComboId(cmbMode, _Mode)
                ' A mode not in the list is added under its "License-<mode>" branding text, or
                ' under the raw mode, and then selected.
                If cmbMode.SelectedIndex = -1 Then
                    Dim config As New dbPacket
                    config.Value("Name") = m_Device.m_Branding2.GetText("License-" & _Mode, _Mode)
                    config.Value("Id") = _Mode
                    config.ToStringName = "Name"
                    cmbMode.Items.Add(config)
                    SetComboId(cmbMode, _Mode)
                End If
                cmbMode.Enabled = False
            Else
                cmbMode.Enabled = True
            End If
        End If
        Exit Sub
DealError:
        DealError(Err.Description & "  @  SetValuesLic")
        Resume Next
    End Sub

    Private Sub chkSoftphone_CheckedChanged(sender As Object, e As EventArgs) Handles chkSoftphone.CheckedChanged
        On Error GoTo DealError
L1:
        ' The parent form is called late-bound to show or hide audio settings; setting Checked in
        ' SetValues raises this too.
        CObj(Me.ParentForm).ShowAudio(chkSoftphone.Checked)
        Exit Sub
DealError:
        DealError(Err.Description & "  @  chkSoftphone_CheckedChanged")
        Resume Next
    End Sub
End Class
