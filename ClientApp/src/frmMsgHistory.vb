''' <summary>The messages of the program's device, newest first; a double-click opens the conversation.</summary>
Public Class frmMsgHistory
    Inherits FormWithHelp1

    Public WithEvents lvMessages As New ListView

    Public Sub New()
        ' FormWithHelp1.GetHelpId maps this Name to the message history page.
        Name = "frmMsgHistory"
        Text = QT("Messaging")
        Size = New Size(480, 400)
        lvMessages.View = View.Details
        lvMessages.FullRowSelect = True
        lvMessages.Dock = DockStyle.Fill
        lvMessages.Columns.Add(QT("From"), 120)
        lvMessages.Columns.Add(QT("To"), 120)
        lvMessages.Columns.Add(QT("Message"), 220)
        Controls.Add(lvMessages)
    End Sub

    Private Sub frmMsgHistory_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' An empty Filter packet is passed, and a missing or failed result leaves the list empty.
        Dim xResult As dbResult = gDevice.GetMessages(New dbPacket("Filter"), 100)
        If xResult Is Nothing OrElse Not xResult.Success Then Exit Sub
        For Each xMessage As dbPacket In xResult.Entities
            ' Tag keeps the whole message packet so the double-click can hand it to the chat.
            lvMessages.Items.Add(New ListViewItem({xMessage.Value("CreateUser\ShortName"), xMessage.Value("Destination"), xMessage.Value("Text")})).Tag = xMessage
        Next
    End Sub

    Private Sub lvMessages_DoubleClick(sender As Object, e As EventArgs) Handles lvMessages.DoubleClick
        ' A double-click with no row selected does nothing.
        If lvMessages.SelectedItems.Count = 0 Then Exit Sub
        Dim frm As New frmChat
        frm.Show()
        ' The chat replies to the message's Destination, or to its sender when the message has
        ' none.
        frm.Initialize(CType(lvMessages.SelectedItems(0).Tag, dbPacket))
    End Sub
End Class
