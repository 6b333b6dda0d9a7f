' Shows a single contact in an editing form and sends changes, deletions, dial requests and link
' openings to the shared Device object. The caller sets Id, or a prepared Packet, together with
' m_device before the form loads. Load fetches the record and chooses editable or read-only mode
' from its Source value. The Save and Delete buttons pass Id back to the device and close the form
' only when the device reports success. Each handler routes errors to Common.DealError and then
' resumes at the next statement.
Imports UCClient

Public Class frmContact

    'DISPLAY / fill box with contacts info
    Private Sub frmContact_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' The GoTo skips the handler block during normal flow; an error logs its description and
        ' then continues with the statement after the one that failed.
        On Error GoTo L0
        GoTo L1
L0:     Common.DealError(Err.Description & "  @  frmContact.Load")
        Resume Next
L1:

        Dim lid As String
        Dim lBusiness As Boolean
        Dim lGroup As Boolean
        Dim lPersonal As Boolean
        Dim lEditable As Boolean
        Dim lControl As Object
        Dim lSubControl As Object
        Dim lPacket As dbPacket
        Dim lResult As dbResult

        ' A non-empty Id replaces any caller-supplied Packet with the stored record.
        If Len(Id) > 0 Then
            lResult = m_device.GetContactData("Contact", Id)
            Packet = lResult.Packet
        End If
        If Packet Is Nothing Then Packet = New dbPacket

        ' Each Source value maps to at most one flag; any other value, including an empty one,
        ' makes the contact editable.
        lBusiness = UCase(Packet.Value("Source")) = "COMMON"
        lGroup = UCase(Packet.Value("Source")) = "ENTERPRISE" Or UCase(Packet.Value("Source")) = "GROUP"
        lPersonal = UCase(Packet.Value("Source")) = "PERSONAL"
        lEditable = Not (lBusiness Or lGroup Or lPersonal)

        inpType.Items.Clear()
        If Not m_Translate Is Nothing Then m_Translate.TranslateComponent(Me)

        Dim lList As String
        Dim lItem As String
        lList = "Company,Contact,Individual"
        ' Non-personal contacts take their type list from Packet.Value with the default list
        ' passed as the second argument; personal contacts always get the three fixed types.
        If Not lPersonal Then lList = Packet.Value("Source", lList)

        ' Split always returns at least one item, so Items(0) further down exists. Each entry
        ' keeps the raw word as Id and a translated Name.
        For Each lItem In lList.Split(",")
            lPacket = New dbPacket
            lPacket.Value("Id") = lItem
            lPacket.ToStringName = "Name"
            lPacket.Value("Name") = m_device.QT(lItem, False, "", "")
            inpType.Items.Add(lPacket)
        Next

        ' Delete is enabled only for a record that was actually loaded by Id.
        If Not Packet Is Nothing AndAlso Packet.Valid Then

            btnDelete.Enabled = Len(Id) > 0

        Else

            ' A record requested by Id that came back invalid is shown as a placeholder whose name
            ' is "#" followed by the translated word for deleted.
            If Len(Id) > 0 Then
                Packet = New dbPacket("Values")
                Packet.Value("Id") = Id
                Packet.Value("Contact") = "#" & m_device.QT("Deleted", False, "", "")
            ElseIf Packet Is Nothing Then
                Packet = New dbPacket
            End If

        End If

        ' The fields below are read from the renamed packet.
        Packet.Rename("Values")

        Common.SetComboId(inpType, Packet.Value("Type", inpType.Items(0).Id))

        txtName.Text = Packet.Value("Contact")
        txtCompany.Text = Packet.Value("Company")
        txtDepartment.Text = Packet.Value("Department")
        txtPhone1.Text = Packet.Value("Telephone\#1")
        txtPhone2.Text = Packet.Value("Telephone\#2")
        txtPhone3.Text = Packet.Value("Telephone\#3")
        txtUserId.Text = Packet.Value("UserId")
        txtAddress.Text = Packet.Value("Address\Main\Street")
        txtTown.Text = Packet.Value("Address\Main\Town")
        txtZip.Text = Packet.Value("Address\Main\Postalcode")
        txtWeb.Text = Packet.Value("Web")
        txtEmail.Text = Packet.Value("Email")
        txtNotes.Text = Packet.Value("Notes")

        pnlAddress.Visible = lEditable
        pnlCompany.Visible = lEditable
        pnlDepartment.Visible = lGroup
        pnlEmail.Visible = lEditable Or lGroup
        pnlNotes.Visible = lEditable
        pnlPhone2.Visible = lGroup
        pnlPhone3.Visible = lGroup
        pnlPostcode.Visible = lEditable
        pnlTown.Visible = lEditable
        inpType.Enabled = lEditable
        pnlUserId.Visible = lGroup
        pnlWeb.Visible = lEditable

        ' The form height follows the bottom label, plus a margin of 100.
        pnlDock.Height = BottomLabel.Top
        Me.Height = pnlDock.Height + 100

        ' Business and group contacts open read-only, while personal and editable ones keep Save
        ' and Delete.
        If Not (lEditable Or lPersonal) Then

            btnSave.Visible = False
            btnDelete.Visible = False
            btnCancel.Text = m_device.QT("&Close", False, "", "")

            ' The loop is late-bound. Resume Next skips child controls without a ReadOnly property
            ' and any that fail, and the form's handler is restored afterward.
            On Error Resume Next

            For Each lControl In pnlDock.Controls
                For Each lSubControl In lControl.Controls
                    If Not lSubControl.GetType.GetProperty("ReadOnly") Is Nothing Then lSubControl.readonly = True
                Next
            Next

            On Error GoTo L0

        End If

    End Sub

    'PHONE / extension dial out via pabx
    Private Sub btnDial_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDial1.Click

        On Error GoTo L0
        GoTo L1
