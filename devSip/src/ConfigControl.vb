''' <summary>
''' Edits a SIP device's connection, home-location and license settings. GetValues and SetValues
''' move values between the text boxes and a dbPacket kept in m_Config. SetValues must store that
''' packet before InitLocation runs, because the location code reads the saved country and area ids
''' from it. InitLocation opens Areas.lib on this control's own connection and fills the country
''' combo, and each country change then loads that country's areas in a deferred call. The license
''' part checks an 8-character serial as it is typed, registers or releases it through the device
''' and the registry, and rebuilds the license-mode combo on the parent form.
''' </summary>
Public Class ConfigControl

	Private m_SiteId As String = Common.GetGuid(False)
	Public m_Device As Device = Nothing
	''' <summary>
	''' Holds the packet last given to SetValues or built by GetValues; InitLocation and the
	''' deferred area load read LocationCountryId and LocationAreaId from it.
	''' </summary>
	Private m_Config As New UCClient.dbPacket
	Private m_Id As String = ""

	''' <summary>
	''' Builds a new packet on every call and stores it in m_Config, so keys that SetValues received
	''' but that are not written here are dropped.
	''' </summary>
	Public Function GetValues() As UCClient.dbPacket
		On Error GoTo L0
		' The jump skips the handler at L0. After any later error the handler logs it and Resume
		' Next continues with the next statement, so a partly filled packet can still be returned.
		GoTo L1
L0:
		DealError(Err.Description & " @ devSIP.ConfigControl_GetValues")
		Resume Next
L1:

		m_Config = New UCClient.dbPacket
		m_Config.Value("Id") = m_Id
		m_Config.Value("Server", True) = Trim(Me.setDomain.Text)
		m_Config.Value("Device", True) = Trim(Me.setDevice.Text)
		m_Config.Value("Username", True) = Trim(Me.setUser.Text)
		' Stored encoded; SetValues turns it back with DecodeText.
		m_Config.Value("Password", True) = Common.EncodeText(Trim(Me.setPassword.Text))
		m_Config.Value("Proxy", True) = Trim(Me.setProxy.Text)
		m_Config.Value("TrunkAccess", True) = Trim(setTrunk.Text)
		If Me.locCountry.SelectedItem IsNot Nothing Then
			' Keeps the text before the first space, and the space appended to the search keeps a
			' text without spaces whole. An item showing "44 - Name" is saved as "44".
			m_Config.Value("LocationCountry", True) = Microsoft.VisualBasic.Mid(Me.locCountry.Text, 1, InStr(Me.locCountry.Text & " ", " ") - 1)
			m_CountryId = Me.locCountry.SelectedItem.id
			m_IntAccess = Me.locCountry.SelectedItem.InternationalAccess
			m_StdAccess = Me.locCountry.SelectedItem.StdAccess
		Else
			' With no country selected, the branding Country text is stored as it stands, and the
			' m_ fields keep the values from the last time a country was selected here.
			If m_Device.m_Branding2 IsNot Nothing AndAlso Len(m_Device.m_Branding2.GetText("Country", "")) > 0 Then
				m_Config.Value("LocationCountry") = m_Device.m_Branding2.GetText("Country", "")
			End If
		End If
		If Me.locArea.SelectedItem IsNot Nothing Then
			m_Config.Value("LocationAreaId", True) = Me.locArea.SelectedItem.Id
			m_Config.Value("LocationArea", True) = Microsoft.VisualBasic.Mid(Me.locArea.Text, 1, InStr(Me.locArea.Text & " ", " ") - 1)
		End If
		' Written even when no area is selected, from the code part of whatever the area combo
		' shows, such as a restored earlier text.
		m_Config.Value("Location", True) = Microsoft.VisualBasic.Mid(locArea.Text, 1, InStr(locArea.Text & " ", " ") - 1)
		m_Config.Value("LocationCountryId") = m_CountryId
		m_Config.Value("InternationalAccess") = m_IntAccess
		m_Config.Value("StdAccess") = m_StdAccess
		Return m_Config
	End Function

	Private m_Quit As Boolean = False

	''' <summary>
	''' Fills the controls from _Config, and a Nothing packet gives empty fields. m_Config is set
	''' first because InitLocation and the area load it triggers read the saved ids from it.
	''' </summary>
	Public Sub SetValues(ByVal _Config As UCClient.dbPacket)
		On Error GoTo L0
		GoTo L1
L0:
		DealError(Err.Description & " @ devSIP.ConfigControl_SetValues")
		Resume Next
L1:

		m_Config = _Config
		If m_Config Is Nothing Then m_Config = New UCClient.dbPacket

		m_Id = m_Config.Value("Id")
		Me.setDomain.Text = m_Config.Value("Server")
		Me.setDevice.Text = m_Config.Value("Device")
		Me.setUser.Text = m_Config.Value("Username")
		Me.setPassword.Text = Common.DecodeText(m_Config.Value("Password"))
		Me.setProxy.Text = m_Config.Value("Proxy")
		Me.setTrunk.Text = m_Config.Value("TrunkAccess")

		Me.InitLocation()

		Dim sAreaId As String

		sAreaId = m_Config.Value("LocationAreaId")
		' Areas are loaded in a deferred call, so the list may still be empty here; the deferred
		' load selects the saved area again once the list is filled.
		If Len(sAreaId) > 0 Then SetComboId(Me.locArea, sAreaId)

		Dim v As String = My.Computer.Registry.GetValue(m_Device.RegistryKey, "Serial", "")
		' The Tag is set before the Text because setting the Text fires lic_TextChanged, which
		' reads the Tag to choose Register or Release mode. A stored serial of exactly 8
		' characters counts as registered.
		Me.licSetRelease.Tag = IIf(Len(v) = 8, "RELEASE", "REGISTER")
		Me.licSerial.Text = v
		' Without a result packet this only rebuilds the license-mode combo.
		SetValuesLic()
	End Sub

    Dim gLocPath As String
    ''' <summary>
    ''' Belongs to this control and hides the module-level gLocConn of Areas inside this class;
    ''' InitLocation replaces it with a newly opened connection each time it runs.
    ''' </summary>
    Dim gLocConn As New Mono.Data.Sqlite.SqliteConnection
    ''' <summary>
    ''' These three are set only by GetValues, from the selected country item.
    ''' </summary>
    Dim m_CountryId As Integer = 0
    Dim m_IntAccess As String = ""
    Dim m_StdAccess As String = ""

    Public Delegate Sub Delegate_locCountry_SelectedValueChanged2()

    Private Sub locCountry_SelectedValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles locCountry.SelectedValueChanged
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  locCountry_SelectedValueChanged")
        Resume Next
