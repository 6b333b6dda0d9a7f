<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ConfigControl
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then components.Dispose()
        Finally
            MyBase.Dispose(disposing)
            m_Quit = True
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <Global.System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.txtDevice = New System.Windows.Forms.TextBox
        Me.ELabel = New System.Windows.Forms.Label
        Me.txtServer = New System.Windows.Forms.TextBox
        Me.SLabel = New System.Windows.Forms.Label
        Me.txtPassword = New System.Windows.Forms.TextBox
        Me.PLabel = New System.Windows.Forms.Label
        Me.locArea = New System.Windows.Forms.ComboBox
        Me.lLocArea = New System.Windows.Forms.Label
        Me.locCountry = New System.Windows.Forms.ComboBox
        Me.Label49 = New System.Windows.Forms.Label
        Me.Label50 = New System.Windows.Forms.Label
        Me.Label47 = New System.Windows.Forms.Label
        Me.Label1 = New System.Windows.Forms.Label
        Me.picSerialValid = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.licSerial = New System.Windows.Forms.TextBox
        Me.Label3 = New System.Windows.Forms.Label
        Me.SerValid = New System.Windows.Forms.Label
        Me.cmbDirectoryMode = New System.Windows.Forms.ComboBox
        Me.lDirectoryMode = New System.Windows.Forms.Label
        Me.pnlHosted = New System.Windows.Forms.Panel
        Me.chkSoftphone = New System.Windows.Forms.CheckBox
        Me.cmbMethod = New System.Windows.Forms.ComboBox
        Me.lMethod = New System.Windows.Forms.Label
        Me.pnlTapi = New System.Windows.Forms.Panel
        Me.tapConfigure = New System.Windows.Forms.Button
        Me.tapDevice = New System.Windows.Forms.ComboBox
        Me.Label6 = New System.Windows.Forms.Label
        Me.licSetRelease = New System.Windows.Forms.Button
        Me.pnlLocation = New System.Windows.Forms.Panel
        Me.pnlHosted.SuspendLayout()
        Me.pnlTapi.SuspendLayout()
        Me.pnlLocation.SuspendLayout()
        Me.SuspendLayout()
        '
        'txtDevice
        '
        Me.txtDevice.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtDevice.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.txtDevice.Location = New System.Drawing.Point(115, 64)
        Me.txtDevice.Name = "txtDevice"
        Me.txtDevice.Size = New System.Drawing.Size(257, 23)
        Me.txtDevice.TabIndex = 9
        '
        'ELabel
        '
        Me.ELabel.AutoSize = True
        Me.ELabel.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.ELabel.Location = New System.Drawing.Point(0, 67)
        Me.ELabel.Name = "ELabel"
        Me.ELabel.Size = New System.Drawing.Size(60, 15)
        Me.ELabel.TabIndex = 8
        Me.ELabel.Text = "E&xtension:"
        '
        'txtServer
        '
        Me.txtServer.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtServer.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.txtServer.Location = New System.Drawing.Point(115, 35)
        Me.txtServer.Name = "txtServer"
        Me.txtServer.Size = New System.Drawing.Size(257, 23)
        Me.txtServer.TabIndex = 7
        '
        'SLabel
        '
        Me.SLabel.AutoSize = True
        Me.SLabel.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.SLabel.Location = New System.Drawing.Point(0, 38)
        Me.SLabel.Name = "SLabel"
        Me.SLabel.Size = New System.Drawing.Size(105, 15)
        Me.SLabel.TabIndex = 6
        Me.SLabel.Text = "&Telephone system:"
        '
        'txtPassword
        '
        Me.txtPassword.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtPassword.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.txtPassword.Location = New System.Drawing.Point(115, 93)
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.Size = New System.Drawing.Size(257, 23)
        Me.txtPassword.TabIndex = 11
        Me.txtPassword.UseSystemPasswordChar = True
        '
        'PLabel
        '
        Me.PLabel.AutoSize = True
        Me.PLabel.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.PLabel.Location = New System.Drawing.Point(0, 96)
        Me.PLabel.Name = "PLabel"
        Me.PLabel.Size = New System.Drawing.Size(60, 15)
        Me.PLabel.TabIndex = 10
        Me.PLabel.Text = "&Password:"
        '
        'locArea
        '
        Me.locArea.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.locArea.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.SuggestAppend
        Me.locArea.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.ListItems
        Me.locArea.FormattingEnabled = True
        Me.locArea.Location = New System.Drawing.Point(88, 66)
        Me.locArea.Name = "locArea"
        Me.locArea.Size = New System.Drawing.Size(284, 23)
        Me.locArea.TabIndex = 17
        '
        'lLocArea
        '
        Me.lLocArea.AutoSize = True
        Me.lLocArea.Location = New System.Drawing.Point(0, 68)
        Me.lLocArea.Name = "lLocArea"
        Me.lLocArea.Padding = New System.Windows.Forms.Padding(0, 3, 0, 0)
        Me.lLocArea.Size = New System.Drawing.Size(63, 18)
        Me.lLocArea.TabIndex = 16
        Me.lLocArea.Text = "&Area code:"
        '
        'locCountry
        '
        Me.locCountry.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.locCountry.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.SuggestAppend
        Me.locCountry.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.ListItems
        Me.locCountry.FormattingEnabled = True
        Me.locCountry.Location = New System.Drawing.Point(88, 39)
        Me.locCountry.Name = "locCountry"
        Me.locCountry.Size = New System.Drawing.Size(284, 23)
        Me.locCountry.TabIndex = 15
        '
        'Label49
        '
        Me.Label49.AutoSize = True
        Me.Label49.Location = New System.Drawing.Point(0, 42)
        Me.Label49.Name = "Label49"
        Me.Label49.Padding = New System.Windows.Forms.Padding(0, 3, 0, 0)
        Me.Label49.Size = New System.Drawing.Size(53, 18)
        Me.Label49.TabIndex = 14
        Me.Label49.Text = "&Country:"
        '
        'Label50
        '
        Me.Label50.AutoSize = True
        Me.Label50.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.Label50.Location = New System.Drawing.Point(0, 9)
        Me.Label50.Name = "Label50"
        Me.Label50.Padding = New System.Windows.Forms.Padding(0, 3, 0, 0)
        Me.Label50.Size = New System.Drawing.Size(111, 18)
        Me.Label50.TabIndex = 12
        Me.Label50.Text = "Select your location"
        '
        'Label47
        '
        Me.Label47.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label47.BackColor = System.Drawing.Color.Silver
        Me.Label47.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.Label47.Location = New System.Drawing.Point(0, 0)
        Me.Label47.Name = "Label47"
        Me.Label47.Size = New System.Drawing.Size(372, 1)
        Me.Label47.TabIndex = 52
        '
        'Label1
        '
        Me.Label1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label1.BackColor = System.Drawing.Color.Silver
        Me.Label1.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.Label1.Location = New System.Drawing.Point(0, 67)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(372, 1)
        Me.Label1.TabIndex = 58
        '
        'picSerialValid
        '
        Me.picSerialValid.BackColor = System.Drawing.Color.Transparent
        Me.picSerialValid.Location = New System.Drawing.Point(185, 34)
        Me.picSerialValid.Name = "picSerialValid"
        Me.picSerialValid.Size = New System.Drawing.Size(16, 16)
        Me.picSerialValid.TabIndex = 128
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(0, 30)
        Me.Label2.Name = "Label2"
        Me.Label2.Padding = New System.Windows.Forms.Padding(0, 3, 0, 0)
        Me.Label2.Size = New System.Drawing.Size(83, 18)
        Me.Label2.TabIndex = 14
        Me.Label2.Text = "Serial &number:"
        '
        'licSerial
        '
        Me.licSerial.Location = New System.Drawing.Point(115, 30)
        Me.licSerial.Name = "licSerial"
        Me.licSerial.Size = New System.Drawing.Size(89, 23)
        Me.licSerial.TabIndex = 15
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.Label3.Location = New System.Drawing.Point(1, -2)
        Me.Label3.Name = "Label3"
        Me.Label3.Padding = New System.Windows.Forms.Padding(0, 3, 0, 0)
        Me.Label3.Size = New System.Drawing.Size(291, 18)
        Me.Label3.TabIndex = 0
        Me.Label3.Text = "Enter your serial number below (leave blank for a trial)"
        '
        'SerValid
        '
        Me.SerValid.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SerValid.Location = New System.Drawing.Point(323, 10)
        Me.SerValid.Name = "SerValid"
        Me.SerValid.Padding = New System.Windows.Forms.Padding(0, 3, 0, 0)
        Me.SerValid.Size = New System.Drawing.Size(50, 35)
        Me.SerValid.TabIndex = 130
        Me.SerValid.TextAlign = System.Drawing.ContentAlignment.BottomLeft
        '
        'cmbDirectoryMode
        '
        Me.cmbDirectoryMode.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmbDirectoryMode.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.SuggestAppend
        Me.cmbDirectoryMode.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.ListItems
        Me.cmbDirectoryMode.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbDirectoryMode.FormattingEnabled = True
        Me.cmbDirectoryMode.Location = New System.Drawing.Point(115, 122)
        Me.cmbDirectoryMode.Name = "cmbDirectoryMode"
        Me.cmbDirectoryMode.Size = New System.Drawing.Size(257, 23)
        Me.cmbDirectoryMode.TabIndex = 13
        '
        'lDirectoryMode
        '
        Me.lDirectoryMode.AutoSize = True
        Me.lDirectoryMode.Location = New System.Drawing.Point(0, 122)
        Me.lDirectoryMode.Name = "lDirectoryMode"
        Me.lDirectoryMode.Padding = New System.Windows.Forms.Padding(0, 3, 0, 0)
        Me.lDirectoryMode.Size = New System.Drawing.Size(92, 18)
        Me.lDirectoryMode.TabIndex = 12
        Me.lDirectoryMode.Text = "&Directory mode:"
        '
        'pnlHosted
        '
        Me.pnlHosted.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pnlHosted.Controls.Add(Me.chkSoftphone)
        Me.pnlHosted.Controls.Add(Me.cmbMethod)
        Me.pnlHosted.Controls.Add(Me.lMethod)
        Me.pnlHosted.Controls.Add(Me.cmbDirectoryMode)
        Me.pnlHosted.Controls.Add(Me.SLabel)
        Me.pnlHosted.Controls.Add(Me.lDirectoryMode)
        Me.pnlHosted.Controls.Add(Me.txtServer)
        Me.pnlHosted.Controls.Add(Me.ELabel)
        Me.pnlHosted.Controls.Add(Me.txtDevice)
        Me.pnlHosted.Controls.Add(Me.PLabel)
        Me.pnlHosted.Controls.Add(Me.txtPassword)
        Me.pnlHosted.Location = New System.Drawing.Point(0, 72)
        Me.pnlHosted.Name = "pnlHosted"
        Me.pnlHosted.Size = New System.Drawing.Size(373, 173)
        Me.pnlHosted.TabIndex = 131
        Me.pnlHosted.Visible = False
        '
        'chkSoftphone
        '
        Me.chkSoftphone.AutoSize = True
        Me.chkSoftphone.Location = New System.Drawing.Point(115, 151)
        Me.chkSoftphone.Name = "chkSoftphone"
        Me.chkSoftphone.Size = New System.Drawing.Size(102, 19)
        Me.chkSoftphone.TabIndex = 14
        Me.chkSoftphone.Text = "Use s&oftphone"
        Me.chkSoftphone.UseVisualStyleBackColor = True
        '
        'cmbMethod
        '
        Me.cmbMethod.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmbMethod.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.SuggestAppend
        Me.cmbMethod.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.ListItems
        Me.cmbMethod.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbMethod.FormattingEnabled = True
        Me.cmbMethod.Location = New System.Drawing.Point(115, 6)
        Me.cmbMethod.Name = "cmbMethod"
        Me.cmbMethod.Size = New System.Drawing.Size(257, 23)
        Me.cmbMethod.TabIndex = 5
        '
        'lMethod
        '
        Me.lMethod.AutoSize = True
        Me.lMethod.Location = New System.Drawing.Point(0, 6)
        Me.lMethod.Name = "lMethod"
        Me.lMethod.Padding = New System.Windows.Forms.Padding(0, 3, 0, 0)
        Me.lMethod.Size = New System.Drawing.Size(52, 18)
        Me.lMethod.TabIndex = 4
        Me.lMethod.Text = "&Method:"
        '
        'pnlTapi
        '
        Me.pnlTapi.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pnlTapi.Controls.Add(Me.tapConfigure)
        Me.pnlTapi.Controls.Add(Me.tapDevice)
        Me.pnlTapi.Controls.Add(Me.Label6)
        Me.pnlTapi.Location = New System.Drawing.Point(0, 72)
        Me.pnlTapi.Name = "pnlTapi"
        Me.pnlTapi.Size = New System.Drawing.Size(373, 50)
        Me.pnlTapi.TabIndex = 132
        Me.pnlTapi.Visible = False
        '
        'tapConfigure
        '
        Me.tapConfigure.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tapConfigure.Enabled = False
        Me.tapConfigure.Image = My.Resources.Resources.DeviceDE16
        Me.tapConfigure.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.tapConfigure.Location = New System.Drawing.Point(267, 8)
        Me.tapConfigure.Name = "tapConfigure"
        Me.tapConfigure.Size = New System.Drawing.Size(105, 25)
        Me.tapConfigure.TabIndex = 17
        Me.tapConfigure.Text = "Confi&gure"
        Me.tapConfigure.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.tapConfigure.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.tapConfigure.UseVisualStyleBackColor = True
        '
        'tapDevice
        '
        Me.tapDevice.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tapDevice.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.SuggestAppend
        Me.tapDevice.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.ListItems
        Me.tapDevice.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.tapDevice.FormattingEnabled = True
        Me.tapDevice.Location = New System.Drawing.Point(115, 9)
        Me.tapDevice.Name = "tapDevice"
        Me.tapDevice.Size = New System.Drawing.Size(151, 23)
        Me.tapDevice.TabIndex = 11
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(0, 9)
        Me.Label6.Name = "Label6"
        Me.Label6.Padding = New System.Windows.Forms.Padding(0, 3, 0, 0)
        Me.Label6.Size = New System.Drawing.Size(45, 18)
        Me.Label6.TabIndex = 10
        Me.Label6.Text = "&Device:"
        '
        'licSetRelease
        '
        Me.licSetRelease.Image = My.Resources.Resources.License16
        Me.licSetRelease.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.licSetRelease.Location = New System.Drawing.Point(212, 29)
        Me.licSetRelease.Name = "licSetRelease"
        Me.licSetRelease.Size = New System.Drawing.Size(105, 24)
        Me.licSetRelease.TabIndex = 16
        Me.licSetRelease.Text = "&Set"
        Me.licSetRelease.UseVisualStyleBackColor = True
        '
        'pnlLocation
        '
        Me.pnlLocation.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pnlLocation.Controls.Add(Me.Label47)
        Me.pnlLocation.Controls.Add(Me.locArea)
        Me.pnlLocation.Controls.Add(Me.locCountry)
        Me.pnlLocation.Controls.Add(Me.Label50)
        Me.pnlLocation.Controls.Add(Me.Label49)
        Me.pnlLocation.Controls.Add(Me.lLocArea)
        Me.pnlLocation.Location = New System.Drawing.Point(0, 247)
        Me.pnlLocation.Name = "pnlLocation"
        Me.pnlLocation.Size = New System.Drawing.Size(372, 92)
        Me.pnlLocation.TabIndex = 133
        '
        'ConfigControl
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.Transparent
        Me.Controls.Add(Me.picSerialValid)
        Me.Controls.Add(Me.pnlHosted)
        Me.Controls.Add(Me.pnlTapi)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.SerValid)
        Me.Controls.Add(Me.licSetRelease)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.licSerial)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.pnlLocation)
        Me.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.Name = "ConfigControl"
        Me.Size = New System.Drawing.Size(372, 341)
        Me.pnlHosted.ResumeLayout(False)
        Me.pnlHosted.PerformLayout()
        Me.pnlTapi.ResumeLayout(False)
        Me.pnlTapi.PerformLayout()
        Me.pnlLocation.ResumeLayout(False)
        Me.pnlLocation.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents txtDevice As System.Windows.Forms.TextBox
    Friend WithEvents ELabel As System.Windows.Forms.Label
    Friend WithEvents txtServer As System.Windows.Forms.TextBox
    Friend WithEvents SLabel As System.Windows.Forms.Label
    Friend WithEvents txtPassword As System.Windows.Forms.TextBox
    Friend WithEvents PLabel As System.Windows.Forms.Label
    Friend WithEvents locArea As System.Windows.Forms.ComboBox
    Friend WithEvents lLocArea As System.Windows.Forms.Label
    Friend WithEvents locCountry As System.Windows.Forms.ComboBox
    Friend WithEvents Label49 As System.Windows.Forms.Label
    Friend WithEvents Label50 As System.Windows.Forms.Label
    Friend WithEvents Label47 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents picSerialValid As System.Windows.Forms.Label
    Friend WithEvents licSetRelease As System.Windows.Forms.Button
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents licSerial As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents SerValid As System.Windows.Forms.Label
    Friend WithEvents cmbDirectoryMode As System.Windows.Forms.ComboBox
    Friend WithEvents lDirectoryMode As System.Windows.Forms.Label
    Friend WithEvents pnlHosted As System.Windows.Forms.Panel
    Friend WithEvents pnlTapi As System.Windows.Forms.Panel
    Friend WithEvents tapConfigure As System.Windows.Forms.Button
    Friend WithEvents tapDevice As System.Windows.Forms.ComboBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents pnlLocation As System.Windows.Forms.Panel
    Friend WithEvents cmbMethod As System.Windows.Forms.ComboBox
    Friend WithEvents lMethod As System.Windows.Forms.Label
    Friend WithEvents chkSoftphone As System.Windows.Forms.CheckBox

End Class