L0:     Common.DealError(Err.Description & "  @  frmContact.btnDial1_Click")
        Resume Next
L1:

        ' Dials exactly what is in the first phone box, with an empty second argument.
        m_device.MakeCall(txtPhone1.Text, "")

    End Sub
    Private Sub btnDial2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDial2.Click

        On Error GoTo L0
        GoTo L1
L0:     Common.DealError(Err.Description & "  @  frmContact.btnDial2_Click")
        Resume Next
L1:

        m_device.MakeCall(txtPhone2.Text, "")

    End Sub
    Private Sub btnDial3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDial3.Click

        On Error GoTo L0
        GoTo L1
L0:     Common.DealError(Err.Description & "  @  frmContact.btnDial3_Click")
        Resume Next
L1:

        m_device.MakeCall(txtPhone3.Text, "")

    End Sub

    'FORM / change screen according to what type of contact it is
    Private Sub inpType_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles inpType.SelectedIndexChanged

        On Error GoTo L0
        GoTo L1
L0:     Common.DealError(Err.Description & "  @  frmContact.inpType_SelectedIndexChanged")
        Resume Next
L1:

        ' This runs on top of the panel visibility set in Load. An Id that matches none of the
        ' three cases leaves every panel as it was.
        Select Case UCase((CType(inpType.SelectedItem, dbPacket).Id) & "")
            Case "COMPANY"
                pnlName.Visible = False
                pnlCompany.Visible = True
                pnlWeb.Visible = True
                pnlEmail.Visible = False
            Case "CONTACT"
                pnlName.Visible = True
                pnlCompany.Visible = True
                pnlWeb.Visible = True
                pnlEmail.Visible = True
            Case "INDIVIDUAL"
                pnlName.Visible = True
                pnlCompany.Visible = False
                pnlEmail.Visible = True
                pnlWeb.Visible = False
        End Select

    End Sub

    'CANCEL / cancel edit of the contact
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click

        On Error GoTo L0
        GoTo L1
L0:     Common.DealError(Err.Description & "  @  frmContact.btnCancel_Click")
        Resume Next
L1:

        Me.Close()

    End Sub

    'SAVE / save and close editing contact
    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click

        On Error GoTo L0
        GoTo L1
L0:     Common.DealError(Err.Description & "  @  frmContact.btnSave_Click")
        Resume Next
