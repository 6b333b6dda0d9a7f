<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ConfigControl3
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
        Me.txtDevice = New System.Windows.Forms.TextBox()
        Me.ELabel = New System.Windows.Forms.Label()
        Me.locArea = New System.Windows.Forms.ComboBox()
        Me.lLocArea = New System.Windows.Forms.Label()
        Me.locCountry = New System.Windows.Forms.ComboBox()
        Me.Label49 = New System.Windows.Forms.Label()
        Me.Label50 = New System.Windows.Forms.Label()
        Me.Label47 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'txtDevice
        '
        Me.txtDevice.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtDevice.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.txtDevice.Location = New System.Drawing.Point(115, 36)
        Me.txtDevice.Name = "txtDevice"
        Me.txtDevice.Size = New System.Drawing.Size(257, 23)
        Me.txtDevice.TabIndex = 7
        '
        'ELabel
        '
        Me.ELabel.AutoSize = True
        Me.ELabel.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.ELabel.Location = New System.Drawing.Point(0, 39)
        Me.ELabel.Name = "ELabel"
        Me.ELabel.Size = New System.Drawing.Size(60, 15)
        Me.ELabel.TabIndex = 6
        Me.ELabel.Text = "E&xtension:"
        '
        'locArea
        '
        Me.locArea.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.locArea.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.SuggestAppend
        Me.locArea.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.ListItems
        Me.locArea.FormattingEnabled = True
        Me.locArea.Location = New System.Drawing.Point(115, 150)
        Me.locArea.Name = "locArea"
        Me.locArea.Size = New System.Drawing.Size(257, 23)
        Me.locArea.TabIndex = 13
        '
        'lLocArea
        '
        Me.lLocArea.AutoSize = True
        Me.lLocArea.Location = New System.Drawing.Point(0, 150)
        Me.lLocArea.Name = "lLocArea"
        Me.lLocArea.Padding = New System.Windows.Forms.Padding(0, 3, 0, 0)
        Me.lLocArea.Size = New System.Drawing.Size(63, 18)
        Me.lLocArea.TabIndex = 12
        Me.lLocArea.Text = "&Area code:"
        '
        'locCountry
        '
        Me.locCountry.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.locCountry.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.SuggestAppend
        Me.locCountry.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.ListItems
        Me.locCountry.FormattingEnabled = True
        Me.locCountry.Location = New System.Drawing.Point(115, 123)
        Me.locCountry.Name = "locCountry"
        Me.locCountry.Size = New System.Drawing.Size(257, 23)
        Me.locCountry.TabIndex = 11
        '
        'Label49
        '
        Me.Label49.AutoSize = True
        Me.Label49.Location = New System.Drawing.Point(0, 123)
        Me.Label49.Name = "Label49"
        Me.Label49.Padding = New System.Windows.Forms.Padding(0, 3, 0, 0)
        Me.Label49.Size = New System.Drawing.Size(53, 18)
        Me.Label49.TabIndex = 10
        Me.Label49.Text = "&Country:"
        '
        'Label50
        '
        Me.Label50.AutoSize = True
        Me.Label50.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.Label50.Location = New System.Drawing.Point(0, 91)
        Me.Label50.Name = "Label50"
        Me.Label50.Padding = New System.Windows.Forms.Padding(0, 3, 0, 0)
        Me.Label50.Size = New System.Drawing.Size(111, 18)
        Me.Label50.TabIndex = 57
        Me.Label50.Text = "Select your location"
        '
        'Label47
        '
        Me.Label47.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label47.BackColor = System.Drawing.Color.Silver
        Me.Label47.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.Label47.Location = New System.Drawing.Point(0, 75)
        Me.Label47.Name = "Label47"
        Me.Label47.Size = New System.Drawing.Size(372, 1)
        Me.Label47.TabIndex = 52
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Bold)
        Me.Label3.Location = New System.Drawing.Point(1, -2)
        Me.Label3.Name = "Label3"
        Me.Label3.Padding = New System.Windows.Forms.Padding(0, 3, 0, 0)
        Me.Label3.Size = New System.Drawing.Size(126, 18)
        Me.Label3.TabIndex = 0
        Me.Label3.Text = "Demonstration mode"
        '
        'ConfigControl3
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.Transparent
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.locArea)
        Me.Controls.Add(Me.lLocArea)
        Me.Controls.Add(Me.locCountry)
        Me.Controls.Add(Me.Label49)
        Me.Controls.Add(Me.Label50)
        Me.Controls.Add(Me.Label47)
        Me.Controls.Add(Me.txtDevice)
        Me.Controls.Add(Me.ELabel)
        Me.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.Name = "ConfigControl3"
        Me.Size = New System.Drawing.Size(372, 185)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents txtDevice As System.Windows.Forms.TextBox
    Friend WithEvents ELabel As System.Windows.Forms.Label
    Friend WithEvents locArea As System.Windows.Forms.ComboBox
    Friend WithEvents lLocArea As System.Windows.Forms.Label
    Friend WithEvents locCountry As System.Windows.Forms.ComboBox
    Friend WithEvents Label49 As System.Windows.Forms.Label
    Friend WithEvents Label50 As System.Windows.Forms.Label
    Friend WithEvents Label47 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label

End Class
