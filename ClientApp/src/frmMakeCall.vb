''' <summary>
''' The make-call dialog, or with a feature code (e.g. "Forward") the feature dialog: the number is
''' dialled, or the feature set to it (an empty number switches the feature off).
''' </summary>
Public Class frmMakeCall
    Inherits FormWithHelp1

    Public txtNumber As New TextBox
    Public WithEvents btnOK As New Button
    Private m_Feature As String = ""

    Public Sub New()
        Name = "frmMakeCall"
        Size = New Size(300, 120)
        txtNumber.SetBounds(8, 12, 180, 22)
        btnOK.SetBounds(196, 10, 80, 26)
        Controls.AddRange({txtNumber, btnOK})
        AcceptButton = btnOK
    End Sub

    ''' <summary>sParam: the verb's parameter, with its closing ")": empty to call, a feature code otherwise.</summary>
    Public Sub ShowMakeCall(sParam As String)
        m_Feature = Replace(sParam, ")", "")
        Text = IIf(Len(m_Feature) = 0, QT("Make Call"), QT("Call Forwarding"))
        btnOK.Text = IIf(Len(m_Feature) = 0, QT("Call"), QT("Set"))
        Show()
        Activate()
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        Dim xResult As dbResult
        If Len(m_Feature) = 0 Then
            xResult = gDevice.MakeCall(DigitsOnly(txtNumber.Text, True))
        Else
            xResult = gDevice.Feature(m_Feature, DigitsOnly(txtNumber.Text, True))
        End If
        If xResult.Success Then Close() Else MsgBox(xResult.ErrorText & " " & xResult.ErrorCode, MsgBoxStyle.Exclamation, Text)
    End Sub
End Class

''' <summary>The keypad: each key (and the digits it is opened with) is sent on the active call.</summary>
Public Class frmDtmf
    Inherits Form

    Public txtDigits As New TextBox

    Public Sub New()
        Name = "frmDtmf"
        Text = QT("Keypad")
        FormBorderStyle = FormBorderStyle.FixedToolWindow
        ClientSize = New Size(156, 196)
        txtDigits.SetBounds(4, 4, 148, 22)
        txtDigits.ReadOnly = True
        Controls.Add(txtDigits)
        Dim sKeys As String = "123456789*0#"
        For i As Integer = 0 To 11
            Dim btn As New Button
            btn.Text = Mid(sKeys, i + 1, 1)
            btn.SetBounds(4 + (i Mod 3) * 50, 30 + (i \ 3) * 40, 48, 38)
            AddHandler btn.Click, Sub(s, e) Send(CType(s, Button).Text)
            Controls.Add(btn)
        Next
    End Sub

    Public Sub Send(sDigits As String)
        If Len(sDigits) = 0 Then Exit Sub
        txtDigits.AppendText(sDigits)
        gDevice.SendDTMF("*", sDigits)
    End Sub
End Class
