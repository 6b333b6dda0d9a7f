<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ConfigControl
    Inherits System.Windows.Forms.UserControl

    'Component overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing Then
                If Not (components Is Nothing) Then
                    components.Dispose()
                End If
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.cmbProvider = New System.Windows.Forms.ComboBox()
        Me.PLabel = New System.Windows.Forms.Label()
        Me.txtUser = New System.Windows.Forms.TextBox()
        Me.txtPassword = New System.Windows.Forms.TextBox()
        Me.lNote = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.BackColor = System.Drawing.Color.Transparent
        Me.Label2.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label2.ForeColor = System.Drawing.SystemColors.WindowText
        Me.Label2.Location = New System.Drawing.Point(0, 57)
        Me.Label2.Name = "Label2"
        Me.Label2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label2.Size = New System.Drawing.Size(56, 13)
        Me.Label2.TabIndex = 5
        Me.Label2.Text = "&Password:"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.BackColor = System.Drawing.Color.Transparent
        Me.Label1.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label1.ForeColor = System.Drawing.SystemColors.WindowText
        Me.Label1.Location = New System.Drawing.Point(0, 30)
        Me.Label1.Name = "Label1"
        Me.Label1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label1.Size = New System.Drawing.Size(58, 13)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "&Username:"
        '
        'cmbProvider
        '
        Me.cmbProvider.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmbProvider.BackColor = System.Drawing.SystemColors.Window
        Me.cmbProvider.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmbProvider.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbProvider.ForeColor = System.Drawing.SystemColors.WindowText
        Me.cmbProvider.Location = New System.Drawing.Point(101, 0)
        Me.cmbProvider.Name = "cmbProvider"
        Me.cmbProvider.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmbProvider.Size = New System.Drawing.Size(249, 21)
        Me.cmbProvider.TabIndex = 1
        '
        'PLabel
        '
        Me.PLabel.AutoSize = True
        Me.PLabel.BackColor = System.Drawing.Color.Transparent
        Me.PLabel.Cursor = System.Windows.Forms.Cursors.Default
        Me.PLabel.ForeColor = System.Drawing.SystemColors.WindowText
        Me.PLabel.Location = New System.Drawing.Point(0, 3)
        Me.PLabel.Name = "PLabel"
        Me.PLabel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.PLabel.Size = New System.Drawing.Size(49, 13)
        Me.PLabel.TabIndex = 0
        Me.PLabel.Text = "Pro&vider:"
        '
        'txtUser
        '
        Me.txtUser.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtUser.Location = New System.Drawing.Point(101, 27)
        Me.txtUser.Name = "txtUser"
        Me.txtUser.Size = New System.Drawing.Size(249, 20)
        Me.txtUser.TabIndex = 3
        '
        'txtPassword
        '
        Me.txtPassword.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtPassword.Location = New System.Drawing.Point(101, 54)
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.Size = New System.Drawing.Size(249, 20)
        Me.txtPassword.TabIndex = 6
        Me.txtPassword.UseSystemPasswordChar = True
        '
        'lNote
        '
        Me.lNote.AutoEllipsis = True
        Me.lNote.BackColor = System.Drawing.Color.Transparent
        Me.lNote.Cursor = System.Windows.Forms.Cursors.Default
        Me.lNote.ForeColor = System.Drawing.SystemColors.WindowText
        Me.lNote.Location = New System.Drawing.Point(0, 86)
        Me.lNote.Name = "lNote"
        Me.lNote.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lNote.Size = New System.Drawing.Size(350, 33)
        Me.lNote.TabIndex = 7
        '
        'ConfigControl
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.Transparent
        Me.Controls.Add(Me.lNote)
        Me.Controls.Add(Me.txtPassword)
        Me.Controls.Add(Me.txtUser)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.cmbProvider)
        Me.Controls.Add(Me.PLabel)
        Me.Name = "ConfigControl"
        Me.Size = New System.Drawing.Size(350, 121)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Public WithEvents Label2 As System.Windows.Forms.Label
    Public WithEvents Label1 As System.Windows.Forms.Label
    Public WithEvents cmbProvider As System.Windows.Forms.ComboBox
    Public WithEvents PLabel As System.Windows.Forms.Label
    Friend WithEvents txtUser As System.Windows.Forms.TextBox
    Friend WithEvents txtPassword As System.Windows.Forms.TextBox
    Public WithEvents lNote As System.Windows.Forms.Label

End Class
