''' <summary>
''' The configuration dialog: it hosts the dial account's configuration control, which reaches the
''' licence-mode combo (cmbmode) and ShowAudio through its ParentForm; OK stores the control's values.
''' </summary>
Public Class frmConfig
    Inherits FormWithHelp1

    Public cmbmode As New ComboBox
    Public pnlAudio As New Panel
    Public WithEvents btnOK As New Button
    Public WithEvents btnAudio As New Button
    Private m_Control As Control

    Public Sub New()
        Name = "frmConfig"
        Text = QT("Configuration")
        Size = New Size(560, 520)
        cmbmode.SetBounds(8, 8, 240, 22)
        cmbmode.DropDownStyle = ComboBoxStyle.DropDownList
        pnlAudio.SetBounds(8, 400, 430, 30)
        btnAudio.SetBounds(0, 0, 160, 26)
        btnAudio.Text = QT("Audio devices")
        pnlAudio.Controls.Add(btnAudio)
        pnlAudio.Visible = False
        btnOK.SetBounds(450, 440, 80, 26)
        btnOK.Text = QT("OK")
        Controls.AddRange({cmbmode, pnlAudio, btnOK})
        m_Control = TryCast(gDevice.GetProperty("ConfigurationControl"), Control)
        If m_Control Is Nothing Then Exit Sub
        m_Control.SetBounds(8, 36, 530, 360)
        Controls.Add(m_Control)
        ' The control fills its lists asynchronously (BeginInvoke), which takes its handle.
        AddHandler m_Control.HandleCreated, Sub() CObj(m_Control).SetValues(gDevice.GetProperty("Configuration"))
    End Sub

    Public Sub ShowAudio(bShow As Boolean)
        pnlAudio.Visible = bShow
    End Sub

    ''' <summary>The dial account's audio dialog; what it returns is kept in the user's settings.</summary>
    Private Sub btnAudio_Click(sender As Object, e As EventArgs) Handles btnAudio.Click
        Dim xAudio As dbPacket = gDevice.GetProperty("AudioConfiguration")
        If xAudio Is Nothing Then Exit Sub
        xUserSettings.SubPacket("Audio", True) = xAudio
        IO.File.WriteAllText(gSettingsFile, xCombinedSettings.OuterXml)
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        If m_Control IsNot Nothing Then SaveAccount(CObj(m_Control).GetValues())
        Close()
    End Sub
End Class
