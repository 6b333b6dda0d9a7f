Imports UCClient
Imports UCClient.Common
Imports UCClient.UCDatabase
Imports UCClient.dbPacket
Imports UCClient.Equipment
Imports UCClient.Interfaces

''' <summary>
''' SetValues fills the controls from a configuration packet, branding and command-line switches,
''' and GetValues writes them back into that same packet. The licence, TAPI and location parts fill
''' their combos as the user works.
''' </summary>
Public Class ConfigControl
    Private m_SiteId As String = GetGuid(False)
    Public m_Device As Device = Nothing

    ''' <summary>
    ''' Replaced by the packet passed to SetValues. GetValues writes into that same object and
    ''' returns it.
    ''' </summary>
    Private m_Config As dbPacket = New dbPacket()
    Dim gLocPath As String
    ''' <summary>
    ''' InitLocation replaces and opens this connection, and locCountry_SelectedValueChanged2
    ''' queries areas through it.
    ''' </summary>
    Dim gLocConn As New Mono.Data.Sqlite.SqliteConnection
    ''' <summary>
    ''' SetTapiDevice creates this on a thread-pool thread, and tapConfigure_Click uses it later.
    ''' </summary>
    Dim m_Equipment As IEquipment = Nothing

    ''' <summary>
    ''' Lets SetTapiDevice, which runs on a thread-pool thread, pass its result to SetTapiDeviceUI
    ''' on the control's thread through BeginInvoke.
    ''' </summary>
    Public Delegate Sub Delegate_SetTapiDeviceUI(ByVal res As dbResult)

    Public Function GetValues() As dbPacket
        On Error GoTo errHandler

        ' The selected method's Id decides which fields are stored. It is also written as
        ' Equipment, so Method and Equipment match after every save.
        Dim scMethod As String = cmbMethod.SelectedItem.Id
        Dim sEquipment As String = scMethod

        With m_Config
            m_Config.Value("IP", True) = Trim(txtServer.Text)
            ' XSI is dropped on every save. The password is stored encoded, and SetValues decodes
            ' it again.
            m_Config.Remove("XSI")
            m_Config.Value("Password", True) = EncodeText(Trim(txtPassword.Text))

            Select Case scMethod
                ' These methods store the field's text as User and clear Device. The paired
                ' settings come from the second branding.
                Case "EQUBROADSOFT", "EQUBROADSOFT2", "EQUBROADSOFT3", "EQUNECACD"
                    m_Config.Value("User", True) = Trim(txtDevice.Text)
                    m_Config.Value("Device", True) = ""

                    m_Config.Value("PairedDevice") = m_Device.m_Branding2.GetText("PairedDevice", "")
                    m_Config.Value("PairedEnabled") = m_Device.m_Branding2.GetText("PairedEnabled", "0")

                Case "EQUBROADSOFT2T"
                    m_Config.Value("User", True) = Trim(txtDevice.Text)
                    m_Config.Value("Device", True) = ""

                    m_Config.Value("PairedDevice") = m_Device.m_Branding2.GetText("PairedDevice", "")
                    m_Config.Value("PairedEnabled") = m_Device.m_Branding2.GetText("PairedEnabled", "0")

                ' User keeps the full text, and Device takes the part before the first @; for
                ' example, 201@abc gives 201. Text without @ is used whole.
                Case "EQUGENBAND", "EQUNUVIA"
                    txtDevice.Text = Trim(txtDevice.Text)

                    m_Config.Value("User", True) = txtDevice.Text
                    m_Config.Value("Device", True) = Strings.Left(txtDevice.Text, InStr(txtDevice.Text & "@", "@") - 1)

                Case "EQUTAPI"
                    ' TAPI values are stored only after SetTapiDeviceUI has filled and enabled the
                    ' device list and an entry is chosen. Otherwise the previous values remain.
                    If tapDevice.Enabled AndAlso tapDevice.SelectedItem IsNot Nothing Then
                        m_Config.Value("Device", True) = tapDevice.SelectedItem("ShortName")
                        m_Config.Value("LineIndex", True) = tapDevice.SelectedItem("LineIndex")
                        m_Config.Value("DeviceName", True) = tapDevice.SelectedItem.Id
                    End If

                ' DEVBTBC stores only the ShortName here. A checked softphone below replaces it.
                Case "DEVBTBC"
                    m_Config.Value("ShortName") = "devBTBC.Device"

                Case Else
                    m_Config.Value("Device", True) = Trim(txtDevice.Text)
            End Select


            m_Config.Value("Method") = scMethod
            m_Config.Value("Equipment") = sEquipment

            ' The country text comes from clsLocation.ToString as "Code - Name", so its first word
            ' is the code; for example, "44 - United Kingdom" stores 44. The access values come
            ' from the selected item itself.
            If locCountry.SelectedItem IsNot Nothing Then
                m_Config.Value("LocationCountryId", True) = locCountry.SelectedItem.Id
                m_Config.Value("LocationCountry", True) = Mid(locCountry.Text, 1, InStr(locCountry.Text & " ", " ") - 1)
                m_Config.Value("InternationalAccess", True) = DirectCast(locCountry.SelectedItem, clsLocation).InternationalAccess
                m_Config.Value("StdAccess", True) = DirectCast(locCountry.SelectedItem, clsLocation).StdAccess
            End If

            If cmbDirectoryMode.SelectedItem IsNot Nothing Then
                m_Config.Value("DirectoryMode", True) = cmbDirectoryMode.SelectedItem.Id
            End If


            If locArea.SelectedItem IsNot Nothing Then
                m_Config.Value("LocationAreaId", True) = locArea.SelectedItem.Id
                m_Config.Value("LocationArea", True) = Mid(locArea.Text, 1, InStr(locArea.Text & " ", " ") - 1)
            End If

            ' Location is taken from the area text even when no area is selected, so whatever text
            ' the combo shows is stored.
            m_Config.Value("Location", True) = Mid(locArea.Text, 1, InStr(locArea.Text & " ", " ") - 1)

            ' The parent form's cmbmode is reached by late binding. A parent without it raises an
            ' error that is skipped, leaving cmb Nothing and LicenseRequired unchanged.
            On Error Resume Next
            Dim cmb As ComboBox = CObj(Me.ParentForm).cmbmode
            On Error GoTo errHandler
            If cmb IsNot Nothing AndAlso cmb.SelectedItem IsNot Nothing Then
                m_Config.Value("LicenseRequired") = cmb.SelectedItem.Id
            End If

            m_Config.Value("Softphone") = IIf(chkSoftphone.Checked, "1", "0")
            If chkSoftphone.Checked Then
                m_Config.Value("ShortName") = "devSip.Device"
            End If

        End With

        Return m_Config

