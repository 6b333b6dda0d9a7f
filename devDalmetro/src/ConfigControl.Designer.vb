<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ConfigControl
    Inherits System.Windows.Forms.UserControl

    'UserControl überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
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

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ConfigControl))
        Me.txtServer = New System.Windows.Forms.TextBox()
        Me.ELabel = New System.Windows.Forms.Label()
        Me.txtPIN = New System.Windows.Forms.TextBox()
        Me.PLabel = New System.Windows.Forms.Label()
        Me.txtCustomer = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtDevice = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.lLogo = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'txtServer
        '
        Me.txtServer.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtServer.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.txtServer.Location = New System.Drawing.Point(115, 4)
        Me.txtServer.Name = "txtServer"
        Me.txtServer.Size = New System.Drawing.Size(119, 23)
        Me.txtServer.TabIndex = 1
        '
        'ELabel
        '
        Me.ELabel.AutoSize = True
        Me.ELabel.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.ELabel.Location = New System.Drawing.Point(0, 7)
        Me.ELabel.Name = "ELabel"
        Me.ELabel.Size = New System.Drawing.Size(42, 15)
        Me.ELabel.TabIndex = 0
        Me.ELabel.Text = "Ser&ver:"
        '
        'txtPIN
        '
        Me.txtPIN.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtPIN.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.txtPIN.Location = New System.Drawing.Point(115, 91)
        Me.txtPIN.Name = "txtPIN"
        Me.txtPIN.Size = New System.Drawing.Size(119, 23)
        Me.txtPIN.TabIndex = 7
        Me.txtPIN.UseSystemPasswordChar = True
        '
        'PLabel
        '
        Me.PLabel.AutoSize = True
        Me.PLabel.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.PLabel.Location = New System.Drawing.Point(0, 94)
        Me.PLabel.Name = "PLabel"
        Me.PLabel.Size = New System.Drawing.Size(87, 15)
        Me.PLabel.TabIndex = 6
        Me.PLabel.Text = "&Voice mail PIN:"
        '
        'txtCustomer
        '
        Me.txtCustomer.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtCustomer.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.txtCustomer.Location = New System.Drawing.Point(115, 33)
        Me.txtCustomer.Name = "txtCustomer"
        Me.txtCustomer.Size = New System.Drawing.Size(119, 23)
        Me.txtCustomer.TabIndex = 3
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.Label1.Location = New System.Drawing.Point(0, 36)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(62, 15)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "&Customer:"
        '
        'txtDevice
        '
        Me.txtDevice.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtDevice.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.txtDevice.Location = New System.Drawing.Point(115, 62)
        Me.txtDevice.Name = "txtDevice"
        Me.txtDevice.Size = New System.Drawing.Size(119, 23)
        Me.txtDevice.TabIndex = 5
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.Label2.Location = New System.Drawing.Point(0, 65)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(60, 15)
        Me.Label2.TabIndex = 4
        Me.Label2.Text = "&Extension:"
        '
        'lLogo
        '
        Me.lLogo.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lLogo.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.lLogo.Image = CType(resources.GetObject("lLogo.Image"), System.Drawing.Image)
        Me.lLogo.Location = New System.Drawing.Point(251, 2)
        Me.lLogo.Name = "lLogo"
        Me.lLogo.Size = New System.Drawing.Size(122, 118)
        Me.lLogo.TabIndex = 8
        '
        'ConfigControl
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.Transparent
        Me.Controls.Add(Me.lLogo)
        Me.Controls.Add(Me.txtDevice)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.txtCustomer)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.txtPIN)
        Me.Controls.Add(Me.PLabel)
        Me.Controls.Add(Me.txtServer)
        Me.Controls.Add(Me.ELabel)
        Me.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.Name = "ConfigControl"
        Me.Size = New System.Drawing.Size(372, 120)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents txtServer As System.Windows.Forms.TextBox
    Friend WithEvents ELabel As System.Windows.Forms.Label
    Friend WithEvents txtPIN As System.Windows.Forms.TextBox
    Friend WithEvents PLabel As System.Windows.Forms.Label
    Friend WithEvents txtCustomer As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtDevice As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents lLogo As System.Windows.Forms.Label

End Class
