Imports System.IO
Imports System.Security.Cryptography
Imports System.Reflection
Imports Mono.Data.Sqlite
Imports UCClient
Partial Public Class ConfigControl
    Inherits UserControl


    ''' <summary>
    ''' Holds the settings panel for one device: the location picked from a local SQLite
    ''' country/area database, the licence serial kept in the registry, and the licence-mode combo
    ''' on the parent form. SetValues is the entry point. It translates the control, stores the
    ''' config packet, fills the location combos or hides them under branding, reads the serial and
    ''' ends in SetValuesLic. A country change reloads the areas through gLocConn, which
    ''' InitLocation must already have opened. GetValues writes the selections back into the same
    ''' m_Config packet. licSetRelease.Tag switches between REGISTER and RELEASE and decides what
    ''' both licence handlers do.
    ''' </summary>
    Private m_SiteId As String = GetGuid(False)
    Public m_Device As fenveVan.Device = Nothing

    Private m_Config As New UCClient.dbPacket

    Private gLocPath As String
    Private gLocConn As New SqliteConnection
    Private m_Equipment As Interfaces.IEquipment = Nothing
    Private bIgnoreChange As Boolean = False
    Private m_Quit As Boolean = False

    ''' <summary>
    ''' Shows a tick or cross for the serial's check character and keeps the button and box in step
    ''' with the current register/release mode.
    ''' </summary>
    Private Sub lic_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles licSerial.TextChanged
        ' Every method here uses the same pattern: the GoTo jumps past the handler block, and any
        ' runtime error later jumps to dbg, is logged by DealError, then resumes at the statement
        ' after the one that failed, so the method keeps going instead of throwing.
        On Error GoTo dbg
        GoTo dbg2
dbg:
        DealError(Err.Description & "  @  btnLic_Click")
        Resume Next
dbg2:
        Dim n As Integer

        ' The first seven characters are weighted 1,3,1,3,1,3,1 by their 1-based place in the
        ' 35-character alphabet (case-insensitive; a character not in it counts 0). For "1111111?"
        ' the sum is 1+3+1+3+1+3+1 = 13, and 13 Mod 35 + 1 = 14, so the eighth character must be
        ' the 14th in the alphabet, E.
        If Len(Trim$(licSerial.Text)) = 8 Then
            n = InStr("123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ", Mid(licSerial.Text, 1, 1), CompareMethod.Text) + _
            InStr("123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ", Mid(licSerial.Text, 2, 1), CompareMethod.Text) * 3 + _
            InStr("123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ", Mid(licSerial.Text, 3, 1), CompareMethod.Text) + _
            InStr("123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ", Mid(licSerial.Text, 4, 1), CompareMethod.Text) * 3 + _
            InStr("123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ", Mid(licSerial.Text, 5, 1), CompareMethod.Text) + _
            InStr("123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ", Mid(licSerial.Text, 6, 1), CompareMethod.Text) * 3 + _
            InStr("123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ", Mid(licSerial.Text, 7, 1), CompareMethod.Text)
            ' Folds the sum into 1..35 so it can match an alphabet position; 0 is not reachable,
            ' so a check character outside the alphabet always fails.
            n = (n Mod 35) + 1
            If n = InStr("123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ", Mid(licSerial.Text, 8, 1), CompareMethod.Text) Then
                picSerialValid.Image = My.Resources.Tick16
            Else
                picSerialValid.Image = My.Resources.Cross16
            End If
        Else
            picSerialValid.Image = Nothing
        End If

        ' In REGISTER mode the box stays editable and the button is enabled only when there is
        ' text; in any other mode the box is locked and the button offers Release.
        If licSetRelease.Tag = "REGISTER" Then
            licSerial.Enabled = True
            licSetRelease.Enabled = Len(licSerial.Text) > 0
        Else
            licSetRelease.Text = m_Device.QT("&Release", True, "", "")
            licSetRelease.Image = My.Resources.Unlicense16
            licSerial.Enabled = False
        End If
    End Sub

    Private Sub licSetRelease_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles licSetRelease.Click
        On Error GoTo dbg
        GoTo dbg2
