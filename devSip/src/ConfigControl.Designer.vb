<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ConfigControl
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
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
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
		Me.setUser = New System.Windows.Forms.TextBox()
		Me.ULabel = New System.Windows.Forms.Label()
		Me.setDevice = New System.Windows.Forms.TextBox()
		Me.ELabel = New System.Windows.Forms.Label()
		Me.setProxy = New System.Windows.Forms.TextBox()
		Me.OLabel = New System.Windows.Forms.Label()
		Me.setPassword = New System.Windows.Forms.TextBox()
		Me.PLabel = New System.Windows.Forms.Label()
		Me.locArea = New System.Windows.Forms.ComboBox()
		Me.lLocArea = New System.Windows.Forms.Label()
		Me.locCountry = New System.Windows.Forms.ComboBox()
		Me.Label49 = New System.Windows.Forms.Label()
		Me.Label50 = New System.Windows.Forms.Label()
		Me.Label47 = New System.Windows.Forms.Label()
		Me.setTrunk = New System.Windows.Forms.TextBox()
		Me.Label4 = New System.Windows.Forms.Label()
		Me.setDomain = New System.Windows.Forms.TextBox()
		Me.DLabel = New System.Windows.Forms.Label()
		Me.setNetwork = New System.Windows.Forms.ComboBox()
		Me.Label1 = New System.Windows.Forms.Label()
		Me.picSerialValid = New System.Windows.Forms.Label()
		Me.Label3 = New System.Windows.Forms.Label()
		Me.SerValid = New System.Windows.Forms.Label()
		Me.licSetRelease = New System.Windows.Forms.Button()
		Me.Label2 = New System.Windows.Forms.Label()
		Me.licSerial = New System.Windows.Forms.TextBox()
		Me.Label5 = New System.Windows.Forms.Label()
		Me.SuspendLayout()
		'
		'setUser
		'
		Me.setUser.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
					Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.setUser.Font = New System.Drawing.Font("Segoe UI", 9.0!)
		Me.setUser.Location = New System.Drawing.Point(108, 101)
		Me.setUser.Name = "setUser"
		Me.setUser.Size = New System.Drawing.Size(266, 23)
		Me.setUser.TabIndex = 4
		'
		'ULabel
		'
		Me.ULabel.AutoSize = True
		Me.ULabel.Font = New System.Drawing.Font("Segoe UI", 9.0!)
		Me.ULabel.Location = New System.Drawing.Point(0, 104)
		Me.ULabel.Name = "ULabel"
		Me.ULabel.Size = New System.Drawing.Size(63, 15)
		Me.ULabel.TabIndex = 3
		Me.ULabel.Text = "&Username:"
		'
		'setDevice
		'
		Me.setDevice.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
					Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.setDevice.Font = New System.Drawing.Font("Segoe UI", 9.0!)
		Me.setDevice.Location = New System.Drawing.Point(108, 74)
		Me.setDevice.Name = "setDevice"
		Me.setDevice.Size = New System.Drawing.Size(266, 23)
		Me.setDevice.TabIndex = 2
		'
		'ELabel
		'
		Me.ELabel.AutoSize = True
		Me.ELabel.Font = New System.Drawing.Font("Segoe UI", 9.0!)
		Me.ELabel.Location = New System.Drawing.Point(0, 79)
		Me.ELabel.Name = "ELabel"
		Me.ELabel.Size = New System.Drawing.Size(60, 15)
		Me.ELabel.TabIndex = 1
		Me.ELabel.Text = "&Extension:"
		'
		'setProxy
		'
		Me.setProxy.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
					Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.setProxy.Font = New System.Drawing.Font("Segoe UI", 9.0!)
		Me.setProxy.Location = New System.Drawing.Point(108, 182)
		Me.setProxy.Name = "setProxy"
		Me.setProxy.Size = New System.Drawing.Size(266, 23)
		Me.setProxy.TabIndex = 10
		'
		'OLabel
		'
		Me.OLabel.AutoSize = True
		Me.OLabel.Font = New System.Drawing.Font("Segoe UI", 9.0!)
		Me.OLabel.Location = New System.Drawing.Point(0, 185)
		Me.OLabel.Name = "OLabel"
		Me.OLabel.Size = New System.Drawing.Size(97, 15)
		Me.OLabel.TabIndex = 9
		Me.OLabel.Text = "&Outbound proxy:"
		'
		'setPassword
		'
		Me.setPassword.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
					Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.setPassword.Font = New System.Drawing.Font("Segoe UI", 9.0!)
		Me.setPassword.Location = New System.Drawing.Point(108, 128)
		Me.setPassword.Name = "setPassword"
		Me.setPassword.Size = New System.Drawing.Size(266, 23)
		Me.setPassword.TabIndex = 6
		Me.setPassword.UseSystemPasswordChar = True
		'
		'PLabel
		'
		Me.PLabel.AutoSize = True
		Me.PLabel.Font = New System.Drawing.Font("Segoe UI", 9.0!)
		Me.PLabel.Location = New System.Drawing.Point(0, 133)
		Me.PLabel.Name = "PLabel"
		Me.PLabel.Size = New System.Drawing.Size(60, 15)
		Me.PLabel.TabIndex = 5
		Me.PLabel.Text = "&Password:"
		'
		'locArea
		'
		Me.locArea.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
					Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.locArea.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.SuggestAppend
		Me.locArea.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.ListItems
		Me.locArea.FormattingEnabled = True
		Me.locArea.Location = New System.Drawing.Point(108, 277)
		Me.locArea.Name = "locArea"
		Me.locArea.Size = New System.Drawing.Size(266, 23)
		Me.locArea.TabIndex = 16
		'
		'lLocArea
		'
		Me.lLocArea.AutoSize = True
		Me.lLocArea.Location = New System.Drawing.Point(0, 277)
		Me.lLocArea.Name = "lLocArea"
		Me.lLocArea.Padding = New System.Windows.Forms.Padding(0, 3, 0, 0)
		Me.lLocArea.Size = New System.Drawing.Size(63, 18)
		Me.lLocArea.TabIndex = 15
		Me.lLocArea.Text = "&Area code:"
		'
		'locCountry
		'
		Me.locCountry.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
					Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.locCountry.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.SuggestAppend
		Me.locCountry.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.ListItems
		Me.locCountry.FormattingEnabled = True
		Me.locCountry.Location = New System.Drawing.Point(108, 250)
		Me.locCountry.Name = "locCountry"
		Me.locCountry.Size = New System.Drawing.Size(266, 23)
		Me.locCountry.TabIndex = 14
		'
		'Label49
		'
		Me.Label49.AutoSize = True
		Me.Label49.Location = New System.Drawing.Point(0, 250)
		Me.Label49.Name = "Label49"
		Me.Label49.Padding = New System.Windows.Forms.Padding(0, 3, 0, 0)
		Me.Label49.Size = New System.Drawing.Size(53, 18)
		Me.Label49.TabIndex = 13
		Me.Label49.Text = "&Country:"
		'
		'Label50
		'
		Me.Label50.AutoSize = True
		Me.Label50.Font = New System.Drawing.Font("Segoe UI", 9.0!)
		Me.Label50.Location = New System.Drawing.Point(0, 222)
		Me.Label50.Name = "Label50"
		Me.Label50.Padding = New System.Windows.Forms.Padding(0, 3, 0, 0)
		Me.Label50.Size = New System.Drawing.Size(111, 18)
		Me.Label50.TabIndex = 63
		Me.Label50.Text = "Select your location"
		'
		'Label47
		'
		Me.Label47.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
					Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.Label47.BackColor = System.Drawing.Color.Silver
		Me.Label47.Font = New System.Drawing.Font("Segoe UI", 9.0!)
		Me.Label47.Location = New System.Drawing.Point(-1, 217)
		Me.Label47.Name = "Label47"
		Me.Label47.Size = New System.Drawing.Size(372, 1)
		Me.Label47.TabIndex = 58
		'
		'setTrunk
		'
		Me.setTrunk.Font = New System.Drawing.Font("Segoe UI", 9.0!)
		Me.setTrunk.Location = New System.Drawing.Point(108, 304)
		Me.setTrunk.Name = "setTrunk"
		Me.setTrunk.Size = New System.Drawing.Size(113, 23)
		Me.setTrunk.TabIndex = 18
		'
		'Label4
		'
		Me.Label4.AutoSize = True
		Me.Label4.Font = New System.Drawing.Font("Segoe UI", 9.0!)
		Me.Label4.Location = New System.Drawing.Point(0, 307)
		Me.Label4.Name = "Label4"
		Me.Label4.Size = New System.Drawing.Size(77, 15)
		Me.Label4.TabIndex = 17
		Me.Label4.Text = "&Trunk access:"
		'
		'setDomain
		'
		Me.setDomain.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
					Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.setDomain.Font = New System.Drawing.Font("Segoe UI", 9.0!)
		Me.setDomain.Location = New System.Drawing.Point(108, 155)
		Me.setDomain.Name = "setDomain"
		Me.setDomain.Size = New System.Drawing.Size(266, 23)
		Me.setDomain.TabIndex = 8
		'
		'DLabel
		'
		Me.DLabel.AutoSize = True
		Me.DLabel.Font = New System.Drawing.Font("Segoe UI", 9.0!)
		Me.DLabel.Location = New System.Drawing.Point(0, 158)
		Me.DLabel.Name = "DLabel"
		Me.DLabel.Size = New System.Drawing.Size(52, 15)
		Me.DLabel.TabIndex = 7
		Me.DLabel.Text = "&Domain:"
		'
		'setNetwork
		'
		Me.setNetwork.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
					Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.setNetwork.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.SuggestAppend
		Me.setNetwork.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.ListItems
		Me.setNetwork.FormattingEnabled = True
		Me.setNetwork.Location = New System.Drawing.Point(108, 209)
		Me.setNetwork.Name = "setNetwork"
		Me.setNetwork.Size = New System.Drawing.Size(266, 23)
		Me.setNetwork.TabIndex = 12
		Me.setNetwork.Visible = False
		'
		'Label1
		'
		Me.Label1.AutoSize = True
		Me.Label1.Location = New System.Drawing.Point(0, 209)
		Me.Label1.Name = "Label1"
		Me.Label1.Padding = New System.Windows.Forms.Padding(0, 3, 0, 0)
		Me.Label1.Size = New System.Drawing.Size(81, 18)
		Me.Label1.TabIndex = 11
		Me.Label1.Text = "&Network card:"
		Me.Label1.Visible = False
		'
		'picSerialValid
		'
		Me.picSerialValid.BackColor = System.Drawing.Color.Transparent
		Me.picSerialValid.Location = New System.Drawing.Point(178, 32)
		Me.picSerialValid.Name = "picSerialValid"
		Me.picSerialValid.Size = New System.Drawing.Size(16, 16)
		Me.picSerialValid.TabIndex = 136
		'
		'Label3
		'
		Me.Label3.AutoSize = True
		Me.Label3.Font = New System.Drawing.Font("Segoe UI", 9.0!)
		Me.Label3.Location = New System.Drawing.Point(0, -4)
		Me.Label3.Name = "Label3"
		Me.Label3.Padding = New System.Windows.Forms.Padding(0, 3, 0, 0)
		Me.Label3.Size = New System.Drawing.Size(291, 18)
		Me.Label3.TabIndex = 131
		Me.Label3.Text = "Enter your serial number below (leave blank for a trial)"
		'
		'SerValid
		'
		Me.SerValid.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
					Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.SerValid.Location = New System.Drawing.Point(324, 8)
		Me.SerValid.Name = "SerValid"
		Me.SerValid.Padding = New System.Windows.Forms.Padding(0, 3, 0, 0)
		Me.SerValid.Size = New System.Drawing.Size(50, 35)
		Me.SerValid.TabIndex = 137
		Me.SerValid.TextAlign = System.Drawing.ContentAlignment.BottomLeft
		'
		'licSetRelease
		'
		Me.licSetRelease.Image = My.Resources.Resources.License16
		Me.licSetRelease.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
		Me.licSetRelease.Location = New System.Drawing.Point(213, 27)
		Me.licSetRelease.Name = "licSetRelease"
		Me.licSetRelease.Size = New System.Drawing.Size(105, 24)
		Me.licSetRelease.TabIndex = 134
		Me.licSetRelease.Text = "&Set"
		Me.licSetRelease.UseVisualStyleBackColor = True
		'
		'Label2
		'
		Me.Label2.AutoSize = True
		Me.Label2.Location = New System.Drawing.Point(0, 28)
		Me.Label2.Name = "Label2"
		Me.Label2.Padding = New System.Windows.Forms.Padding(0, 3, 0, 0)
		Me.Label2.Size = New System.Drawing.Size(83, 18)
		Me.Label2.TabIndex = 132
		Me.Label2.Text = "Serial &number:"
		'
		'licSerial
		'
		Me.licSerial.Location = New System.Drawing.Point(108, 28)
		Me.licSerial.Name = "licSerial"
		Me.licSerial.Size = New System.Drawing.Size(89, 23)
		Me.licSerial.TabIndex = 133
		'
		'Label5
		'
		Me.Label5.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
					Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.Label5.BackColor = System.Drawing.Color.Silver
		Me.Label5.Font = New System.Drawing.Font("Segoe UI", 9.0!)
		Me.Label5.Location = New System.Drawing.Point(1, 61)
		Me.Label5.Name = "Label5"
		Me.Label5.Size = New System.Drawing.Size(372, 1)
		Me.Label5.TabIndex = 135
		'
		'ConfigControl
		'
		Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.BackColor = System.Drawing.Color.Transparent
		Me.Controls.Add(Me.picSerialValid)
		Me.Controls.Add(Me.Label3)
		Me.Controls.Add(Me.SerValid)
		Me.Controls.Add(Me.licSetRelease)
		Me.Controls.Add(Me.Label2)
		Me.Controls.Add(Me.licSerial)
		Me.Controls.Add(Me.Label5)
		Me.Controls.Add(Me.setNetwork)
		Me.Controls.Add(Me.Label1)
		Me.Controls.Add(Me.setDomain)
		Me.Controls.Add(Me.DLabel)
		Me.Controls.Add(Me.setTrunk)
		Me.Controls.Add(Me.Label4)
		Me.Controls.Add(Me.locArea)
		Me.Controls.Add(Me.lLocArea)
		Me.Controls.Add(Me.locCountry)
		Me.Controls.Add(Me.Label49)
		Me.Controls.Add(Me.Label50)
		Me.Controls.Add(Me.Label47)
		Me.Controls.Add(Me.setProxy)
		Me.Controls.Add(Me.OLabel)
		Me.Controls.Add(Me.setPassword)
		Me.Controls.Add(Me.PLabel)
		Me.Controls.Add(Me.setUser)
		Me.Controls.Add(Me.ULabel)
		Me.Controls.Add(Me.setDevice)
		Me.Controls.Add(Me.ELabel)
		Me.Font = New System.Drawing.Font("Segoe UI", 9.0!)
		Me.Name = "ConfigControl"
		Me.Size = New System.Drawing.Size(374, 334)
		Me.ResumeLayout(False)
		Me.PerformLayout()

	End Sub
	Friend WithEvents setUser As System.Windows.Forms.TextBox
	Friend WithEvents ULabel As System.Windows.Forms.Label
	Friend WithEvents setDevice As System.Windows.Forms.TextBox
	Friend WithEvents ELabel As System.Windows.Forms.Label
    Friend WithEvents setProxy As System.Windows.Forms.TextBox
    Friend WithEvents OLabel As System.Windows.Forms.Label
    Friend WithEvents setPassword As System.Windows.Forms.TextBox
    Friend WithEvents PLabel As System.Windows.Forms.Label
    Friend WithEvents locArea As System.Windows.Forms.ComboBox
    Friend WithEvents lLocArea As System.Windows.Forms.Label
    Friend WithEvents locCountry As System.Windows.Forms.ComboBox
    Friend WithEvents Label49 As System.Windows.Forms.Label
    Friend WithEvents Label50 As System.Windows.Forms.Label
    Friend WithEvents Label47 As System.Windows.Forms.Label
    Friend WithEvents setTrunk As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents setDomain As System.Windows.Forms.TextBox
    Friend WithEvents DLabel As System.Windows.Forms.Label
    Friend WithEvents setNetwork As System.Windows.Forms.ComboBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
	Friend WithEvents picSerialValid As System.Windows.Forms.Label
	Friend WithEvents Label3 As System.Windows.Forms.Label
	Friend WithEvents SerValid As System.Windows.Forms.Label
	Friend WithEvents licSetRelease As System.Windows.Forms.Button
	Friend WithEvents Label2 As System.Windows.Forms.Label
	Friend WithEvents licSerial As System.Windows.Forms.TextBox
	Friend WithEvents Label5 As System.Windows.Forms.Label

End Class
