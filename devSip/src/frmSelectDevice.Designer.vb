<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSelectDevice
	Inherits System.Windows.Forms.Form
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmSelectDevice))
		Me.OK = New System.Windows.Forms.Button()
		Me.Cancel = New System.Windows.Forms.Button()
		Me.ELabel = New System.Windows.Forms.Label()
		Me.lstDevices = New System.Windows.Forms.CheckedListBox()
		Me.btnUp = New System.Windows.Forms.Button()
		Me.btnDown = New System.Windows.Forms.Button()
		Me.SuspendLayout()
		'
		'OK
		'
		Me.OK.Anchor = System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left
		Me.OK.BackColor = System.Drawing.Color.White
		Me.OK.Cursor = System.Windows.Forms.Cursors.Default
		Me.OK.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.OK.ForeColor = System.Drawing.SystemColors.ControlText
		Me.OK.Location = New System.Drawing.Point(110, 244)
		Me.OK.Name = "OK"
		Me.OK.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.OK.Size = New System.Drawing.Size(73, 25)
		Me.OK.TabIndex = 5
		Me.OK.Text = "OK"
		Me.OK.UseVisualStyleBackColor = True
		'
		'Cancel
		'
		Me.Cancel.Anchor = System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left
		Me.Cancel.BackColor = System.Drawing.Color.White
		Me.Cancel.Cursor = System.Windows.Forms.Cursors.Default
		Me.Cancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
		Me.Cancel.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Cancel.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Cancel.Location = New System.Drawing.Point(189, 244)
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
		Me.ELabel.Font = New System.Drawing.Font("Segoe UI", 9.0!)
		Me.ELabel.Location = New System.Drawing.Point(12, 18)
		Me.ELabel.Name = "ELabel"
		Me.ELabel.Size = New System.Drawing.Size(133, 15)
		Me.ELabel.TabIndex = 0
		Me.ELabel.Text = "&Select the device to use:"
		'
		'lstDevices
		'
		Me.lstDevices.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
					Or System.Windows.Forms.AnchorStyles.Left) _
					Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.lstDevices.FormattingEnabled = True
		Me.lstDevices.Location = New System.Drawing.Point(15, 46)
		Me.lstDevices.Name = "lstDevices"
		Me.lstDevices.Size = New System.Drawing.Size(310, 184)
		Me.lstDevices.TabIndex = 1
		'
		'btnUp
		'
		Me.btnUp.Anchor = System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left
		Me.btnUp.BackColor = System.Drawing.Color.White
		Me.btnUp.Cursor = System.Windows.Forms.Cursors.Default
		Me.btnUp.Enabled = False
		Me.btnUp.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.btnUp.ForeColor = System.Drawing.SystemColors.ControlText
		Me.btnUp.Image = CType(resources.GetObject("btnUp.Image"), System.Drawing.Image)
		Me.btnUp.Location = New System.Drawing.Point(327, 45)
		Me.btnUp.Name = "btnUp"
		Me.btnUp.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.btnUp.Size = New System.Drawing.Size(25, 25)
		Me.btnUp.TabIndex = 2
		Me.btnUp.UseVisualStyleBackColor = True
		'
		'btnDown
		'
		Me.btnDown.Anchor = System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left
		Me.btnDown.BackColor = System.Drawing.Color.White
		Me.btnDown.Cursor = System.Windows.Forms.Cursors.Default
		Me.btnDown.Enabled = False
		Me.btnDown.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.btnDown.ForeColor = System.Drawing.SystemColors.ControlText
		Me.btnDown.Image = CType(resources.GetObject("btnDown.Image"), System.Drawing.Image)
		Me.btnDown.Location = New System.Drawing.Point(327, 71)
		Me.btnDown.Name = "btnDown"
		Me.btnDown.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.btnDown.Size = New System.Drawing.Size(25, 25)
		Me.btnDown.TabIndex = 3
		Me.btnDown.UseVisualStyleBackColor = True
		'
		'frmSelectDevice
		'
		Me.AcceptButton = Me.OK
		Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.BackColor = System.Drawing.Color.White
		Me.CancelButton = Me.Cancel
		Me.ClientSize = New System.Drawing.Size(359, 281)
		Me.Controls.Add(Me.btnDown)
		Me.Controls.Add(Me.btnUp)
		Me.Controls.Add(Me.lstDevices)
		Me.Controls.Add(Me.ELabel)
		Me.Controls.Add(Me.OK)
		Me.Controls.Add(Me.Cancel)
		Me.Cursor = System.Windows.Forms.Cursors.Default
		Me.Font = New System.Drawing.Font("Segoe UI", 9.0!)
		Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
		Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
		Me.Location = New System.Drawing.Point(112, 117)
		Me.MaximizeBox = False
		Me.MinimizeBox = False
		Me.Name = "frmSelectDevice"
		Me.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.ShowInTaskbar = False
		Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
		Me.TopMost = True
		Me.ResumeLayout(False)
		Me.PerformLayout()

	End Sub
	Friend WithEvents ELabel As System.Windows.Forms.Label
	Friend WithEvents lstDevices As System.Windows.Forms.CheckedListBox
	Public WithEvents btnUp As System.Windows.Forms.Button
	Public WithEvents btnDown As System.Windows.Forms.Button
#End Region 
End Class
