<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ctlVolume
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
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.VolumeBall = New System.Windows.Forms.PictureBox()
        Me.VolumeWhite = New System.Windows.Forms.PictureBox()
        Me.VolumeRight = New System.Windows.Forms.PictureBox()
        Me.VolumeLeft = New System.Windows.Forms.PictureBox()
        Me.Timer5 = New System.Windows.Forms.Timer(Me.components)
        CType(Me.VolumeBall, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.VolumeWhite, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.VolumeRight, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.VolumeLeft, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'VolumeBall
        '
        Me.VolumeBall.BackColor = System.Drawing.Color.Transparent
        Me.VolumeBall.Image = My.Resources.Resources.VolumeSlider
        Me.VolumeBall.Location = New System.Drawing.Point(49, 2)
        Me.VolumeBall.Name = "VolumeBall"
        Me.VolumeBall.Size = New System.Drawing.Size(14, 14)
        Me.VolumeBall.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.VolumeBall.TabIndex = 31
        Me.VolumeBall.TabStop = False
        '
        'VolumeWhite
        '
        Me.VolumeWhite.Image = My.Resources.Resources.VolumeWhite
        Me.VolumeWhite.Location = New System.Drawing.Point(0, 0)
        Me.VolumeWhite.Name = "VolumeWhite"
        Me.VolumeWhite.Size = New System.Drawing.Size(85, 21)
        Me.VolumeWhite.TabIndex = 30
        Me.VolumeWhite.TabStop = False
        Me.VolumeWhite.Visible = False
        '
        'VolumeRight
        '
        Me.VolumeRight.Image = My.Resources.Resources.VolumeRight
        Me.VolumeRight.Location = New System.Drawing.Point(85, 0)
        Me.VolumeRight.Name = "VolumeRight"
        Me.VolumeRight.Size = New System.Drawing.Size(14, 18)
        Me.VolumeRight.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.VolumeRight.TabIndex = 28
        Me.VolumeRight.TabStop = False
        '
        'VolumeLeft
        '
        Me.VolumeLeft.Image = My.Resources.Resources.VolumeSpkLow
        Me.VolumeLeft.Location = New System.Drawing.Point(62, 0)
        Me.VolumeLeft.Name = "VolumeLeft"
        Me.VolumeLeft.Size = New System.Drawing.Size(20, 18)
        Me.VolumeLeft.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.VolumeLeft.TabIndex = 29
        Me.VolumeLeft.TabStop = False
        '
        'Timer5
        '
        Me.Timer5.Interval = 5000
        '
        'ctlVolume
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.VolumeBall)
        Me.Controls.Add(Me.VolumeWhite)
        Me.Controls.Add(Me.VolumeRight)
        Me.Controls.Add(Me.VolumeLeft)
        Me.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.Name = "ctlVolume"
        Me.Size = New System.Drawing.Size(100, 18)
        CType(Me.VolumeBall, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.VolumeWhite, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.VolumeRight, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.VolumeLeft, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents VolumeBall As System.Windows.Forms.PictureBox
    Friend WithEvents VolumeWhite As System.Windows.Forms.PictureBox
    Friend WithEvents VolumeRight As System.Windows.Forms.PictureBox
    Friend WithEvents VolumeLeft As System.Windows.Forms.PictureBox
    Friend WithEvents Timer5 As System.Windows.Forms.Timer

End Class