L1:

        ' BeginInvoke posts the area load to the control's thread, so it runs after this handler
        ' and the selection change have finished.
        Me.BeginInvoke(New Delegate_locCountry_SelectedValueChanged2(AddressOf locCountry_SelectedValueChanged2))
    End Sub

    ''' <summary>
    ''' Item type for both combos. ToString gives "Code - Name", or only Name when Code is empty,
    ''' and GetValues relies on the code coming before the first space. Prefix holds a country's STD
    ''' access prefix.
    ''' </summary>
    Class clsLocation
        Public Id As Integer
        Public Code As String
        Public Name As String
        Public Prefix As String
		Public InternationalAccess As String
		Public StdAccess As String
		Public Overrides Function ToString() As String
            Return Code & IIf(Len(Code) > 0, " - ", "") & Name
        End Function
    End Class

    ''' <summary>
    ''' Fills the area combo with the selected country's geographic areas, ordered by name. Both
    ''' combos are disabled while loading, because DoEvents, called every 10 rows, lets other events
    ''' run mid-load.
    ''' </summary>
    Sub locCountry_SelectedValueChanged2()
        Dim iRows As Integer
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  locCountry_SelectedValueChanged2")
        Resume Next
L1:

        Dim oCountry As New clsLocation
        oCountry = Me.locCountry.SelectedItem
        Dim loccomm As New Mono.Data.Sqlite.SqliteCommand("SELECT Area.* FROM Area inner join Country on Area.CountryId=Country.Id where Country.Id=" & oCountry.Id & " and not NonGeographic order by Area.Name", gLocConn)
        Dim locdata As Mono.Data.Sqlite.SqliteDataReader = loccomm.ExecuteReader

        If locdata Is Nothing Then Exit Sub

        Dim oArea As clsLocation

        Me.locArea.Enabled = False
        Me.locCountry.Enabled = False

        ' Kept so the earlier text can be shown again if the saved area cannot be selected.
        Dim sPrevArea As String = Me.locArea.Text

        Me.locArea.Text = "..."

        Me.locArea.Text = m_Device.QT("Please wait", False, "", "") & "..."
        Me.locArea.Items.Clear()
        While locdata.Read
            oArea = New clsLocation
            oArea.Id = locdata.Item("Id")
            ' Area codes in Areas.lib start with the country code, so this gives the national
            ' form: Prefix "0", country code "44" and area code "4420" show as "020".
            oArea.Code = oCountry.Prefix & Mid(locdata.Item("Code"), Len(oCountry.Code) + 1)
            oArea.Name = locdata.Item("Name")
            Me.locArea.Items.Add(oArea)

            iRows = iRows + 1
            If iRows Mod 10 = 0 Then Application.DoEvents()
        End While
        locdata.Close()
        Me.locCountry.Enabled = True
        Me.locArea.Enabled = True

        ' Reselects the saved area. Failing that, the earlier text is restored, and if nothing is
        ' selected even then, the first area is taken.
        Dim sAreaId As String = CStr(m_Config.Value("LocationAreaId", Nothing))
        If Len(sAreaId) > 0 Then SetComboId(Me.locArea, sAreaId)

        If Me.locArea.SelectedItem Is Nothing Then
            Me.locArea.Text = sPrevArea
        End If

        If Me.locArea.Items.Count > 0 AndAlso Me.locArea.SelectedIndex = -1 Then
            Me.locArea.SelectedIndex = 0
        End If

        ' The area combo and its label are shown only with two or more areas; a single area is
        ' still selected, just hidden.
        Me.locArea.Visible = Me.locArea.Items.Count > 1
        Me.lLocArea.Visible = Me.locArea.Items.Count > 1
    End Sub

    ''' <summary>
    ''' Opens Areas.lib from gCurrPath (both branches set the same string) and lists countries,
    ''' limited by the branding Country value, which is a comma-separated list of country codes or
    ''' "*".
    ''' </summary>
    Sub InitLocation()
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  InitLocation")
        Resume Next
L1:

        gLocPath = gCurrPath
        gLocConn = New Mono.Data.Sqlite.SqliteConnection
        If Environment.Is64BitProcess Then
            gLocConn.ConnectionString = "Data Source=" & gLocPath & "Areas.lib"
        Else
            gLocConn.ConnectionString = "Data Source=" & gLocPath & "Areas.lib"
        End If

        gLocConn.Open()

        Dim sCountryCodes As String = "*"

        If m_Device.m_Branding2 IsNot Nothing Then
            sCountryCodes = m_Device.m_Branding2.GetText("Country", "*")
        End If
        Dim loccomm As Mono.Data.Sqlite.SqliteCommand
        Dim locdata As Mono.Data.Sqlite.SqliteDataReader
        Dim oCountry As clsLocation

        Dim sWhere As String = ""
        For Each sCode As String In sCountryCodes.Split(",")
            sWhere = sWhere & "Code=? or "
        Next

        ' Only a list with a comma filters: "44,33" builds "where Code=? or Code=?" by cutting the
        ' last " or ". A single code or "*" lists every country but makes the combo
        ' selection-only.
        If InStr(sCountryCodes, ",") = 0 Then
            locCountry.DropDownStyle = ComboBoxStyle.DropDownList
            sWhere = ""
        Else
            sWhere = "where " & Microsoft.VisualBasic.Left(sWhere, Len(sWhere) - 4)
        End If

        loccomm = New Mono.Data.Sqlite.SqliteCommand("SELECT * FROM Country " & sWhere & " order by name", gLocConn)
        If Len(sWhere) > 0 Then
            For Each sCode As String In sCountryCodes.Split(",")
                ' Unnamed parameters bind by position, one per placeholder, in the same order as
                ' the codes.
                loccomm.Parameters.AddWithValue(Nothing, sCode)
            Next
        End If
        locdata = loccomm.ExecuteReader

        If locdata IsNot Nothing Then
            While locdata.Read
                oCountry = New clsLocation
                oCountry.Id = locdata.Item("Id")
                oCountry.Name = locdata.Item("Name") & ""
                oCountry.Code = locdata.Item("Code") & ""
                ' A StdAccess of "1" gives an empty Prefix, so such countries show area codes
                ' without it.
                oCountry.Prefix = IIf(locdata.Item("StdAccess") & "" <> "1", locdata.Item("StdAccess") & "", "")
                Me.locCountry.Items.Add(oCountry)
            End While
            locdata.Close()
        End If

        ' A saved country id wins. Otherwise branding "1" selects the item with id 221, and any
        ' other branding value selects by the text before its first comma. Selecting a country
        ' fires the deferred area load.
        If Val(m_Config.Value("LocationCountryId", Nothing)) > 0 Then
            SetComboId(Me.locCountry, Val(m_Config.Value("LocationCountryId", Nothing)))
        Else
            If sCountryCodes = "1" Then
                SetComboId(Me.locCountry, 221)
            Else
                SetComboText(Me.locCountry, Microsoft.VisualBasic.Left(sCountryCodes, InStr(sCountryCodes & ",", ",") - 1))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Given a result from a successful service check, copies its non-empty fields into the
    ''' registry and the text boxes; after that it always rebuilds the parent form's license-mode
    ''' combo.
    ''' </summary>
    Sub SetValuesLic(Optional res As UCClient.dbResult = Nothing)
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  SetValuesLic")
        Resume Next
