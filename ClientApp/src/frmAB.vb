Imports UCClient.Interfaces

''' <summary>The address book: searches the accounts' contacts for the words in txtWho (the advanced panel chooses the account).</summary>
Public Class frmAB
    Inherits FormWithHelp1

    Public lForm As New Label
    Public txtWho As New TextBox
    Public WithEvents btnSearch As New Button
    Public pnlAdvanced As New ctlExpander
    Public cmbDevice As New ComboBox
    Public ABResults As New ctlABResults

    Public Sub New()
        ' Name also picks the help page: FormWithHelp1.GetHelpId maps FRMAB to the address book
        ' page.
        Name = "frmAB"
        Text = QT("Address Book")
        Size = New Size(480, 400)
        lForm.SetBounds(8, 8, 440, 20)
        lForm.Text = Text
        txtWho.SetBounds(8, 32, 340, 22)
        txtWho.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        btnSearch.SetBounds(356, 31, 90, 24)
        btnSearch.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        btnSearch.Text = QT("Search")
        ' Pressing Enter in txtWho runs the search through the accept button.
        AcceptButton = btnSearch
        pnlAdvanced.SetBounds(8, 60, 440, 30)
        ' With txtWho's anchors, the hidden panel widens with the form just as the search box
        ' does.
        pnlAdvanced.Anchor = txtWho.Anchor
        cmbDevice.SetBounds(0, 2, 300, 22)
        cmbDevice.DropDownStyle = ComboBoxStyle.DropDownList
        pnlAdvanced.Controls.Add(cmbDevice)
        ' The results start at 64, over the hidden advanced panel (rows 60 to 90).
        ' ctlExpander.Expand moves them below it once the panel is shown.
        ABResults.SetBounds(8, 64, 440, 280)
        ABResults.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.AddRange({lForm, txtWho, btnSearch, pnlAdvanced, ABResults})
        ' Every account that keeps contacts, each as a packet with its Id (see SetComboId).
        Dim xAll As New dbPacket("Device", "Name=" & QT("All"))
        xAll.ToStringName = "Name"
        cmbDevice.Items.Add(xAll)
        ' An account gets an entry only if AccountManagement lists it for IDeviceContacts. This is
        ' the same set ctlABResults.Initialize searches when it is given Nothing.
        For Each oAccount As IDevice In New AccountManagement("IDeviceContacts")
            Dim xItem As New dbPacket("Device")
            xItem.Value("Id") = oAccount.Id
            ' Appending an empty string turns a missing DisplayName into empty text, so the next
            ' line can fall back to the Id.
            xItem.Value("Name") = oAccount.GetProperty("DisplayName") & ""
            If Len(xItem.Value("Name")) = 0 Then xItem.Value("Name") = oAccount.Id
            xItem.ToStringName = "Name"
            cmbDevice.Items.Add(xItem)
        Next
        cmbDevice.SelectedIndex = 0
    End Sub

    Private Sub frmAB_Load(sender As Object, e As EventArgs) Handles Me.Load
        RestoreLocation(Me)
    End Sub

    Private Sub frmAB_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        SaveLocation(Me)
    End Sub

    Public Sub btnSearch_Click(sender As Object, e As EventArgs) Handles btnSearch.Click
        Dim oDevice As IDevice = Nothing
        ' With no selection oDevice stays Nothing, which makes ABResults search every contact
        ' account. Otherwise the selected packet's Id is resolved by GetDevice.
        If cmbDevice.SelectedItem IsNot Nothing Then oDevice = GetDevice(CType(cmbDevice.SelectedItem, dbPacket).Id)
        ' Spaces around the words are trimmed before they become the Who filter.
        ABResults.Initialize(oDevice, New dbFilter("Who", Trim(txtWho.Text)))
    End Sub
End Class

''' <summary>A panel that shows its controls once expanded.</summary>
Public Class ctlExpander
    Inherits Panel

    Public Sub New()
        ' The panel starts hidden, so its controls (the account combo) stay out of view until
        ' Expand.
        Visible = False
    End Sub

    Public Sub Expand()
        Visible = True
        ' The results move down below the panel.
        For Each ctl As Control In Parent.Controls
            ' Only results whose top is above the panel's bottom move, and they shrink by the
            ' distance moved so their bottom edge stays put. Example: panel 60+30 gives Bottom 90,
            ' so results at 64 that are 280 high become top 94 and 250 high.
            If TypeOf ctl Is ctlABResults AndAlso ctl.Top < Bottom Then ctl.SetBounds(ctl.Left, Bottom + 4, ctl.Width, ctl.Height - (Bottom + 4 - ctl.Top))
        Next
    End Sub
End Class

''' <summary>The contacts that the accounts (or one account) find for a filter.</summary>
Public Class ctlABResults
    Inherits ListView

    Public Sub New()
        View = View.Details
        FullRowSelect = True
        Columns.Add(QT("Name"), 200)
        Columns.Add(QT("Telephone"), 200)
    End Sub

    ''' <summary>Searches oDevice, or with Nothing every account that keeps contacts.</summary>
    Public Sub Initialize(oDevice As IDevice, xFilter As dbFilter)
        Items.Clear()
        ' A single chosen account is wrapped in a one-item array, so both cases run through the
        ' same loop.
        Dim oAccounts As IEnumerable = If(oDevice Is Nothing, New AccountManagement("IDeviceContacts"), {oDevice})
        For Each oAccount As IDevice In oAccounts
            Dim xResult As dbResult = oAccount.Search("Contact", xFilter)
            ' A missing or failed result skips only that account; the others are still searched.
            If xResult Is Nothing OrElse Not xResult.Success Then Continue For
            For Each xContact As dbPacket In xResult.Entities
                ' A Telephone packet holds a number in each child: they are shown apart.
                Dim sTel As String = ""
                For Each xPhone As dbPacket In xContact.SubPacket("Telephone")
                    ' Example: the children 201, an empty one and 555 give "201, 555".
                    If Len(xPhone.InnerText) > 0 Then sTel &= IIf(Len(sTel) > 0, ", ", "") & xPhone.InnerText
                Next
                ' With no child numbers, the contact's own Telephone value is used, then
                ' DisplayTel.
                If Len(sTel) = 0 Then sTel = xContact.Value("Telephone", xContact.Value("DisplayTel"))
                Items.Add(New ListViewItem({xContact.Value("DisplayName", xContact.Value("Name")), sTel}))
            Next
        Next
    End Sub
End Class