' Errors are logged and execution resumes after the failing statement, so one failing control does
' not stop the rest of the packet from being written.
errHandler:
        DealError(Err.Description & " @ devEquipment.ConfigControl_GetValues")
        Resume Next
    End Function


    Public Sub SetValues(ByVal _Config As dbPacket)
        On Error GoTo errHandler

        If m_Translate IsNot Nothing Then m_Translate.TranslateComponent(Me)
        PLabel.Text = m_Device.QT("&Password:", True, "", "")
        ' The given packet is kept by reference and edited in place; Nothing starts an empty
        ' packet instead.
        m_Config = _Config
        If m_Config Is Nothing Then m_Config = New dbPacket()

        ' An EWS address in the branding wins over an XSI address, and either one locks the server
        ' field. XsiPort is overwritten from the branding even when empty.
        If m_Device.m_Branding2 IsNot Nothing Then
            If Len(m_Device.m_Branding2.GetText("EWS", "")) > 0 Then
                m_Config.Value("Ip") = m_Device.m_Branding2.GetText("EWS", "")
                txtServer.Enabled = False
            ElseIf Len(m_Device.m_Branding2.GetText("XSI", "")) > 0 Then
                m_Config.Value("IP") = m_Device.m_Branding2.GetText("XSI", "")
                txtServer.Enabled = False
            End If
            m_Config.Value("XsiPort") = m_Device.m_Branding2.GetText("XSIPORT", "")
        End If

        chkSoftphone.Checked = IsTrue(m_Config.Value("Softphone"))

        ' The softphone option is hidden and cleared unless -sip is on the command line.
        If InStr(Command(), "-sip", CompareMethod.Text) = 0 Then
            chkSoftphone.Visible = False
            chkSoftphone.Checked = False
        End If

        ' Stops txtPassword_TextChanged from treating the loading of the fields as an edit. It is
        ' cleared again once the method combo is filled.
        bIgnoreChange = True
        txtServer.Text = m_Config.Value("IP")
        txtDevice.Text = m_Config.Value("Device")
        txtPassword.Text = DecodeText(Trim(m_Config.Value("Password")))
        pnlHosted.Visible = True : pnlTapi.Visible = False

        Dim sEquipment As String = m_Config.Value("Equipment", "")

        ' With no Equipment listed, the default set of methods is offered.
        If Len(sEquipment) = 0 Then sEquipment = "EQUBROADSOFT,EQUBROADSOFT2,EQUBROADSOFT2T,EQUBROADSOFT3,DEVBTBC"

        ' Each listed method becomes an entry whose Id is the uppercase name and whose display
        ' text is translated. Unknown names are skipped, and EQUBROADSOFT and DEVBTBC are left out
        ' when Operator is true.
        For Each s As String In sEquipment.Split(",")
            Dim Name As String

            Select Case UCase(s)
                Case "EQUBROADSOFT"
                    Name = "OCI protocol"
                    If IsTrue(m_Config.Value("Operator")) Then Continue For
                Case "EQUBROADSOFT2" : Name = "CTI protocol"
                Case "EQUBROADSOFT2T" : Name = "CTI-TLS protocol"
                Case "EQUBROADSOFT3" : Name = "HTTP(S) protocol"
                Case "EQUGENBAND" : Name = "uaCSTA protocol"
                Case "EQUNUVIA" : Name = "SPiDR API"
                Case "DEVBTBC"
                    Name = "UC One"
                    If IsTrue(m_Config.Value("Operator")) Then Continue For
                Case Else
                    Continue For
            End Select

            Dim packet As New dbPacket
            packet.ToStringName = "Name"
            packet.Value("Id") = UCase(s)
            packet.Value("Name") = QT(Name, False, "", "")
            cmbMethod.Items.Add(packet)

        Next

        If cmbMethod.Items.Count = 0 Then
            lMethod.Visible = False : cmbMethod.Visible = False

        Else
            ' The saved Method is selected, falling back to Equipment when Method is empty.
            SetComboId(cmbMethod, UCase(m_Config.Value("Method", m_Config.Value("Equipment"))))

            ' A saved method that is not in the list is added under its own name and selected, so
            ' a save keeps it. With no saved method, the first entry is used.
            If cmbMethod.SelectedIndex = -1 Then
                If Len(m_Config.Value("Method")) > 0 Then
                    Dim packet As New dbPacket

                    packet.ToStringName = "Name"
                    packet.Value("Id") = UCase(m_Config.Value("Method"))
                    packet.Value("Name") = m_Config.Value("Method")

                    cmbMethod.Items.Add(packet)
                    cmbMethod.SelectedIndex = cmbMethod.Items.Count - 1

                Else
                    cmbMethod.SelectedIndex = 0

                End If
            End If
            ' Both statements after Then belong to the If, so a single method is selected and
            ' locked.
            If cmbMethod.Items.Count = 1 Then cmbMethod.SelectedIndex = 0 : cmbMethod.Enabled = False
        End If

        bIgnoreChange = False


        Dim oPacket As New dbPacket

        cmbDirectoryMode.Items.Clear()

        ' The three directory modes have the fixed Ids Group, Enterprise and Auto, with translated
        ' names.
        oPacket = New dbPacket("Mode", "Id=Group")
        oPacket.Value("Name") = QT("Group", False, "", "")
        oPacket.ToStringName = "Name"
        cmbDirectoryMode.Items.Add(oPacket)

        oPacket = New dbPacket("Mode", "Id=Enterprise")
        oPacket.Value("Name") = QT("Enterprise", False, "", "")
        oPacket.ToStringName = "Name"
        cmbDirectoryMode.Items.Add(oPacket)

        oPacket = New dbPacket("Mode", "Id=Auto")
        oPacket.Value("Name") = QT("Auto detect", False, "", "")
        oPacket.ToStringName = "Name"
        cmbDirectoryMode.Items.Add(oPacket)


        Dim DirectoryMode As String = m_Device.m_Branding2.GetText("DirectoryMode", "")

        ' Command-line switches override the branding value. They are checked in order, so Auto
        ' wins when several are present.
        If InStr(Command(), "-DirMode=Group", CompareMethod.Text) <> 0 Then DirectoryMode = "GROUP"
        If InStr(Command(), "-DirMode=Enterprise", CompareMethod.Text) <> 0 Then DirectoryMode = "ENTERPRISE"
        If InStr(Command(), "-DirMode=Auto", CompareMethod.Text) <> 0 Then DirectoryMode = "AUTO"


        ' A fixed mode, or the EQUGENBAND method, selects that mode and hides the combo. Otherwise
        ' the saved mode is shown, Group by default.
        If (Len(DirectoryMode)) > 0 Or cmbMethod.SelectedItem.id = "EQUGENBAND" Then
            SetComboId(cmbDirectoryMode, DirectoryMode)
            cmbDirectoryMode.Visible = False : lDirectoryMode.Visible = False

        Else
            SetComboId(cmbDirectoryMode, m_Config.Value("DirectoryMode", "Group"))

        End If


        ' SessionOnly shrinks the control to 220 pixels and skips the location setup.
        If IsTrue(m_Config.Value("SessionOnly")) Then
            Me.Height = 220
        Else
            ' The location panel is hidden when the branding sets DeviceLocation, unless
            ' -configurelocation is given. Otherwise countries are loaded from the areas database.
            If IsTrue(m_Device.m_Branding2.GetText("DeviceLocation", "0")) And InStr(Command(), "-configurelocation", CompareMethod.Text) = 0 Then
                pnlLocation.Visible = False
            Else
                InitLocation()

                Dim s As String


                ' A branded country locks the combo. The value "1" selects id 221, and any other
                ' value is matched by its text up to the first comma.
                If Len(m_Device.m_Branding2.GetText("Country", "")) > 0 Then
                    s = m_Device.m_Branding2.GetText("Country", "")
                    If s = "1" Then
                        SetComboId(locCountry, 221)
                    Else
                        SetComboText(locCountry, Strings.Left(s, InStr(s & ",", ",") - 1))
                    End If

                    locCountry.Enabled = False

                Else
                    ' Without branding, the saved country id is used, or the United States entry
                    ' when nothing matches. That entry text follows clsLocation's "Code - Name"
                    ' format.
                    s = m_Config.Value("LocationCountryId")
                    If Len(s) > 0 Then SetComboId(locCountry, s)
                    If locCountry.SelectedIndex = -1 Then SetComboText(locCountry, "1 - United States")

                End If

                ' The saved area is applied here. Selecting a country also reloads the areas in
                ' locCountry_SelectedValueChanged2, which applies LocationAreaId again.
                s = m_Config.Value("LocationAreaId")
                If Len(s) > 0 Then SetComboId(locArea, s)
            End If
        End If


        Dim sKey As String = m_Device.RegistryKey()

        ' If this device's key has no Serial, Serial and Data are copied from the shared key into
        ' it and blanked there, so later calls find nothing left to move.
        Dim sSerial As String = My.Computer.Registry.GetValue(sKey, "Serial", "")
        If Len(sSerial) = 0 Then
            sSerial = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\UnifiedCommunications", "Serial", "")
            My.Computer.Registry.SetValue(sKey, "Serial", sSerial)
            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\UnifiedCommunications", "Serial", "")

            Dim v As Object = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\UnifiedCommunications", "Data", "")
            My.Computer.Registry.SetValue(sKey, "Data", v)
            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\UnifiedCommunications", "Data", "")
        End If

        ' An 8-character serial counts as registered, so the button offers release. The Tag drives
        ' lic_TextChanged and licSetRelease_Click, and setting licSerial.Text fires
        ' lic_TextChanged.
        licSetRelease.Tag = IIf(Len(sSerial) = 8, "RELEASE", "REGISTER")
        licSerial.Text = sSerial
        ' Fills the licence combo from the stored data, with no service result to apply.
        SetValuesLic(Nothing)

        Exit Sub