L1:

        If res IsNot Nothing Then

            If Len(res.Value("AddinInclude")) > 0 Then
                My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\Classes\Evtavan", "Include", res.Value("AddinInclude"))
            End If

            If Len(res.Value("Domain")) > 0 Then
                Me.setDomain.Text = res.Value("Domain")
            End If
            If Len(res.Value("Proxy")) > 0 Then
                Me.setProxy.Text = res.Value("Proxy")
            End If
            If Len(res.Value("User")) > 0 Then
                Me.setUser.Text = res.Value("User")
            End If
            If Len(res.Value("Password")) > 0 Then
                Me.setPassword.Text = res.Value("Password")
            End If
            If Len(res.Value("Device")) > 0 Then
                Me.setDevice.Text = res.Value("Device")
            End If
        End If
        On Error Resume Next
        ' The parent form is reached late-bound; if it has no cmbmode, Resume Next leaves cm as
        ' Nothing and the method returns.
        Dim cm As ComboBox = CObj(Me.ParentForm).cmbmode
        On Error GoTo L0
        If cm Is Nothing Then Return

        Dim bUcBranding As String = ""
        Dim SData As String = My.Computer.Registry.GetValue(m_Device.RegistryKey, "Data", "")
        Dim SLicense As String = ""
        Dim SAllocated As String = ""
        ' The stored Data is used only when its EncodeHash equals the default value of a second
        ' registry key. It is then decoded, cut at the first ":#:" and parsed as a packet whose
        ' Licenses entries are joined with commas. In every other case the branding ClientLicenses
        ' list is used.
        If My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\DigitalPersona\Applications\Sim", "", "") = EncodeHash(SData) Then
            SData = DecodeText(SData)
            SData = Microsoft.VisualBasic.Left(SData, InStr(SData & ":#:", ":#:") - 1)

            If Len(SData) <> 0 Then
                Dim p As UCClient.dbPacket
                Dim l As UCClient.dbPacket
                p = UCClient.UCDatabase.StringToPacket(SData)
                For Each l In p.SubPacket("Licenses", False).SubPackets
                    SLicense = SLicense & "," & l.InnerText
                Next
                ' Drops the leading comma added by the loop.
                SLicense = Microsoft.VisualBasic.Mid(SLicense, 2)
                SAllocated = p.Value("LicenseAllocated", "")
            Else
                SLicense = m_Device.m_Branding2.GetText("ClientLicenses", "SOFTPHONE")
            End If
        Else
            SLicense = m_Device.m_Branding2.GetText("ClientLicenses", "SOFTPHONE")
        End If

        bUcBranding = "SOFTPHONE"

        cm.Items.Clear()

        For Each s As String In SLicense.Split(",")
            ' Keeps license ids found inside "SOFTPHONE", case-insensitively. Any substring such
            ' as "PHONE" passes too, as does an empty id, since InStr with an empty search string
            ' returns 1.
            If InStr(bUcBranding, s, CompareMethod.Text) Then
                Dim sp As New UCClient.dbPacket
                sp.Value("Name") = m_Device.m_Branding2.GetText("License-" & s, s)
                sp.Value("Id") = s
                sp.ToStringName = "Name"
                cm.Items.Add(sp)
            End If
        Next

        ' With no usable license, a single "NONE" item is added and chosen.
        If cm.Items.Count = 0 Then
            Dim sp As New UCClient.dbPacket
            sp.Value("Name") = devSIPGlobal.QT("No license", False, "", "")
            sp.Value("Id") = "NONE"
            sp.ToStringName = "Name"
            cm.Items.Add(sp)
            SAllocated = "NONE"
        End If
        ' Selects the allocated license, falling back to the first item; the combo is enabled only
        ' when there is a choice.
        SetComboId(cm, SAllocated)
        If cm.SelectedIndex = -1 Then
            cm.SelectedIndex = 0
        End If

        cm.Enabled = cm.Items.Count > 1
    End Sub

    ''' <summary>
    ''' Each of the first seven characters counts as its position in the 35-character alphabet
    ''' (which has no 0; other characters count 0), weighted 1,3,1,3,1,3,1. The sum mod 35 plus 1
    ''' must equal the eighth character's position. For "1111111E" the sum is 13, giving 14, which
    ''' is "E".
    ''' </summary>
    Private Sub lic_TextChanged(sender As Object, e As EventArgs) Handles licSerial.TextChanged
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  btnLic_Click")
        Resume Next