dbg:
        DealError(Err.Description & "  @  licRelease_Click")
        Resume Next
dbg2:
        Dim sKey As String = m_Device.RegistryKey()
        ' The Tag, not the button text, chooses the action, because the text is translated.
        Select Case UCase(licSetRelease.Tag)
            Case "RELEASE"
                ' DefaultButton2 makes Cancel the default, so pressing Enter does not release the
                ' serial.
                If MsgBox(m_Device.QT("Are you sure that you want to release this serial number? This action cannot be reversed.", False, "", ""), _
                                     MsgBoxStyle.OkCancel Or MsgBoxStyle.DefaultButton2 Or MsgBoxStyle.Question Or MsgBoxStyle.Critical, m_Device.QT("Registration", False, "", "")) <> MsgBoxResult.Ok Then Exit Sub
                Dim lRes As New UCClient.dbValues
                ' The release code is a random 24-bit value: Rnd() in [0,1) times 16777215
                ' (&HFFFFFF), in hex, left-padded with zeros and cut to six digits.
                MsgBox(m_Device.QT("Your serial number is:", False, "", "") & " " & licSerial.Text & vbCrLf & _
                       m_Device.QT("Your release code is:", False, "", "") & " " & Microsoft.VisualBasic.Right$("000000" & Hex$(Rnd() * 16777215), 6) & vbCrLf & vbCrLf & _
                       m_Device.QT("You must make a note of these two values if you want to register this serial number again.", False, "", ""), vbOKOnly, m_Device.QT("Registration", False, "", ""))

                licSetRelease.Tag = "REGISTER"
                licSetRelease.Text = m_Device.QT("S&et", True, "", "")
                licSerial.Text = ""
                licSerial.Enabled = True

                ' Blanks the serial, the per-application hash entry and the Data value, which are
                ' the three values SetValuesLic reads. It then rebuilds the licence combo from
                ' them.
                Dim h As String = EncodeHash(m_Device.ApplicationName)
                My.Computer.Registry.SetValue(sKey, "Serial", "")
                My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\DigitalPersona\Applications\Sim", h, "")
                My.Computer.Registry.SetValue(sKey, "Data", "")

                SetValuesLic(Nothing)

            Case "REGISTER"
                Dim lVal As New dbValues
                ' Dashes and outer spaces are dropped, so "ABCD-1234" is stored as "ABCD1234".
                ' That is the 8-character form SetValues treats as registered.
                licSerial.Text = Replace(Trim$(licSerial.Text), "-", "")
                ' The serial is written before ServiceCheck and blanked again if the check fails,
                ' so a rejected serial is not left in the registry.
                My.Computer.Registry.SetValue(sKey, "Serial", licSerial.Text)
                Dim res As dbResult = m_Device.ServiceCheck()
                If res.Success = False Then
                    My.Computer.Registry.SetValue(sKey, "Serial", "")
                    Dim r As String = gAppDisplayName
                    ' A branding ApplicationDisplayName, when present, replaces the global display
                    ' name passed to QT for the error text.
                    If Not m_Device.m_Branding2 Is Nothing Then r = m_Device.m_Branding2.GetText("ApplicationDisplayName", r)
                    MsgBox(fenveVanGlobal.QT(res.ErrorText, False, r, ""), MsgBoxStyle.Exclamation, fenveVanGlobal.QT("Error", False, "", ""))
                Else
                    licSetRelease.Text = m_Device.QT("&Release", True, "", "")
                    licSetRelease.Tag = "RELEASE"
                    licSerial.Enabled = False
                    SetValuesLic(res)

                    ' Registry errors are resumed past, so reading the value back is the only way
                    ' to see that the write did not take.
                    If My.Computer.Registry.GetValue(sKey, "Serial", "") <> licSerial.Text Then
                        MsgBox(m_Device.QT("Could not store license key.", False, "", "") & " " & m_Device.QT("You must be an 'Administrator' to do this.", False, "", ""), MsgBoxStyle.Exclamation, m_Device.QT("Registration", False, "", ""))
                    End If
                End If
            Case Else
        End Select
    End Sub
    ''' <summary>
    ''' Builds an 8-character plaintext from the unlock string and returns True only if its first
    ''' three characters are UCL or CRM. Besides the product, the plaintext carries a 3-character
    ''' version and a two-character day count.
    ''' </summary>
    Public Function ValidateLicense(ByVal sSerial As String, sUnlock As String) As Boolean
        On Error GoTo dbg
        GoTo dbgstart
dbg:
        DealError(Err.Description & "  @  ValidateLicense")
        Resume Next
dbgstart:
        Dim sBName As String = ""
        Dim bits(7) As Byte
        Dim vals(7) As Byte
        Dim plain(7) As Byte
        Dim time As Date = Nothing
        Dim dat As Integer
        Dim v As New dbValues
        Dim rc2Out As CryptoStream
        Dim tv As String
        Dim msEncrypt As MemoryStream
        Dim cipher As RC2
        Dim ico As ICryptoTransform
        Dim os As String
        Dim sVer As String

        cipher = RC2.Create
        ' Reads the default value of that key, with a new GUID as the fallback, and keeps 12
        ' characters from set positions for use in the key below.
        tv = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\Classes\GnvHelper", "", GetGuid(False))
        tv = Mid$(tv, 2, 1) & Mid$(tv, 4, 1) & Mid$(tv, 6, 1) & Mid$(tv, 8, 1) & Mid$(tv, 10, 1) & Mid$(tv, 12, 1) & Mid$(tv, 15, 1) & Mid$(tv, 16, 1) & Mid$(tv, 18, 1) & Mid$(tv, 20, 1) & Mid$(tv, 22, 1) & Mid$(tv, 25, 1)
        ' Each fixed unlock string builds the plaintext directly instead of decrypting it. Its day
        ' count is the days since 1/1/2000 plus 3, or plus 7 for FIELDTRIAL.
        If sUnlock = "0101010101010101" Then
            dat = DateDiff(DateInterval.Day, #1/1/2000#, Now) + 3
            os = "UCL001" & ChrW(Int(dat / 256)) & ChrW(dat Mod 256)
        ElseIf sUnlock = "0303030303030303" Then
            dat = DateDiff(DateInterval.Day, #1/1/2000#, Now) + 3
            os = "CRM001" & ChrW(Int(dat / 256)) & ChrW(dat Mod 256)
        ElseIf UCase(Mid$(sUnlock, 1, 10)) = "FIELDTRIAL" Then
            dat = DateDiff(DateInterval.Day, #1/1/2000#, Now) + 7
            ' After the FIELDTRIAL prefix, characters 11-13 become the product and 14-16 the
            ' version.
            os = Mid$(sUnlock, 11, 3) & Mid$(sUnlock, 14, 3) & ChrW(Int(dat / 256)) & ChrW(dat Mod 256)
        ElseIf sUnlock = ("TAPTEPTIPTOPTUP0") Then
            os = "TAP032" & ChrW(0) & ChrW(0)
        Else

            ' The key is 16 ASCII bytes (128 bits). They are the serial padded with "0000" and cut
            ' to 8 characters, followed by characters 3-10 of the 12-character tv.
            cipher.KeySize = 128
            cipher.Padding = PaddingMode.None
            cipher.Key = System.Text.Encoding.ASCII.GetBytes(Mid$(sSerial & "0000", 1, 8) & Mid$(tv, 3, 8))
            cipher.IV = bits
            ico = cipher.CreateDecryptor()

            Dim i As Integer
            ' Reads the unlock string as 16 hex digits, two per byte; for example "0A" becomes 10.
            For i = 0 To 7
                vals(i) = Byte.Parse(Mid(sUnlock, i * 2 + 1, 2), System.Globalization.NumberStyles.HexNumber)
            Next
            msEncrypt = New MemoryStream(vals)
            rc2Out = New CryptoStream(msEncrypt, ico, CryptoStreamMode.Read)
            ' Decrypts exactly one 8-byte RC2 block; with no padding the input must be exactly 8
            ' bytes.
            rc2Out.Read(plain, 0, 8)
            rc2Out.FlushFinalBlock()

            os = System.Text.Encoding.Default.GetString(plain)
        End If
        ' Plaintext layout: characters 1-3 product, 4-6 version, 7-8 day count as high and low
        ' character codes.
        sVer = Mid$(os, 4, 3)
        ' For example, characters with codes 35 and 40 give 35*256 + 40 = 9000 days. The appended
        ' characters only matter when os is shorter than 7 or 8 characters.
        dat = AscW(Mid$(os, 7, 1) & ChrW(0)) * 256 + AscW(Mid$(os, 8, 1) & ChrW(5))
        Select Case Mid$(os, 1, 3)
            Case "UCL"
                os = "CLIENT"
            Case "CRM"
                os = Mid$(os, 1, 3)
            Case Else
                Return False
        End Select
        ' A day count of 0 leaves time unset, so no date string is built.
        If dat Then time = DateAdd(DateInterval.Day, dat, #1/1/2000#)
        v.Value("Serial", Nothing) = Trim(sSerial)
        If time <> Nothing Then sBName = Format(time, "yyMMdd")
        Return True

    End Function

    ''' <summary>
    ''' Copies the current selections into the packet that SetValues stored and returns that same
    ''' instance.
    ''' </summary>
    Public Function GetValues() As dbPacket
        On Error GoTo dbg
        GoTo dbg_start
dbg:
        DealError(Err.Description & " @ fenveVan.ConfigControl_GetValues")
        Resume Next
dbg_start:
        m_Config = m_Config

        If locCountry.SelectedItem IsNot Nothing Then
            m_Config.Value("LocationCountryId", True) = locCountry.SelectedItem.Id
            ' Keeps the text before the first space, so "33 - France" gives "33". The appended
            ' space makes InStr succeed when the text has no space.
            m_Config.Value("LocationCountry", True) = Mid$(locCountry.Text, 1, InStr(locCountry.Text & " ", " ") - 1)
            m_Config.Value("InternationalAccess", True) = CType(locCountry.SelectedItem, clsLocation).InternationalAccess
            m_Config.Value("StdAccess", True) = CType(locCountry.SelectedItem, clsLocation).StdAccess
        End If
        If locArea.SelectedItem IsNot Nothing Then
            m_Config.Value("LocationAreaId", True) = locArea.SelectedItem.Id
            m_Config.Value("LocationArea", True) = Mid$(locArea.Text, 1, InStr(locArea.Text & " ", " ") - 1)
        End If
        ' Written even when no area is selected, from whatever text the area box shows.
        m_Config.Value("Location", True) = Mid$(locArea.Text, 1, InStr(locArea.Text & " ", " ") - 1)

        ' cmbmode is looked up late-bound on the parent form; if the form has no such member,
        ' Resume Next leaves cmb as Nothing and the licence field is skipped.
        On Error Resume Next
        Dim cmb As ComboBox = CType(CObj(ParentForm).cmbmode, ComboBox)


        On Error GoTo dbg
        If Not cmb Is Nothing AndAlso cmb.SelectedItem IsNot Nothing Then
            m_Config.Value("LicenseRequired", Nothing) = cmb.SelectedItem.Id
        End If
        Return m_Config
    End Function


    Public Sub SetValues(ByVal _Config As dbPacket)
        On Error GoTo dbg
        GoTo dbg_start
dbg:
        DealError(Err.Description & " @ fenveVan.ConfigControl_SetValues")
        Resume Next
dbg_start:

        ' Translation runs first, so texts set later are not overwritten by it.
        If Not fenveVanGlobal.m_Translate Is Nothing Then
            fenveVanGlobal.m_Translate.TranslateComponent(Me)
        End If
        m_Config = _Config
        ' A Nothing packet becomes an empty one, so the lookups below return empty values instead
        ' of failing.
        If m_Config Is Nothing Then m_Config = New dbPacket

        bIgnoreChange = True
        bIgnoreChange = False

        ' Branding can hide the location panel unless the command line contains
        ' -configurelocation. The control then shrinks to the panel's top edge.
        If IsTrue(m_Device.m_Branding2.GetText("DeviceLocation", "0")) And InStr(Command$(), "-configurelocation", CompareMethod.Text) = 0 Then
            pnlLocation.Visible = False
            Me.Height = pnlLocation.Top

            ' Appending "-Country=" makes InStr always match, so a missing option yields an empty
            ' string. For "-Country=33 -x" the code takes "33 -x", then cuts at the space to "33".
            Dim c As String = Mid$(Command$(), InStr(Command$() & "-Country=", "-Country=", CompareMethod.Text) + 9)
            c = Microsoft.VisualBasic.Left(c, InStr(c & " ", " ", CompareMethod.Binary) - 1)
            If Len(c) > 0 Then
                ' The database is opened only when a country was given on the command line.
                InitLocation()
                SetComboText(locCountry, c)
            End If
        Else

            InitLocation()
            Dim s As String
            If Len(m_Device.m_Branding2.GetText("Country", "")) > 0 Then
                s = m_Device.m_Branding2.GetText("Country", "")
                ' A branding value of "1" selects id 221; any other value is matched by its text
                ' before the first comma.
                If s = "1" Then SetComboId(locCountry, 221) Else SetComboText(locCountry, Microsoft.VisualBasic.Left(s, InStr(s & ",", ",", CompareMethod.Binary) - 1))
                locCountry.Enabled = False
            Else
                s = m_Config.Value("LocationCountryId", Nothing)
                If Len(s) > 0 Then SetComboId(locCountry, s)
                ' With no stored id, or one that matches no item, the default text entry is
                ' selected.
                If locCountry.SelectedIndex = -1 Then SetComboText(locCountry, "1 - United States")
            End If
            s = m_Config.Value("LocationAreaId", Nothing)
            ' Areas reload later through BeginInvoke when the country changes, and that reload
            ' applies LocationAreaId again after filling the list.
            If Len(s) > 0 Then SetComboId(locArea, s)
        End If
        Dim sk As String = m_Device.RegistryKey()

        Dim ser As String = My.Computer.Registry.GetValue(sk, "Serial", "")
        ' Only an 8-character stored serial counts as registered and puts the button in RELEASE
        ' mode.
        licSetRelease.Tag = IIf(Len(ser) = 8, "RELEASE", "REGISTER")
        licSerial.Text = ser

        SetValuesLic(Nothing)
    End Sub
    ''' <summary>
    ''' Fills the parent's cmbmode with the licences this application may use and selects the
    ''' allocated one. Called from SetValues and after each register or release.
    ''' </summary>
    Public Sub SetValuesLic(ByVal res As UCClient.dbResult)
        On Error GoTo dbg
        GoTo dbg_start
dbg:
        DealError(Err.Description & "  @  SetValuesLic")
        Resume Next
dbg_start:
        If Not res Is Nothing Then
            ' A non-empty AddinInclude from the service result is copied into the registry.
            If Len(res.Value("AddinInclude", Nothing)) > 0 Then
                My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\Classes\Evtavan", "Include", res.Value("AddinInclude", Nothing))
            End If
        End If
        Dim cmb As ComboBox

        On Error Resume Next
        cmb = CType(CObj(ParentForm).cmbmode, ComboBox)
        On Error GoTo dbg

        If cmb Is Nothing Then Exit Sub

        Dim i As String
        Dim ac As String = ""
        Dim cDat As String = My.Computer.Registry.GetValue(m_Device.RegistryKey, "Data", "")
        Dim packet As dbPacket
        Dim sa As String = ""
        Dim cAlloc As String = ""
        Dim lic As dbPacket
        Dim skey As String = EncodeHash(m_Device.ApplicationName)
        ' The stored Data is used only if its hash matches the per-application hash entry. It is
        ' then decoded and cut at the first ":#:".
        If My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\DigitalPersona\Applications\Sim", skey, "") = EncodeHash(cDat) Then
            cDat = DecodeText(cDat)
            cDat = Microsoft.VisualBasic.Left$(cDat, InStr(cDat & ":#:", ":#:") - 1)
            If Len(cDat) Then
                packet = UCClient.UCDatabase.StringToPacket(cDat)
                ' Joins the inner texts of the Licenses sub-packets. For example, CLIENT and CRM
                ' give ",CLIENT,CRM", and Mid$ then drops the leading comma.
                For Each lic In packet.SubPacket("Licenses", False).SubPackets
                    sa &= "," & lic.InnerText
                Next
                sa = Mid$(sa, 2)
                cAlloc = packet.Value("LicenseAllocated", "")
                GoTo finished_lic
            End If
        End If
        ' Without valid stored data, the branding list is used, defaulting to "CLIENT,CRM".
        sa = m_Device.m_Branding2.GetText("ClientLicenses", "CLIENT,CRM")
finished_lic:

        ' The assembly name decides which licence kinds this application accepts; any other name
        ' accepts none.
        Select Case UCase$(My.Application.Info.AssemblyName)
            Case "CONNECT", "COMMUNICATOR", "PHONE"
                ac = "CLIENT,PRESENCE,CRM"
            Case "OPERATOR"
                ac = "OPERATOR"
            Case "PRESENCEVIEW"
                ac = "PRESENCE"
            Case "INTEGRATOR"
                ac = "PRESENCE,CRM"
            Case Else
        End Select

        cmb.Items.Clear()
        For Each i In sa.Split(",")
            ' A case-insensitive substring test, so an entry such as "PRES" would also match
            ' PRESENCE.
            If InStr(ac, i, CompareMethod.Text) Then
                Dim p2 As New UCClient.dbPacket
                p2.Value("Name", Nothing) = m_Device.m_Branding2.GetText("License-" & i, i)
                p2.Value("Id", Nothing) = i
                p2.ToStringName = "Name"
                cmb.Items.Add(p2)
            End If
        Next

        ' When nothing matches (for example, OPERATOR against "CLIENT,CRM"), a single NONE entry
        ' is added and selected.
        If cmb.Items.Count = 0 Then
            Dim p2 As New UCClient.dbPacket
            p2.Value("Name", Nothing) = fenveVanGlobal.QT("No license", False, "", "")
            p2.Value("Id", Nothing) = "NONE"
            p2.ToStringName = "Name"
            cmb.Items.Add(p2)
            cAlloc = "NONE"
        End If
        SetComboId(cmb, cAlloc)
        ' Falls back to the first item, and the combo is enabled only when there is a real choice.
        If cmb.SelectedIndex = -1 Then cmb.SelectedIndex = 0
        cmb.Enabled = cmb.Items.Count > 1
    End Sub
    Private Sub locCountry_SelectedValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles locCountry.SelectedValueChanged
        On Error GoTo dbg
        GoTo dbg_start
dbg:
        DealError(Err.Description & "  @  locCountry_SelectedValueChanged")
        Resume Next
dbg_start:
        ' Queues the area reload to run after this event returns, so the country selection has
        ' settled first.
        BeginInvoke(New Delegate_locCountry_SelectedValueChanged2(AddressOf locCountry_SelectedValueChanged2))
    End Sub
    Delegate Sub Delegate_locCountry_SelectedValueChanged2()
    ''' <summary>
    ''' Reloads the area list for the selected country from gLocConn.
    ''' </summary>
    Public Sub locCountry_SelectedValueChanged2()
        On Error GoTo dbg
        GoTo dbg_start