L1:

        Dim lPacket As dbValues
        Dim lResult As dbResult

        ' Edits go into an element taken from the loaded packet. Department, UserId and phones 2
        ' and 3 are not written, so they keep their loaded values.
        lPacket = Packet.XmlElement("")

        ' The record's Id is cleared inside the payload because it is passed to Save as a separate
        ' argument.
        lPacket.Value("Id") = ""
        lPacket.Value("Type", True) = inpType.SelectedItem.Id
        lPacket.Value("Contact", True) = txtName.Text
        lPacket.Value("Company", True) = txtCompany.Text
        ' The first number goes back where it was read from, whatever its name.
        lPacket.Value(IIf(Packet.HasValue("Telephone\#1"), "Telephone\#1", "Telephone\Phone1"), True) = txtPhone1.Text
        lPacket.Value("Address\Main\Street", True) = txtAddress.Text
        lPacket.Value("Address\Main\Town", True) = txtTown.Text
        lPacket.Value("Address\Main\PostalCode", True) = txtZip.Text
        lPacket.Value("Web", True) = txtWeb.Text
        lPacket.Value("Email", True) = txtEmail.Text
        lPacket.Value("Notes", True) = txtNotes.Text
        lPacket.Value("DisplayName") = ""

        lPacket.Rename("Values")

        ' A blank Id is passed through unchanged to the device's Save.
        lResult = m_device.Save("Contact", Id, lPacket)

        If lResult.Success Then
            ' Only the payload receives the new Id; the form's Id field stays as it was.
            lPacket.Value("Id") = lResult.Packet.Id
            Me.Close()
        Else
            ' On failure the form stays open with its edits intact.
            MsgBox(m_device.QT("Could not save contact", False, "", "") & ": " & lResult.ErrorText, MsgBoxStyle.Exclamation, m_device.QT("Contact", False, "", ""))
        End If

    End Sub

    'DELETE / delete contact
    Private Sub btnDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDelete.Click

        On Error GoTo L0
        GoTo L1
L0:     Common.DealError(Err.Description & "  @  frmContact.btnDelete_Click")
        Resume Next
L1:

        ' DefaultButton2 makes No the default, so pressing Enter does not delete.
        If MsgBox(m_device.QT("Are you sure you want to delete?", False, "", ""), MsgBoxStyle.YesNo Or MsgBoxStyle.Question Or MsgBoxStyle.DefaultButton2, m_device.QT("Contact", False, "", "")) = MsgBoxResult.Yes Then
            Dim lResult As dbResult
            lResult = m_device.Delete("Contact", Id)
            If lResult.Success Then
                Me.Close()
            Else
                MsgBox(m_device.QT("Could not delete contact", False, "", "") & ": " & lResult.ErrorText, MsgBoxStyle.Exclamation, m_device.QT("Contact", False, "", ""))
            End If
        End If

    End Sub

    'WEB / open web browser with appropriate url
    Private Sub btnWeb_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnWeb.Click, btnZip.Click, btnEmail.Click

        On Error GoTo L0
        GoTo L1
L0:     Common.DealError(Err.Description & "  @  frmContact.btnWeb_Click")
        Resume Next
L1:

        Dim lLink As String
        lLink = ""

        ' One handler serves three buttons and picks the link by the sender's name, compared in
        ' upper case.
        Select Case UCase(sender.name)
            Case "BTNWEB"
                lLink = txtWeb.Text
                If Len(lLink) > 0 And UCase(Mid(lLink, 1, 7)) <> "HTTP://" And UCase(Mid(lLink, 1, 8)) <> "HTTPS://" Then lLink = "HTTP://" & lLink
            Case "BTNEMAIL"
                lLink = txtEmail.Text
                If Len(lLink) > 0 Then lLink = "mailto:" & lLink
            Case "BTNZIP"
                lLink = txtZip.Text
                ' The postcode is URL-encoded before it is added to a map search query, so "AB1
                ' 2CD" becomes "AB1+2CD".
                If Len(lLink) > 0 Then lLink = "http://maps.yahoo.com/#mvt=m&zoom=17&q1=" & System.Web.HttpUtility.UrlEncode(lLink)
        End Select

        ' Empty fields open nothing; otherwise the shell opens the link with its default handler.
        If Len(lLink) > 0 Then Process.Start(lLink)

    End Sub

    'PROPERTIES
    Public Id As String = ""
    ''' <summary>
    ''' This can be pre-filled for a new contact, but it is replaced whenever Id is set.
    ''' </summary>
    Public Packet As dbPacket = Nothing
    ''' <summary>
    ''' This must be set before Load, because translation, loading, saving, deleting and dialing all
    ''' go through it.
    ''' </summary>
    Public m_device As Device
    ''' <summary>
    ''' Optional; when present, it translates the form's components during Load.
    ''' </summary>
    Friend m_Translate As Translation = Nothing

End Class