errHandler:
        DealError(Err.Description & " @ devEquipment.ConfigControl_SetValues")
        Resume Next
    End Sub

    Public Sub SetValuesLic(ByVal res As dbResult)
        On Error GoTo errHandler

        ' res is a ServiceCheck result after registration, and its values preset the add-in
        ' include, method, server, user and password. Method short names map to combo ids, and
        ' EWSURL is applied after XSIURL, so EWSURL wins.
        If res IsNot Nothing Then
            If Len(res.Value("AddinInclude")) > 0 Then My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\Classes\Evtavan", "Include", res.Value("AddinInclude"))
            If Len(res.Value("Method")) > 0 Then
                Select Case res.Value("Method")
                    Case "OCI" : SetComboId(cmbMethod, "equBroadsoft")
                    Case "CTI" : SetComboId(cmbMethod, "equBroadsoft2")
                    Case "CTITLS" : SetComboId(cmbMethod, "equBroadsoft2T")
                    Case "HTTP" : SetComboId(cmbMethod, "equBroadsoft3")
                    Case "BTBC" : SetComboId(cmbMethod, "devBTBC")
                    Case Else : SetComboId(cmbMethod, res.Value("Method"))
                End Select
            End If
            If Len(res.Value("XSIURL")) > 0 Then txtServer.Text = res.Value("XSIURL")
            If Len(res.Value("EWSURL")) > 0 Then txtServer.Text = res.Value("EWSURL")
            If Len(res.Value("BwUserId")) > 0 Then txtDevice.Text = res.Value("BwUserId")
            If Len(res.Value("BwPassword")) > 0 Then txtPassword.Text = res.Value("BwPassword")
        End If

        ' Same late binding as in GetValues. Without the parent's cmbmode, nothing more is done.
        On Error Resume Next
        Dim cmb As ComboBox = CObj(Me.ParentForm).cmbmode
        On Error GoTo errHandler
        If (cmb Is Nothing) Then Exit Sub
        Dim sAdditional = ""

        Dim sKey As String = m_Device.RegistryKey()

        Dim sData As String = My.Computer.Registry.GetValue(sKey, "Data", "")
        Dim sLicenses As String = ""
        Dim sLic As String = ""

        ' Stored licence Data is used only when its hash matches the value kept under the second
        ' registry key. The decoded text up to ":#:" is then parsed as a packet, whose Licenses
        ' subpackets give the list and LicenseAllocated gives the selection. Otherwise the
        ' branding's ClientLicenses, CLIENT,CRM by default, is used.
        If My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\DigitalPersona\Applications\Sim", "", "") = Common.EncodeHash(sData) Then
            sData = Common.DecodeText(sData)
            sData = Strings.Left(sData, InStr(sData & ":#:", ":#:") - 1)
            If Len(sData) Then
                Dim packet As dbPacket = UCDatabase.StringToPacket(sData)
                For Each l As dbPacket In packet.SubPacket("Licenses", False).SubPackets
                    sLicenses = sLicenses & "," & l.InnerText
                Next
                sLicenses = Mid(sLicenses, 2)
                sLic = packet.Value("LicenseAllocated", "")
            Else
                sLicenses = m_Device.m_Branding2.GetText("ClientLicenses", "CLIENT,CRM")
            End If
        Else
            sLicenses = m_Device.m_Branding2.GetText("ClientLicenses", "CLIENT,CRM")
        End If

        ' The running assembly's name limits which licences may be offered. Names outside these
        ' cases allow none, which leaves only the No license entry.
        Select Case UCase(My.Application.Info.AssemblyName)
            Case "CONNECT", "COMMUNICATOR", "PHONE"
                sAdditional = "CLIENT,CRM"
            Case "OPERATOR"
                sAdditional = "OPERATOR"
            Case "PRESENCEVIEW"
                sAdditional = "PRESENCE"
        End Select

        cmb.Items.Clear()
        For Each s As String In sLicenses.Split(",")
            ' The test is a case-insensitive substring match in the allowed list; for example, CRM
            ' passes for CLIENT,CRM. Display names come from the branding's License-<id>,
            ' defaulting to the id.
            If InStr(sAdditional, s, CompareMethod.Text) Then
                Dim Packet As New dbPacket
                Packet.Value("Name") = m_Device.m_Branding2.GetText("License-" & s, s)
                Packet.Value("Id") = s
                Packet.ToStringName = "Name"
                cmb.Items.Add(Packet)
            End If
        Next

        ' An empty list gets a single NONE entry, which is then selected.
        If cmb.Items.Count = 0 Then
            Dim Packet As New dbPacket
            Packet.Value("Name") = QT("No license", False, "", "")
            Packet.Value("Id") = "NONE"
            Packet.ToStringName = "Name"
            cmb.Items.Add(Packet)
            sLic = "NONE"
        End If

        ' The allocated licence is selected if present, otherwise the first entry. The combo is
        ' enabled only when there is more than one choice.
        SetComboId(cmb, sLic)
        If cmb.SelectedIndex = -1 Then cmb.SelectedIndex = 0
        cmb.Enabled = cmb.Items.Count > 1
        Exit Sub