L1:

        If Len(Trim(licSerial.Text)) = 8 Then
            Dim ii As Integer = InStr("123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ", Mid(licSerial.Text, 1, 1), CompareMethod.Text)
            ii = ii + InStr("123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ", Mid(licSerial.Text, 2, 1), CompareMethod.Text) * 3
            ii = ii + InStr("123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ", Mid(licSerial.Text, 3, 1), CompareMethod.Text) : ii = ii + _
                InStr("123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ", Mid(licSerial.Text, 4, 1), CompareMethod.Text) * 3
            ii = ii + InStr("123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ", Mid(licSerial.Text, 5, 1), CompareMethod.Text)
            ii = ii + InStr("123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ", Mid(licSerial.Text, 6, 1), CompareMethod.Text) * 3
            ii = ii + InStr("123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ", Mid(licSerial.Text, 7, 1), CompareMethod.Text)
            ii = (ii Mod 35) + 1
            If ii = InStr("123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ", Mid(licSerial.Text, 8, 1), CompareMethod.Text) Then
                Me.picSerialValid.Image = My.Resources.Resources.Tick16
            Else
                Me.picSerialValid.Image = My.Resources.Resources.Cross16
            End If

        Else
            Me.picSerialValid.Image = Nothing
        End If

        ' In Register mode the button works once text is entered; otherwise the serial is locked
        ' and the button offers Release.
        If Me.licSetRelease.Tag = "REGISTER" Then
            Me.licSerial.Enabled = True
            Me.licSetRelease.Enabled = Len(Me.licSerial.Text) > 0
        Else
            Me.licSetRelease.Text = m_Device.QT("&Release", True, "", "")
            Me.licSetRelease.Image = My.Resources.Resources.Unlicense16
            Me.licSerial.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' The Tag chooses the action. Release asks for confirmation, shows the serial with a release
    ''' code, clears the stored Serial, Data and hash entry, and rebuilds the license list.
    ''' </summary>
    Private Sub licSetRelease_Click(sender As Object, e As EventArgs) Handles licSetRelease.Click
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  licRelease_Click")
        Resume Next
