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
        Me.locArea = New System.Windows.Forms.ComboBox()
        Me.lLocArea = New System.Windows.Forms.Label()
        Me.locCountry = New System.Windows.Forms.ComboBox()
        Me.Label49 = New System.Windows.Forms.Label()
        Me.Label50 = New System.Windows.Forms.Label()
        Me.Label47 = New System.Windows.Forms.Label()
        Me.picSerialValid = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.licSerial = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.SerValid = New System.Windows.Forms.Label()
        Me.licSetRelease = New System.Windows.Forms.Button()
        Me.pnlLocation = New System.Windows.Forms.Panel()
        Me.pnlLocation.SuspendLayout()
        Me.SuspendLayout()
        '
        'locArea
        '
        Me.locArea.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.locArea.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.SuggestAppend
        Me.locArea.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.ListItems
        Me.locArea.FormattingEnabled = True
        Me.locArea.Location = New System.Drawing.Point(115, 66)
        Me.locArea.Name = "locArea"
        Me.locArea.Size = New System.Drawing.Size(257, 23)
        Me.locArea.TabIndex = 17
        Me.locArea.Visible = False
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
        Me.lLocArea.Visible = False
        '
        'locCountry
        '
        Me.locCountry.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.locCountry.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.SuggestAppend
        Me.locCountry.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.ListItems
        Me.locCountry.FormattingEnabled = True
        Me.locCountry.Location = New System.Drawing.Point(115, 39)
        Me.locCountry.Name = "locCountry"
        Me.locCountry.Size = New System.Drawing.Size(257, 23)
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
        'licSetRelease
        '
        Me.licSetRelease.Image = Global.fenveVan.My.Resources.Resources.License16
        Me.licSetRelease.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.licSetRelease.Location = New System.Drawing.Point(212, 29)
        Me.licSetRelease.Name = "licSetRelease"
        Me.licSetRelease.Size = New System.Drawing.Size(105, 24)
        Me.licSetRelease.TabIndex = 16
        Me.licSetRelease.Text = "S&et"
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
        Me.pnlLocation.Location = New System.Drawing.Point(0, 68)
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
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.SerValid)
        Me.Controls.Add(Me.licSetRelease)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.licSerial)
        Me.Controls.Add(Me.pnlLocation)
        Me.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.Name = "ConfigControl"
        Me.Size = New System.Drawing.Size(372, 174)
        Me.pnlLocation.ResumeLayout(False)
        Me.pnlLocation.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents locArea As System.Windows.Forms.ComboBox
    Friend WithEvents lLocArea As System.Windows.Forms.Label
    Friend WithEvents locCountry As System.Windows.Forms.ComboBox
    Friend WithEvents Label49 As System.Windows.Forms.Label
    Friend WithEvents Label50 As System.Windows.Forms.Label
    Friend WithEvents Label47 As System.Windows.Forms.Label
    Friend WithEvents picSerialValid As System.Windows.Forms.Label
    Friend WithEvents licSetRelease As System.Windows.Forms.Button
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents licSerial As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents SerValid As System.Windows.Forms.Label
    Friend WithEvents pnlLocation As System.Windows.Forms.Panel
End Class