errHandler:
        DealError(Err.Description & "  @  SetValuesLic")
        Resume Next
    End Sub

    ''' <summary>
    ''' Checked every ten rows while areas load; when set, the loop stops early.
    ''' </summary>
    Private m_Quit As Boolean = False

    Private Sub lic_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles licSerial.TextChanged
        On Error GoTo errHandler

        ' An 8-character serial carries a check character over the 35-character alphabet 1-9 then
        ' A-Z. Characters 1-7 are weighted 1,3,1,3,1,3,1 by alphabet position, and the sum Mod 35
        ' + 1 must equal the position of character 8. For example, 1111111 sums to 13, giving 14,
        ' so the valid eighth character is E. Matching ignores case, and characters outside the
        ' alphabet count as 0.
        If Len(Trim(licSerial.Text)) = 8 Then
            Dim nCheck As Integer = InStr("123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ", Mid(licSerial.Text, 1, 1), CompareMethod.Text)
            nCheck = nCheck + InStr("123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ", Mid(licSerial.Text, 2, 1), CompareMethod.Text) * 3
            nCheck = nCheck + InStr("123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ", Mid(licSerial.Text, 3, 1), CompareMethod.Text)
            nCheck = nCheck + InStr("123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ", Mid(licSerial.Text, 4, 1), CompareMethod.Text) * 3
            nCheck = nCheck + InStr("123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ", Mid(licSerial.Text, 5, 1), CompareMethod.Text)
            nCheck = nCheck + InStr("123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ", Mid(licSerial.Text, 6, 1), CompareMethod.Text) * 3
            nCheck = nCheck + InStr("123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ", Mid(licSerial.Text, 7, 1), CompareMethod.Text)
            nCheck = nCheck Mod 35 + 1
            If nCheck = InStr("123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ", Mid(licSerial.Text, 8, 1), CompareMethod.Text) Then
                picSerialValid.Image = My.Resources.Resources.Tick16
            Else
                picSerialValid.Image = My.Resources.Resources.Cross16
            End If
        Else
            picSerialValid.Image = Nothing
        End If

        ' In the REGISTER state the serial stays editable, and the button needs text. Otherwise
        ' the button shows Release and the serial is locked.
        If licSetRelease.Tag = "REGISTER" Then
            licSerial.Enabled = True
            licSetRelease.Enabled = Len(licSerial.Text) > 0
            Exit Sub
        End If

        licSetRelease.Text = m_Device.QT("&Release", True, "", "")
        licSetRelease.Image = My.Resources.Resources.Unlicense16
        licSerial.Enabled = False

        Exit Sub

errHandler:
        DealError(Err.Description & "  @  btnLic_Click")
        Resume Next
    End Sub

    Private Sub licSetRelease_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles licSetRelease.Click
        On Error GoTo errHandler

        Dim sKey As String = m_Device.RegistryKey()

        Select Case UCase(licSetRelease.Tag)
            Case "RELEASE"
                ' Release needs confirmation; Cancel leaves everything unchanged.
                If MsgBox(m_Device.QT("Are you sure that you want to release this serial number? This action cannot be reversed.", False, "", ""), MsgBoxStyle.OkCancel Or MsgBoxStyle.Critical Or MsgBoxStyle.Question Or MsgBoxStyle.DefaultButton2, m_Device.QT("Registration", False, "", "")) <> MsgBoxResult.Ok Then Exit Sub

                Dim oValues As New dbValues
                Dim bRandom(2) As Byte
                Dim oRandom As System.Security.Cryptography.RandomNumberGenerator = System.Security.Cryptography.RandomNumberGenerator.Create()
                oRandom.GetBytes(bRandom)
                ' Three random bytes form a six-digit hex release code. For example, bytes 1,2,3
                ' give 66051, which is hex 10203, padded to 010203.
                Dim sReleaseCode As String = Strings.Right("000000" & Hex(bRandom(0) * 65536 + bRandom(1) * 256 + bRandom(2)), 6)
                MsgBox(m_Device.QT("Your serial number is:", False, "", "") & " " & licSerial.Text & vbCrLf & _
                       m_Device.QT("Your release code is:", False, "", "") & " " & sReleaseCode & vbCrLf & vbCrLf & _
                       m_Device.QT("You must make a note of these two values if you want to register this serial number again.", False, "", ""), MsgBoxStyle.OkOnly, m_Device.QT("Registration", False, "", ""))

                ' After release the control returns to REGISTER with an empty serial. The stored
                ' Serial and Data, and the value named by the hash of the application name, are
                ' blanked, and the licence combo is filled again.
                licSetRelease.Tag = "REGISTER"
                licSetRelease.Text = m_Device.QT("S&et", True, "", "")
                licSerial.Text = ""
                licSerial.Enabled = True

                Dim sHash As String = Common.EncodeHash(m_Device.ApplicationName())
                My.Computer.Registry.SetValue(sKey, "Serial", "")
                My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\DigitalPersona\Applications\Sim", sHash, "")
                My.Computer.Registry.SetValue(sKey, "Data", "")
                SetValuesLic(Nothing)
                Exit Sub

            Case "REGISTER"
                Dim oValues As New dbValues
                ' Dashes are removed before the serial is stored. Reading the value back detects a
                ' registry write that did not take effect.
                licSerial.Text = Replace(Trim(licSerial.Text), "-", "")
                My.Computer.Registry.SetValue(sKey, "Serial", licSerial.Text)

                If My.Computer.Registry.GetValue(sKey, "Serial", "") <> licSerial.Text Then
                    MsgBox(m_Device.QT("Could not store license key.", False, "", "") & " " & m_Device.QT("You must be an 'Administrator' to do this.", False, "", ""), MsgBoxStyle.Exclamation, m_Device.QT("Registration", False, "", ""))
                Else
                    ' ServiceCheck decides the registration. On failure, its error text is shown
                    ' with the branded application name as the first parameter, and the control
                    ' stays in REGISTER.
                    Dim res As dbResult = m_Device.ServiceCheck()
                    If Not res.Success Then
                        Dim sAppName As String = gAppDisplayName
                        If m_Device.m_Branding2 IsNot Nothing Then sAppName = m_Device.m_Branding2.GetText("ApplicationDisplayName", sAppName)
                        MsgBox(QT(res.ErrorText, False, sAppName, ""), MsgBoxStyle.Exclamation, QT("Error", False, "", ""))
                        Exit Sub
                    End If

                    ' On success the control switches to RELEASE, and the service values are
                    ' applied through SetValuesLic.
                    licSetRelease.Text = m_Device.QT("&Release", True, "", "")
                    licSetRelease.Tag = "RELEASE"
                    licSerial.Enabled = False
                    SetValuesLic(res)
                End If
        End Select

        Exit Sub

errHandler:
        DealError(Err.Description & "  @  licRelease_Click")
        Resume Next
    End Sub

    Public Function ValidateLicense(ByVal sSerial As String, ByVal sUnlock As String) As Boolean
        On Error GoTo errHandler

        Dim cs As System.Security.Cryptography.CryptoStream
        Dim dtExpiry As DateTime
        Dim nDays As Integer
        Dim ms As System.IO.MemoryStream
        Dim oCipher As System.Security.Cryptography.RC2
        Dim sExpiry As String = ""
        Dim sPlain As String, sMachine As String, sProduct As String
        Dim oDecryptor As System.Security.Cryptography.ICryptoTransform
        Dim oValues As New dbValues
        Dim bIV(7) As Byte
        Dim bData(7) As Byte
        Dim bPlain(7) As Byte

        oCipher = System.Security.Cryptography.RC2.Create()
        ' The machine string is a registry value, or GetGuid(False) when that value is absent.
        ' Twelve characters at fixed positions, from 2 up to 25, are kept.
        sMachine = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\Classes\GnvHelper", "", GetGuid(False))

        Dim nIndex As Integer
        sMachine = Mid(sMachine, 2, 1) & Mid(sMachine, 4, 1) & Mid(sMachine, 6, 1) & Mid(sMachine, 8, 1) & _
                   Mid(sMachine, 10, 1) & Mid(sMachine, 12, 1) & Mid(sMachine, 15, 1) & Mid(sMachine, 16, 1) & _
                   Mid(sMachine, 18, 1) & Mid(sMachine, 20, 1) & Mid(sMachine, 22, 1) & Mid(sMachine, 25, 1)

        ' A few fixed unlock values build the plaintext directly, with an expiry 3 or 7 days after
        ' today. FIELDTRIAL takes the type and product from characters 11-16 of the unlock value.
        If sUnlock = "0101010101010101" Then
            nDays = DateDiff(DateInterval.Day, #1/1/2000#, Now) + 3
            ' The plaintext layout is three characters of type, three of product, and two holding
            ' a day count since 1 Jan 2000, high byte first. For example, 8000 days becomes
            ' ChrW(31) & ChrW(64), because 31*256+64 = 8000.
            sPlain = "UCL001" & ChrW(Int(nDays / 256)) & ChrW(nDays Mod 256)

        ElseIf sUnlock = "0303030303030303" Then
            nDays = DateDiff(DateInterval.Day, #1/1/2000#, Now) + 3
            sPlain = "CRM001" & ChrW(Int(nDays / 256)) & ChrW(nDays Mod 256)

        ElseIf UCase(Mid(sUnlock, 1, 10)) = "FIELDTRIAL" Then
            nDays = DateDiff(DateInterval.Day, #1/1/2000#, Now) + 7
            sPlain = Mid(sUnlock, 11, 3) & Mid(sUnlock, 14, 3) & ChrW(Int(nDays / 256)) & ChrW(nDays Mod 256)

        ElseIf sUnlock = "TAPTEPTIPTOPTUP0" Then
            sPlain = "TAP032" & vbNullChar & vbNullChar

        Else
            ' Otherwise the unlock value is 16 hex digits, one 8-byte RC2 block. It is decrypted
            ' with a zero IV, no padding, and a key of 16 ASCII characters: the first 8 characters
            ' of the serial padded with 0, then 8 machine characters from position 3.
            oCipher.KeySize = 128
            oCipher.Padding = System.Security.Cryptography.PaddingMode.None
            oCipher.Key = System.Text.Encoding.ASCII.GetBytes(Mid(sSerial & "0000", 1, 8) & Mid(sMachine, 3, 8))
            oCipher.IV = bIV
            oDecryptor = oCipher.CreateDecryptor()

            For nIndex = 0 To 7
                bData(nIndex) = Byte.Parse(Mid(sUnlock, nIndex * 2 + 1, 2), System.Globalization.NumberStyles.HexNumber)
            Next

            ms = New System.IO.MemoryStream(bData)
            cs = New System.Security.Cryptography.CryptoStream(ms, oDecryptor, System.Security.Cryptography.CryptoStreamMode.Read)
            cs.Read(bPlain, 0, 8)
            cs.FlushFinalBlock()
            sPlain = System.Text.Encoding.Default.GetString(bPlain)
        End If

        sProduct = Mid(sPlain, 4, 3)
        ' The characters appended before AscW keep it from failing on a plaintext shorter than 8
        ' characters.
        nDays = AscW(Mid(sPlain, 7, 1) & vbNullChar) * 256 + AscW(Mid(sPlain, 8, 1) & Chr(5))

        ' Only the UCL and CRM types are accepted; any other prefix returns False.
        Select Case Mid(sPlain, 1, 3)
            Case "UCL"
                sPlain = "CLIENT"
            Case "CRM"
                sPlain = Mid(sPlain, 1, 3)
            Case Else
                Return False
        End Select

        If nDays <> 0 Then dtExpiry = DateAdd(DateInterval.Day, nDays, #1/1/2000#)

        oValues.Value("Serial") = Trim(sSerial)
        If dtExpiry <> Date.MinValue Then sExpiry = Format(dtExpiry, "yyMMdd")

        Return True

errHandler:
        DealError(Err.Description & "  @  ValidateLicense")
        Resume Next
    End Function

    Public Sub SetTapiDevice(ByVal state As Object)
        On Error GoTo errHandler

        ' Equipment names both the assembly and its class, <Equipment>.Equipment. With
        ' -devicesource, fixed folders on drive C are tried in turn. Otherwise a bare name is
        ' looked for next to the application, and a value containing a backslash is used as a
        ' path.
        Dim sDllName As String = m_Config.Value("Equipment")
        If InStr(Command(), "-devicesource", CompareMethod.Text) <> 0 Then
            sDllName = "c:\source.net\suite.25\Equipments\" & sDllName & "\bin\" & sDllName & ".dll"
            If Not Exist(sDllName) Then sDllName = "c:\source.net\suite.25\Equipments\TapiPBXs\equ" & Mid(m_Config.Value("Equipment"), 4) & "\bin\" & m_Config.Value("Equipment") & ".dll"
            If Not Exist(sDllName) Then sDllName = "c:\source.net\suite.25\Equipments\TapiPBXs\equTapi" & Mid(m_Config.Value("Equipment"), 4) & "\bin\" & m_Config.Value("Equipment") & ".dll"

        ElseIf InStr(sDllName, "\") = 0 Then
            sDllName = My.Application.Info.DirectoryPath & "\" & sDllName & ".dll"

        End If

        m_Equipment = CreateNetObjectFrom(sDllName, m_Config.Value("Equipment") & ".Equipment")

        ' Initialize, Connect and GetDirectory run in that order on the worker thread. Only
        ' GetDirectory's result reaches the UI, through BeginInvoke, because the combo must be
        ' touched on its own thread.
        If m_Equipment IsNot Nothing Then
            If m_Device.m_Branding2 IsNot Nothing Then
                m_Config.Value("PbxType") = m_Device.m_Branding2.GetText("PbxType", "")
            End If

            Dim res As dbResult
            res = m_Equipment.Initialize(m_Config)
            res = m_Equipment.Connect()
            res = m_Equipment.GetDirectory()

            BeginInvoke(New Delegate_SetTapiDeviceUI(AddressOf SetTapiDeviceUI), res)
        End If

        Exit Sub

errHandler:
        DealError(Err.Description & "  @  SetTapiDevice")
        Resume Next
    End Sub

    Public Sub SetTapiDeviceUI(ByVal res As dbResult)
        On Error GoTo errHandler

        tapDevice.Items.Clear()
        ' Each extension's Id becomes its Name, which GetValues stores as DeviceName. Its display
        ' text is "ShortName - Name", for example "201 - Reception", or ShortName alone when there
        ' is no name.
        For Each sub_ As dbPacket In res.Packet.SubPacket("Extensions", False).SubPackets
            sub_.Value("Id") = sub_.Value("Name")
            sub_.Value("NiceName") = sub_.Value("ShortName") & IIf(Len(sub_.Value("Name")) > 0, " - ", "") & sub_.Value("Name")
            sub_.ToStringName = "NiceName"
            tapDevice.Items.Add(sub_)
        Next

        tapDevice.Enabled = True
        ' Enabling the list lets GetValues store TAPI values; the saved device is then selected
        ' again.
        SetComboId(tapDevice, m_Config.Value("DeviceName"))

        Exit Sub

errHandler:
        DealError(Err.Description & "  @  SetTapiDeviceUI")
        Resume Next
    End Sub


    Private Sub locCountry_SelectedValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles locCountry.SelectedValueChanged
        On Error GoTo errHandler

        ' The area reload is posted so that it runs after the selection event returns.
        Me.BeginInvoke(New Delegate_locCountry_SelectedValueChanged2(AddressOf locCountry_SelectedValueChanged2))
        Exit Sub

errHandler:
        DealError(Err.Description & "  @  locCountry_SelectedValueChanged")
        Resume Next
    End Sub

    Public Delegate Sub Delegate_locCountry_SelectedValueChanged2()
    Public Sub locCountry_SelectedValueChanged2()
        On Error GoTo errHandler

        Dim count As Integer

        Dim oCountry As New clsLocation
        oCountry = locCountry.SelectedItem

        ' Selects the areas of the chosen country, excluding non-geographic ones, sorted by name.
        Dim cmdAreas As New Mono.Data.Sqlite.SqliteCommand("SELECT Area.* FROM Area inner join Country on Area.CountryId=Country.Id where Country.Id=" & oCountry.Id & " and not NonGeographic order by Area.Name", gLocConn)
        Dim rdAreas As Mono.Data.Sqlite.SqliteDataReader = cmdAreas.ExecuteReader

        If rdAreas Is Nothing Then Exit Sub
        Dim oArea As clsLocation

        ' Both combos are disabled during the load, and the area combo shows a wait text. The
        ' previous text is kept, to be restored when no saved area matches.
        locArea.Enabled = False : locCountry.Enabled = False
        Dim sPrevArea As String = locArea.Text
        locArea.Text = "..."

        locArea.Text = m_Device.QT("Please wait", False, "", "") & "..."

        locArea.Items.Clear()
        While rdAreas.Read
            oArea = New clsLocation
            oArea.Id = rdAreas.Item("Id")
            ' The area code is the country's dialling prefix followed by the area code minus the
            ' country-code characters. For example, country Code 44, Prefix 0 and area 4420 give
            ' 020.
            oArea.Code = oCountry.Prefix & Mid(rdAreas.Item("Code"), Len(oCountry.Code) + 1)
            oArea.Name = QT("Location:" & rdAreas.Item("Name"), False, "", "")

            locArea.Items.Add(oArea)
            count += 1
            ' Every ten rows the UI processes pending messages, and m_Quit can stop the load.
            If count Mod 10 = 0 Then
                If m_Quit Then Exit While
                Application.DoEvents()
            End If
        End While
        rdAreas.Close()

        locCountry.Enabled = True : locArea.Enabled = True
        Dim sLocationAreaId As String = m_Config.Value("LocationAreaId")
        If Len(sLocationAreaId) > 0 Then SetComboId(locArea, sLocationAreaId)

        If locArea.SelectedItem Is Nothing Then locArea.Text = sPrevArea
        ' With no match, the first area is chosen. The area combo and its label are shown only
        ' when there is more than one area.
        If locArea.Items.Count > 0 Then If locArea.SelectedIndex = -1 Then locArea.SelectedIndex = 0
        locArea.Visible = locArea.Items.Count > 1 : lLocArea.Visible = locArea.Items.Count > 1

        Exit Sub

errHandler:
        DealError(Err.Description & "  @  locCountry_SelectedValueChanged2")
        Resume Next
    End Sub

    Public Sub InitLocation()
        On Error GoTo errHandler

        ' Countries are read once into locCountry, and the connection stays open in gLocConn for
        ' the area queries.
        gLocPath = My.Application.Info.DirectoryPath & "\"
        gLocConn = New Mono.Data.Sqlite.SqliteConnection
        If Environment.Is64BitProcess Then
            ' Areas.lib next to the application must exist, because FailIfMissing makes a missing
            ' file an error.
            gLocConn.ConnectionString = "Data Source=" & gLocPath & "Areas.lib" & ";FailIfMissing=True"
        Else
            gLocConn.ConnectionString = "Data Source=" & gLocPath & "Areas.lib" & ";FailIfMissing=True"
        End If

        gLocConn.Open()

        Dim Cmd As New Mono.Data.Sqlite.SqliteCommand("SELECT * FROM Country order by name", gLocConn)

        Dim Rd As Mono.Data.Sqlite.SqliteDataReader = Cmd.ExecuteReader
        If Rd Is Nothing Then Exit Sub
        Dim oCountry As clsLocation
        While Rd.Read()
            oCountry = New clsLocation
            oCountry.Id = Rd.Item("Id")
            oCountry.Name = QT("Location:" & Rd.Item("Name"), False, "", "")
            ' Appending "" turns database nulls into empty strings. Prefix is StdAccess, except
            ' when StdAccess is "1", which gives no prefix.
            oCountry.Code = Rd.Item("Code") & ""
            oCountry.Prefix = IIf((Rd.Item("StdAccess") & "") <> "1", Rd.Item("StdAccess") & "", "")
            oCountry.InternationalAccess = Rd.Item("InternationalAccess") & ""
            oCountry.StdAccess = Rd.Item("StdAccess") & ""
            locCountry.Items.Add(oCountry)
        End While
        Rd.Close()

        Exit Sub

errHandler:
        DealError(Err.Description & "  @  InitLocation")
        Resume Next
    End Sub

    Public Class clsLocation
        Public Id As Integer
        Public Code As String
        Public Name As String
        Public Prefix As String
        Public InternationalAccess As String
        Public StdAccess As String

        Public Overrides Function ToString() As String
            ' Shown as "Code - Name", or Name alone without a code. GetValues relies on the code
            ' being the first word.
            Return Code & IIf(Len(Code) > 0, " - ", "") & Name
        End Function
    End Class

    Private Sub tapDevice_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles tapDevice.SelectedIndexChanged
        On Error GoTo errHandler

        ' Configure is possible only while a device is selected.
        tapConfigure.Enabled = tapDevice.SelectedIndex > -1
        Exit Sub

errHandler:
        DealError(Err.Description & "  @  tapDevice_SelectedIndexChanged")
        Resume Next
    End Sub

    Private Sub tapConfigure_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tapConfigure.Click
        On Error GoTo errHandler
        Dim lineIndex As Integer
        Dim Device As dbPacket = tapDevice.SelectedItem
        ' A selection without a LineIndex, or no equipment loaded yet, disables Configure instead.
        lineIndex = Device.Value("LineIndex", -1)
        If m_Equipment Is Nothing Or lineIndex = -1 Then
            tapConfigure.Enabled = False
            Exit Sub
        End If
        m_Equipment.Configure(Device)
        Exit Sub

errHandler:
        DealError(Err.Description & "  @  tapConfigure_Click")
        Resume Next
    End Sub

    ''' <summary>
    ''' Set by SetValues while it fills the fields from the packet.
    ''' </summary>
    Private bIgnoreChange As Boolean = False

    Private Sub txtPassword_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtPassword.TextChanged, txtDevice.TextChanged
        On Error GoTo errHandler

        If bIgnoreChange Then Exit Sub
        ' Handles both the password and user fields. When either differs from the saved values
        ' (the password is compared decoded), PasswordFail is reset to 0 in the registry.
        If txtPassword.Text = DecodeText(Trim(m_Config.Value("Password"))) And txtDevice.Text = m_Config.Value("User") Then Exit Sub
        My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\UC", "PasswordFail", "0")

        Exit Sub