L1:

        Dim sk As String = m_Device.RegistryKey

        Select Case UCase(Me.licSetRelease.Tag)

            Case Is = "RELEASE"
                If MsgBox(m_Device.QT("Are you sure that you want to release this serial number? This action cannot be reversed.", False, "", ""), MsgBoxStyle.Exclamation + MsgBoxStyle.OkCancel + MsgBoxStyle.DefaultButton2, m_Device.QT("Registration", False, "", "")) = MsgBoxResult.Ok Then

                    Dim r As New UCClient.dbValues
                    ' The release code is Rnd scaled to at most FFFFFF, zero-padded, as its last
                    ' six hex digits.
                    MsgBox(m_Device.QT("Your serial number is:", False, "", "") & " " & Me.licSerial.Text & vbNewLine & _
                           m_Device.QT("Your release code is:", False, "", "") & " " & Microsoft.VisualBasic.Right("000000" & Hex(Rnd() * 16777215), 6) & vbNewLine & vbNewLine & _
                           m_Device.QT("You must make a note of these two values if you want to register this serial number again.", False, "", ""), , m_Device.QT("Registration", False, "", ""))
                    Me.licSetRelease.Tag = "REGISTER"
                    Me.licSetRelease.Text = m_Device.QT("S&et", True, "", "")
                    Me.licSerial.Text = ""
                    Me.licSerial.Enabled = True

                    Dim hs As String = EncodeHash(m_Device.ApplicationName)
                    My.Computer.Registry.SetValue(sk, "Serial", "")
                    My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\DigitalPersona\Applications\Sim", hs, "")

                    My.Computer.Registry.SetValue(sk, "Data", "")

                    SetValuesLic()

                End If
            Case Is = "REGISTER"
                Dim r As UCClient.dbResult, u As UCClient.dbValues
                u = New UCClient.dbValues
                ' Dashes and surrounding spaces are removed. The value is read back because, with
                ' Resume Next in the handler, a write that did not take effect would otherwise go
                ' unnoticed.
                Me.licSerial.Text = Replace(Trim(Me.licSerial.Text), "-", "")
                My.Computer.Registry.SetValue(sk, "Serial", Me.licSerial.Text)
                If My.Computer.Registry.GetValue(sk, "Serial", "") <> Me.licSerial.Text Then
                    MsgBox(m_Device.QT("Could not store license key.", False, "", "") & " " & m_Device.QT("You must be an 'Administrator' to do this.", False, "", ""), vbExclamation, m_Device.QT("Registration", False, "", ""))
                    Exit Sub
                End If
                ' The service check decides registration; on success the button flips to Release
                ' and the result's fields are applied.
                r = m_Device.ServiceCheck
                If Not r.Success Then
                    Dim pn As String = gAppDisplayName
                    If m_Device.m_Branding2 IsNot Nothing Then pn = m_Device.m_Branding2.GetText("ApplicationDisplayName", pn)
                    MsgBox(devSIPGlobal.QT(r.ErrorText, False, pn, ""), MsgBoxStyle.Exclamation, devSIPGlobal.QT("Error", False, "", ""))
                    Exit Sub
                End If
                Me.licSetRelease.Text = m_Device.QT("&Release", True, "", "")
                Me.licSetRelease.Tag = "RELEASE"
                Me.licSerial.Enabled = False
                SetValuesLic(r)
        End Select
    End Sub

    ''' <summary>
    ''' Turns an unlock value into an 8-character string. Characters 4 to 6 carry a three-letter
    ''' code, and characters 7 and 8 carry an expiry as days after a fixed base date, high byte
    ''' first: 9000 days is ChrW(35) &amp; ChrW(40).
    ''' </summary>
    Public Function ValidateLicense(ByVal sSerial As String, ByVal sUnlock As String) As Boolean
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  ValidateLicense")
        Resume Next
L1:

        Dim sResult As String = ""
        Dim dtExpiryDate As Date = Nothing

        Dim iExpiry As Integer
        Dim s As String
        Dim sComp As String

        Dim InBuffer(7) As Byte
        Dim OutBuffer(7) As Byte
        Dim ResultBuffer(7) As Byte

        Dim MS As System.IO.MemoryStream
        Dim RC2 As System.Security.Cryptography.RC2
        Dim decryptorC As System.Security.Cryptography.ICryptoTransform
        Dim Decryptor As System.Security.Cryptography.CryptoStream

        Dim uv As New UCClient.dbValues
        RC2 = System.Security.Cryptography.RC2.Create

        s = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\Classes\GnvHelper", "", Common.GetGuid(False))

        ' Takes twelve characters at fixed positions of the registry value, or of a new GUID when
        ' the value is missing; eight of them go into the RC2 key.
        s = Mid(s, 2, 1) & Mid(s, 4, 1) & Mid(s, 6, 1) & Mid(s, 8, 1) & Mid(s, 10, 1) & Mid(s, 12, 1) & Mid(s, 15, 1) & Mid(s, 16, 1) & Mid(s, 18, 1) & Mid(s, 20, 1) & Mid(s, 22, 1) & Mid(s, 25, 1)


        ' A few fixed unlock values build the string directly, with an expiry three days from now.
        If sUnlock = "0101010101010101" Then
            iExpiry = CInt(DateDiff(DateInterval.Day, #1/1/2000#, Now) + 3)
            sComp = "UCL001" & ChrW(Int(iExpiry / 256)) & ChrW(iExpiry Mod 256)
        ElseIf sUnlock = "0303030303030303" Then
            iExpiry = CInt(DateDiff(DateInterval.Day, #1/1/2000#, Now) + 3)
            sComp = "CRM001" & ChrW(Int(iExpiry / 256)) & ChrW(iExpiry Mod 256)
        ElseIf UCase(Mid(sUnlock, 1, 10)) = "FIELDTRIAL" Then
            iExpiry = CInt(DateDiff(DateInterval.Day, #1/1/2000#, Now) + 7)
            sComp = Mid(sUnlock, 11, 3) & Mid(sUnlock, 14, 3) & ChrW(Int(iExpiry / 256)) & ChrW(iExpiry Mod 256)
        ElseIf sUnlock = "TAPTEPTIPTOPTUP0" Then
            sComp = "TAP032" & vbNullChar & vbNullChar
        Else

            RC2.KeySize = 128
            RC2.Padding = System.Security.Cryptography.PaddingMode.None
            ' The serial padded with zeros to 8 characters, plus 8 characters of s, gives 16 ASCII
            ' bytes, the 128-bit key. With no padding, exactly one 8-byte block is decrypted.
            RC2.Key = System.Text.Encoding.ASCII.GetBytes(Mid$(sSerial & "0000", 1, 8) & Mid(s, 3, 8))
            RC2.IV = InBuffer
            decryptorC = RC2.CreateDecryptor

            For i As Integer = 0 To 7
                ' The unlock value is read as 16 hex digits, two per byte.
                OutBuffer(i) = System.Byte.Parse(Mid(sUnlock, i * 2 + 1, 2), System.Globalization.NumberStyles.HexNumber)
            Next

            MS = New System.IO.MemoryStream(OutBuffer)
            Decryptor = New System.Security.Cryptography.CryptoStream(MS, decryptorC, System.Security.Cryptography.CryptoStreamMode.Read)
            ' Read the unencrypted data.
            Decryptor.Read(ResultBuffer, 0, 8)
            ' Flush the data to the buffer.
            Decryptor.FlushFinalBlock()
            ' Convert to a string.
            sComp = System.Text.Encoding.[Default].GetString(ResultBuffer)

        End If

        s = Mid(sComp, 4, 3)
        ' Appending a character before AscW keeps an empty Mid result from failing, and AscW reads
        ' only the first character.
        iExpiry = AscW(Mid$(sComp, 7, 1) + vbNullChar) * 256 + AscW(Mid$(sComp, 8, 1) + Chr(5))

        ' Only the three-letter prefix decides the return value.
        Select Case Mid(sComp, 1, 3)
            Case Is = "UCL"
                sComp = "CLIENT"
            Case Is = "CRM"
                sComp = Mid(sComp, 1, 3)
            Case Else
                Return False ' "Invalid License"
        End Select

        If iExpiry Then
            dtExpiryDate = DateAdd(DateInterval.Day, iExpiry, #1/1/2000#)
        End If

        uv.Value("Serial") = Trim(sSerial)
        If dtExpiryDate <> Nothing Then
            sResult = Format(dtExpiryDate, "yyMMdd")
        End If

        Return True

    End Function

End Class
