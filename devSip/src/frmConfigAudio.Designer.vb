<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmConfigAudio
#Region "Windows Form Designer generated code "
	<System.Diagnostics.DebuggerNonUserCode()> Public Sub New()
		MyBase.New()
		'This call is required by the Windows Form Designer.
		InitializeComponent()
	End Sub
	'Form overrides dispose to clean up the component list.
	<System.Diagnostics.DebuggerNonUserCode()> Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
		If Disposing Then
			If Not components Is Nothing Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(Disposing)
	End Sub
	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer
	Public WithEvents OK As System.Windows.Forms.Button
	Public WithEvents Cancel As System.Windows.Forms.Button
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmConfigAudio))
Me.OK = New System.Windows.Forms.Button
Me.Cancel = New System.Windows.Forms.Button
Me.ELabel = New System.Windows.Forms.Label
Me.cmbMicrophone = New System.Windows.Forms.ComboBox
Me.cmbSpeaker = New System.Windows.Forms.ComboBox
Me.Label1 = New System.Windows.Forms.Label
Me.cmbRinger = New System.Windows.Forms.ComboBox
Me.Label2 = New System.Windows.Forms.Label
Me.GroupBox1 = New System.Windows.Forms.GroupBox
Me.cmbNR = New System.Windows.Forms.ComboBox
Me.cmbAGC = New System.Windows.Forms.ComboBox
Me.cmbEcho = New System.Windows.Forms.ComboBox
Me.Label3 = New System.Windows.Forms.Label
Me.Label4 = New System.Windows.Forms.Label
Me.Label5 = New System.Windows.Forms.Label
Me.GroupBox2 = New System.Windows.Forms.GroupBox
Me.LstCodecs = New System.Windows.Forms.CheckedListBox
Me.GroupBox1.SuspendLayout()
Me.GroupBox2.SuspendLayout()
Me.SuspendLayout()
'
'OK
'
Me.OK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
Me.OK.BackColor = System.Drawing.Color.White
Me.OK.Cursor = System.Windows.Forms.Cursors.Default
Me.OK.Font = New System.Drawing.Font("Segoe UI", 9!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
Me.OK.ForeColor = System.Drawing.SystemColors.ControlText
Me.OK.Location = New System.Drawing.Point(110, 339)
Me.OK.Name = "OK"
Me.OK.RightToLeft = System.Windows.Forms.RightToLeft.No
Me.OK.Size = New System.Drawing.Size(73, 25)
Me.OK.TabIndex = 7
Me.OK.Text = "OK"
Me.OK.UseVisualStyleBackColor = True
'
'Cancel
'
Me.Cancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
Me.Cancel.BackColor = System.Drawing.Color.White
Me.Cancel.Cursor = System.Windows.Forms.Cursors.Default
Me.Cancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
Me.Cancel.Font = New System.Drawing.Font("Segoe UI", 9!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
Me.Cancel.ForeColor = System.Drawing.SystemColors.ControlText
Me.Cancel.Location = New System.Drawing.Point(189, 339)
Me.Cancel.Name = "Cancel"
Me.Cancel.RightToLeft = System.Windows.Forms.RightToLeft.No
Me.Cancel.Size = New System.Drawing.Size(73, 25)
Me.Cancel.TabIndex = 8
Me.Cancel.Text = "Cancel"
Me.Cancel.UseVisualStyleBackColor = True
'
'ELabel
'
Me.ELabel.AutoSize = True
Me.ELabel.Font = New System.Drawing.Font("Segoe UI", 9!)
Me.ELabel.Location = New System.Drawing.Point(26, 17)
Me.ELabel.Name = "ELabel"
Me.ELabel.Size = New System.Drawing.Size(75, 15)
Me.ELabel.TabIndex = 46
Me.ELabel.Text = "&Microphone:"
'
'cmbMicrophone
'
Me.cmbMicrophone.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
Me.cmbMicrophone.FormattingEnabled = True
Me.cmbMicrophone.Location = New System.Drawing.Point(119, 12)
Me.cmbMicrophone.Name = "cmbMicrophone"
Me.cmbMicrophone.Size = New System.Drawing.Size(216, 23)
Me.cmbMicrophone.TabIndex = 48
'
'cmbSpeaker
'
Me.cmbSpeaker.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
Me.cmbSpeaker.FormattingEnabled = True
Me.cmbSpeaker.Location = New System.Drawing.Point(119, 41)
Me.cmbSpeaker.Name = "cmbSpeaker"
Me.cmbSpeaker.Size = New System.Drawing.Size(216, 23)
Me.cmbSpeaker.TabIndex = 50
'
'Label1
'
Me.Label1.AutoSize = True
Me.Label1.Font = New System.Drawing.Font("Segoe UI", 9!)
Me.Label1.Location = New System.Drawing.Point(26, 46)
Me.Label1.Name = "Label1"
Me.Label1.Size = New System.Drawing.Size(51, 15)
Me.Label1.TabIndex = 49
Me.Label1.Text = "&Speaker:"
'
'cmbRinger
'
Me.cmbRinger.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
Me.cmbRinger.FormattingEnabled = True
Me.cmbRinger.Location = New System.Drawing.Point(119, 70)
Me.cmbRinger.Name = "cmbRinger"
Me.cmbRinger.Size = New System.Drawing.Size(216, 23)
Me.cmbRinger.TabIndex = 52
'
'Label2
'
Me.Label2.AutoSize = True
Me.Label2.Font = New System.Drawing.Font("Segoe UI", 9!)
Me.Label2.Location = New System.Drawing.Point(26, 75)
Me.Label2.Name = "Label2"
Me.Label2.Size = New System.Drawing.Size(44, 15)
Me.Label2.TabIndex = 51
Me.Label2.Text = "&Ringer:"
'
'GroupBox1
'
Me.GroupBox1.Controls.Add(Me.cmbNR)
Me.GroupBox1.Controls.Add(Me.cmbAGC)
Me.GroupBox1.Controls.Add(Me.cmbEcho)
Me.GroupBox1.Controls.Add(Me.Label3)
Me.GroupBox1.Controls.Add(Me.Label4)
Me.GroupBox1.Controls.Add(Me.Label5)
Me.GroupBox1.Location = New System.Drawing.Point(12, 112)
Me.GroupBox1.Name = "GroupBox1"
Me.GroupBox1.Size = New System.Drawing.Size(335, 122)
Me.GroupBox1.TabIndex = 53
Me.GroupBox1.TabStop = False
Me.GroupBox1.Text = "&Options"
'
'cmbNR
'
Me.cmbNR.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
Me.cmbNR.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
Me.cmbNR.FormattingEnabled = True
Me.cmbNR.Location = New System.Drawing.Point(140, 84)
Me.cmbNR.Name = "cmbNR"
Me.cmbNR.Size = New System.Drawing.Size(183, 23)
Me.cmbNR.TabIndex = 57
'
'cmbAGC
'
Me.cmbAGC.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
Me.cmbAGC.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
Me.cmbAGC.FormattingEnabled = True
Me.cmbAGC.Location = New System.Drawing.Point(140, 55)
Me.cmbAGC.Name = "cmbAGC"
Me.cmbAGC.Size = New System.Drawing.Size(183, 23)
Me.cmbAGC.TabIndex = 56
'
'cmbEcho
'
Me.cmbEcho.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
Me.cmbEcho.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
Me.cmbEcho.FormattingEnabled = True
Me.cmbEcho.Location = New System.Drawing.Point(140, 26)
Me.cmbEcho.Name = "cmbEcho"
Me.cmbEcho.Size = New System.Drawing.Size(183, 23)
Me.cmbEcho.TabIndex = 55
'
'Label3
'
Me.Label3.AutoSize = True
Me.Label3.Font = New System.Drawing.Font("Segoe UI", 9!)
Me.Label3.Location = New System.Drawing.Point(14, 89)
Me.Label3.Name = "Label3"
Me.Label3.Size = New System.Drawing.Size(94, 15)
Me.Label3.TabIndex = 54
Me.Label3.Text = "&Noise reduction:"
'
'Label4
'
Me.Label4.AutoSize = True
Me.Label4.Font = New System.Drawing.Font("Segoe UI", 9!)
Me.Label4.Location = New System.Drawing.Point(14, 60)
Me.Label4.Name = "Label4"
Me.Label4.Size = New System.Drawing.Size(103, 15)
Me.Label4.TabIndex = 53
Me.Label4.Text = "&Auto gain control:"
'
'Label5
'
Me.Label5.AutoSize = True
Me.Label5.Font = New System.Drawing.Font("Segoe UI", 9!)
Me.Label5.Location = New System.Drawing.Point(14, 31)
Me.Label5.Name = "Label5"
Me.Label5.Size = New System.Drawing.Size(103, 15)
Me.Label5.TabIndex = 52
Me.Label5.Text = "&Echo cancellation:"
'
'GroupBox2
'
Me.GroupBox2.Controls.Add(Me.LstCodecs)
Me.GroupBox2.Location = New System.Drawing.Point(12, 240)
Me.GroupBox2.Name = "GroupBox2"
Me.GroupBox2.Size = New System.Drawing.Size(335, 85)
Me.GroupBox2.TabIndex = 54
Me.GroupBox2.TabStop = False
Me.GroupBox2.Text = "&Codecs"
'
'LstCodecs
'
Me.LstCodecs.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
Me.LstCodecs.BorderStyle = System.Windows.Forms.BorderStyle.None
Me.LstCodecs.CheckOnClick = True
Me.LstCodecs.ColumnWidth = 150
Me.LstCodecs.FormattingEnabled = True
Me.LstCodecs.IntegralHeight = False
Me.LstCodecs.Items.AddRange(New Object() {"PCMA", "PCMU", "GSM", "G722", "G723", "G729"})
Me.LstCodecs.Location = New System.Drawing.Point(6, 22)
Me.LstCodecs.MultiColumn = True
Me.LstCodecs.Name = "LstCodecs"
Me.LstCodecs.Size = New System.Drawing.Size(324, 57)
Me.LstCodecs.TabIndex = 55
'
'frmConfigAudio
'
Me.AcceptButton = Me.OK
Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
Me.BackColor = System.Drawing.Color.White
Me.CancelButton = Me.Cancel
Me.ClientSize = New System.Drawing.Size(359, 376)
Me.Controls.Add(Me.GroupBox2)
Me.Controls.Add(Me.GroupBox1)
Me.Controls.Add(Me.cmbRinger)
Me.Controls.Add(Me.Label2)
Me.Controls.Add(Me.cmbSpeaker)
Me.Controls.Add(Me.Label1)
Me.Controls.Add(Me.cmbMicrophone)
Me.Controls.Add(Me.ELabel)
Me.Controls.Add(Me.OK)
Me.Controls.Add(Me.Cancel)
Me.Cursor = System.Windows.Forms.Cursors.Default
Me.Font = New System.Drawing.Font("Segoe UI", 9!)
Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
Me.Location = New System.Drawing.Point(112, 117)
Me.MaximizeBox = False
Me.MinimizeBox = False
Me.Name = "frmConfigAudio"
Me.RightToLeft = System.Windows.Forms.RightToLeft.No
Me.ShowInTaskbar = False
Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
Me.Text = "Audio Configuration"
Me.TopMost = True
Me.GroupBox1.ResumeLayout(False)
Me.GroupBox1.PerformLayout()
Me.GroupBox2.ResumeLayout(False)
Me.ResumeLayout(False)
Me.PerformLayout()

End Sub
	Friend WithEvents ELabel As System.Windows.Forms.Label
	Friend WithEvents cmbMicrophone As System.Windows.Forms.ComboBox
	Friend WithEvents cmbSpeaker As System.Windows.Forms.ComboBox
	Friend WithEvents Label1 As System.Windows.Forms.Label
	Friend WithEvents cmbRinger As System.Windows.Forms.ComboBox
	Friend WithEvents Label2 As System.Windows.Forms.Label
	Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
	Friend WithEvents Label3 As System.Windows.Forms.Label
	Friend WithEvents Label4 As System.Windows.Forms.Label
	Friend WithEvents Label5 As System.Windows.Forms.Label
	Friend WithEvents cmbNR As System.Windows.Forms.ComboBox
	Friend WithEvents cmbAGC As System.Windows.Forms.ComboBox
	Friend WithEvents cmbEcho As System.Windows.Forms.ComboBox
	Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents LstCodecs As System.Windows.Forms.CheckedListBox
#End Region 
End Class