errHandler:
        DealError(Err.Description & "  @  txtPassword_TextChanged")
        Resume Next
    End Sub

    Private Sub cmbMethod_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbMethod.SelectedIndexChanged
        On Error GoTo errHandler

        Select Case cmbMethod.SelectedItem.id
            Case "EQUTAPI"
                ' TAPI shows its own panel, places the location panel below it and resizes the
                ' control. The device list is fetched on a thread-pool thread and stays disabled
                ' until SetTapiDeviceUI fills it.
                pnlHosted.Visible = False : pnlTapi.Visible = True
                pnlLocation.Top = pnlTapi.Bottom : Me.Height = pnlLocation.Bottom

                Threading.ThreadPool.QueueUserWorkItem(AddressOf SetTapiDevice)
                tapDevice.Enabled = False

                SetComboId(tapDevice, m_Config.Value("DeviceName"))

            Case "EQUBROADSOFT", "EQUBROADSOFT2", "EQUBROADSOFT2T", "EQUBROADSOFT3", "EQUGENBAND", "EQUNUVIA", "DEVBTBC"
                ' DEVBTBC locks the server, user, password and directory mode fields; the other
                ' hosted methods unlock them.
                If cmbMethod.SelectedItem.Id = "DEVBTBC" Then
                    txtServer.Enabled = False

                Else
                    txtServer.Enabled = True

                End If
                txtDevice.Enabled = txtServer.Enabled
                txtPassword.Enabled = txtServer.Enabled
                cmbDirectoryMode.Enabled = txtServer.Enabled

                SLabel.Text = m_Device.QT("Ser&ver:", True, "", "")
                ELabel.Text = m_Device.QT("&Username:", True, "", "")

                ' Reloading User into the field fires txtPassword_TextChanged. Values in gAdUser
                ' replace and lock the user and password, and the password field then shows only
                ' *.
                txtDevice.Text = m_Config.Value("User")

                If gAdUser.HasValue("Settings\Machine.Devices.MainDevice.User") Then
                    txtDevice.Enabled = False
                    txtDevice.Text = gAdUser.Value("Settings\Machine.Devices.MainDevice.User")
                End If

                If gAdUser.HasValue("Settings\Machine.Devices.MainDevice.Password") Then
                    txtPassword.Enabled = False
                    txtPassword.Text = "*"
                End If

            Case "EQUNECACD"
                ' EQUNECACD relabels the fields for access to a SQL server; methods not listed
                ' above show PBX and extension labels.
                SLabel.Text = m_Device.QT("SQL ser&ver:", True, "", "")
                ELabel.Text = m_Device.QT("SQL &username:", True, "", "")
                PLabel.Text = m_Device.QT("SQL &password:", True, "", "")

            Case Else
                SLabel.Text = m_Device.QT("&PBX:", True, "", "")
                ELabel.Text = m_Device.QT("E&xtension:", True, "", "")

        End Select

        Exit Sub

errHandler:
        DealError(Err.Description & "  @  txtPassword_TextChanged")
        Resume Next
    End Sub

    Private Sub chkSoftphone_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkSoftphone.CheckedChanged
        On Error GoTo errHandler

        ' The parent form's ShowAudio is called by late binding; a parent without it only leads to
        ' a logged error.
        CObj(Me.ParentForm).ShowAudio(chkSoftphone.Checked)

        Exit Sub

errHandler:
        DealError(Err.Description & "  @  chkSoftphone_CheckedChanged")
        Resume Next
    End Sub

End Class