dbg:
        DealError(Err.Description & "  @  locCountry_SelectedValueChanged2")
        Resume Next
dbg_start:
        Dim oCountry As New clsLocation
        Dim oArea As clsLocation
        oCountry = CType(locCountry.SelectedItem, clsLocation)

        ' The country Id is an integer and is built straight into the SQL. Non-geographic areas
        ' are left out, and the rest are sorted by name.
        Dim lCommand As New Mono.Data.Sqlite.SqliteCommand("SELECT Area.* FROM Area inner join Country on Area.CountryId=Country.Id where Country.Id=" & oCountry.Id & " and not NonGeographic order by Area.Name", gLocConn)

        Dim dbReader As Mono.Data.Sqlite.SqliteDataReader = lCommand.ExecuteReader()
        If dbReader Is Nothing Then Exit Sub

        ' Both combos are disabled because DoEvents runs below; otherwise the user could change
        ' the country while the list is still filling.
        locArea.Enabled = False
        locCountry.Enabled = False
        Dim sPrevArea As String = locArea.Text
        locArea.Text = "..."
        locArea.Text = m_Device.QT("Please wait", False, "", "") & "..."
        locArea.Items.Clear()
        Dim iRows As Integer

        Do While dbReader.Read
            oArea = New clsLocation

            oArea.Id = dbReader("Id")
            ' Replaces the country code at the start of the area code with the country's prefix.
            ' With Code "33", Prefix "0" and area "331", this gives "01".
            oArea.Code = oCountry.Prefix & Mid$(dbReader("Code"), Len(oCountry.Code) + 1)
            oArea.Name = fenveVanGlobal.QT("Location:" & dbReader("Name"), False, "", "")

            locArea.Items.Add(oArea)
            iRows += 1
            ' Every 10 rows the UI is pumped, and m_Quit can stop the load early.
            If (iRows Mod 10) = 0 Then
                If m_Quit Then Exit Do
                Application.DoEvents()
            End If
        Loop
        dbReader.Close()

        locCountry.Enabled = True
        locArea.Enabled = True
        ' The stored area is restored first; failing that, the previous text; failing that, the
        ' first item.
        Dim sAreaId As String = CStr(m_Config.Value("LocationAreaId", Nothing))
        If Len(sAreaId) > 0 Then SetComboId(locArea, sAreaId)

        If locArea.SelectedItem Is Nothing Then locArea.Text = sPrevArea
        If locArea.Items.Count > 0 AndAlso locArea.SelectedIndex = -1 Then locArea.SelectedIndex = 0
        ' The area box and its label are hidden when there is at most one area.
        locArea.Visible = locArea.Items.Count > 1
        lLocArea.Visible = locArea.Items.Count > 1
    End Sub

    ''' <summary>
    ''' An item in the country or area list; the combo shows its ToString.
    ''' </summary>
    Public Class clsLocation


        Public Id As Integer
        Public Code As String
        Public Name As String
        Public Prefix As String
        Public InternationalAccess As String
        Public StdAccess As String

        Public Overrides Function ToString() As String
            ' Shows "Code - Name", or just Name when Code is empty. GetValues relies on the space
            ' after the code.
            Return Code & IIf(Len(Code) > 0, " - ", "") & Name
        End Function
    End Class
    ''' <summary>
    ''' Opens a new connection to Areas.lib in the current path each time, replacing gLocConn, and
    ''' fills the country list.
    ''' </summary>
    Public Sub InitLocation()
        On Error GoTo dbg
        GoTo dbg_start
dbg:
        DealError(Err.Description & "  @  InitLocation")
        Resume Next
dbg_start:

        gLocPath = fenveVanGlobal.gCurrPath
        gLocConn = New Mono.Data.Sqlite.SqliteConnection
        If Environment.Is64BitProcess Then
            gLocConn.ConnectionString = "Data Source=" & gLocPath & "Areas.lib"
        Else
            gLocConn.ConnectionString = "Data Source=" & gLocPath & "Areas.lib"
        End If
        gLocConn.Open()

        Dim cmdCountries As New Mono.Data.Sqlite.SqliteCommand("SELECT * FROM Country order by name", gLocConn)
        Dim gLocReader As Mono.Data.Sqlite.SqliteDataReader = cmdCountries.ExecuteReader
        If gLocReader Is Nothing Then Exit Sub
        Do While gLocReader.Read
            Dim oCountry As New clsLocation

            oCountry.Id = gLocReader("Id")
            oCountry.Name = fenveVanGlobal.QT("Location:" & gLocReader("Name"), False, "", "")
            oCountry.Code = gLocReader("Code") & ""
            ' The prefix is StdAccess unless that is "1", which gives an empty prefix; "0" stays
            ' "0".
            oCountry.Prefix = IIf(gLocReader("StdAccess") & "" <> "1", gLocReader("StdAccess") & "", "")
            oCountry.InternationalAccess = gLocReader("InternationalAccess") & ""
            oCountry.StdAccess = gLocReader("StdAccess") & ""
            locCountry.Items.Add(oCountry)
        Loop
        gLocReader.Close()

    End Sub

End Class
