''' <summary>A conversation: the message it was opened with, and a box to send another to its Destination.</summary>
Public Class frmChat
    Inherits FormWithHelp1

    Public txtHistory As New TextBox
    Public txtMessage As New TextBox
    Public WithEvents btnSend As New Button
    Private m_Destination As String = ""

    Public Sub New()
        ' FormWithHelp1.GetHelpId maps this Name to the chat help page.
        Name = "frmChat"
        Text = QT("Chat")
        Size = New Size(400, 360)
        txtHistory.Multiline = True
        txtHistory.ReadOnly = True
        txtHistory.SetBounds(8, 8, 370, 240)
        txtMessage.SetBounds(8, 256, 280, 60)
        txtMessage.Multiline = True
        btnSend.SetBounds(296, 256, 82, 28)
        btnSend.Text = QT("Send")
        Controls.AddRange({txtHistory, txtMessage, btnSend})
    End Sub

    ''' <summary>xValues: Destination (else the sender, CreateUser\ShortName) and the message's Text.</summary>
    Public Sub Initialize(xValues As dbPacket)
        ' A Nothing packet is replaced by an empty one, which leaves no destination and no history
        ' line.
        If xValues Is Nothing Then xValues = New dbPacket
        ' Without a Destination, replies go back to the message's sender.
        m_Destination = xValues.Value("Destination", xValues.Value("CreateUser\ShortName"))
        Text = QT("Chat") & ": " & m_Destination
        ' Only a message with text is shown, prefixed with its sender's ShortName.
        If Len(xValues.Value("Text")) > 0 Then txtHistory.AppendText(xValues.Value("CreateUser\ShortName") & ": " & xValues.Value("Text") & vbCrLf)
    End Sub

    Private Sub btnSend_Click(sender As Object, e As EventArgs) Handles btnSend.Click
        Dim xMessage As New dbPacket("Message")
        xMessage.Value("Text") = txtMessage.Text
        ' On failure the text stays in the box and nothing is added to the history, so it can be
        ' sent again.
        If gDevice.SendMessage(m_Destination, xMessage).Success Then
            txtHistory.AppendText(QT("Me") & ": " & txtMessage.Text & vbCrLf)
            txtMessage.Clear()
        End If
    End Sub
End Class
