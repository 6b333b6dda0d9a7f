<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmContact
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmContact))
        Me.pnlWeb = New System.Windows.Forms.Panel
        Me.btnWeb = New System.Windows.Forms.Button
        Me.txtWeb = New System.Windows.Forms.TextBox
        Me.Label10 = New System.Windows.Forms.Label
        Me.pnlPostcode = New System.Windows.Forms.Panel
        Me.btnZip = New System.Windows.Forms.Button
        Me.txtZip = New System.Windows.Forms.TextBox
        Me.Label13 = New System.Windows.Forms.Label
        Me.pnlTown = New System.Windows.Forms.Panel
        Me.txtTown = New System.Windows.Forms.TextBox
        Me.Label12 = New System.Windows.Forms.Label
        Me.pnlAddress = New System.Windows.Forms.Panel
        Me.txtAddress = New System.Windows.Forms.TextBox
        Me.Label5 = New System.Windows.Forms.Label
        Me.pnlPhone1 = New System.Windows.Forms.Panel
        Me.btnDial1 = New System.Windows.Forms.Button
        Me.txtPhone1 = New System.Windows.Forms.TextBox
        Me.Label6 = New System.Windows.Forms.Label
        Me.pnlCompany = New System.Windows.Forms.Panel
        Me.btlSelCompany = New System.Windows.Forms.Button
        Me.txtCompany = New System.Windows.Forms.TextBox
        Me.Label4 = New System.Windows.Forms.Label
        Me.pnlName = New System.Windows.Forms.Panel
        Me.txtName = New System.Windows.Forms.TextBox
        Me.Label3 = New System.Windows.Forms.Label
        Me.pnlType = New System.Windows.Forms.Panel
        Me.inpType = New System.Windows.Forms.ComboBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.txtNotes = New System.Windows.Forms.TextBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.btnDelete = New System.Windows.Forms.Button
        Me.btnCancel = New System.Windows.Forms.Button
        Me.btnSave = New System.Windows.Forms.Button
        Me.pnlNotes = New System.Windows.Forms.Panel
        Me.Label9 = New System.Windows.Forms.Label
        Me.txtEmail = New System.Windows.Forms.TextBox
        Me.btnEmail = New System.Windows.Forms.Button
        Me.pnlEmail = New System.Windows.Forms.Panel
        Me.pnlDock = New System.Windows.Forms.Panel
        Me.pnlUserId = New System.Windows.Forms.Panel
        Me.txtUserId = New System.Windows.Forms.TextBox
        Me.Label7 = New System.Windows.Forms.Label
        Me.pnlDepartment = New System.Windows.Forms.Panel
        Me.txtDepartment = New System.Windows.Forms.TextBox
        Me.Label11 = New System.Windows.Forms.Label
        Me.pnlPhone3 = New System.Windows.Forms.Panel
        Me.btnDial3 = New System.Windows.Forms.Button
        Me.txtPhone3 = New System.Windows.Forms.TextBox
        Me.Label14 = New System.Windows.Forms.Label
        Me.BottomLabel = New System.Windows.Forms.Label
        Me.pnlPhone2 = New System.Windows.Forms.Panel
        Me.btnDial2 = New System.Windows.Forms.Button
        Me.txtPhone2 = New System.Windows.Forms.TextBox
        Me.Label8 = New System.Windows.Forms.Label
        Me.pnlWeb.SuspendLayout()
        Me.pnlPostcode.SuspendLayout()
        Me.pnlTown.SuspendLayout()
        Me.pnlAddress.SuspendLayout()
        Me.pnlPhone1.SuspendLayout()
        Me.pnlCompany.SuspendLayout()
        Me.pnlName.SuspendLayout()
        Me.pnlType.SuspendLayout()
        Me.pnlNotes.SuspendLayout()
        Me.pnlEmail.SuspendLayout()
        Me.pnlDock.SuspendLayout()
        Me.pnlUserId.SuspendLayout()
        Me.pnlDepartment.SuspendLayout()
        Me.pnlPhone3.SuspendLayout()
        Me.pnlPhone2.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlWeb
        '
        Me.pnlWeb.Controls.Add(Me.btnWeb)
        Me.pnlWeb.Controls.Add(Me.txtWeb)
        Me.pnlWeb.Controls.Add(Me.Label10)
        Me.pnlWeb.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlWeb.Location = New System.Drawing.Point(0, 214)
        Me.pnlWeb.Name = "pnlWeb"
        Me.pnlWeb.Size = New System.Drawing.Size(398, 28)
        Me.pnlWeb.TabIndex = 24
        '
        'btnWeb
        '
        Me.btnWeb.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnWeb.Image = CType(resources.GetObject("btnWeb.Image"), System.Drawing.Image)
        Me.btnWeb.Location = New System.Drawing.Point(372, 4)
        Me.btnWeb.Name = "btnWeb"
        Me.btnWeb.Size = New System.Drawing.Size(25, 25)
        Me.btnWeb.TabIndex = 26
        Me.btnWeb.UseVisualStyleBackColor = True
        '
        'txtWeb
        '
        Me.txtWeb.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtWeb.Location = New System.Drawing.Point(117, 5)
        Me.txtWeb.Name = "txtWeb"
        Me.txtWeb.Size = New System.Drawing.Size(254, 23)
        Me.txtWeb.TabIndex = 25
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(6, 8)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(55, 15)
        Me.Label10.TabIndex = 24
        Me.Label10.Text = "&Web site:"
        '
        'pnlPostcode
        '
        Me.pnlPostcode.Controls.Add(Me.btnZip)
        Me.pnlPostcode.Controls.Add(Me.txtZip)
        Me.pnlPostcode.Controls.Add(Me.Label13)
        Me.pnlPostcode.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlPostcode.Location = New System.Drawing.Point(0, 186)
        Me.pnlPostcode.Name = "pnlPostcode"
        Me.pnlPostcode.Size = New System.Drawing.Size(398, 28)
        Me.pnlPostcode.TabIndex = 21
        '
        'btnZip
        '
        Me.btnZip.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnZip.Location = New System.Drawing.Point(416, 4)
        Me.btnZip.Name = "btnZip"
        Me.btnZip.Size = New System.Drawing.Size(25, 25)
        Me.btnZip.TabIndex = 23
        Me.btnZip.UseVisualStyleBackColor = True
        '
        'txtZip
        '
        Me.txtZip.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtZip.Location = New System.Drawing.Point(117, 5)
        Me.txtZip.Name = "txtZip"
        Me.txtZip.Size = New System.Drawing.Size(130, 23)
        Me.txtZip.TabIndex = 22
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.Location = New System.Drawing.Point(6, 8)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(71, 15)
        Me.Label13.TabIndex = 21
        Me.Label13.Text = "P&ostal code:"
        '
        'pnlTown
        '
        Me.pnlTown.Controls.Add(Me.txtTown)
        Me.pnlTown.Controls.Add(Me.Label12)
        Me.pnlTown.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlTown.Location = New System.Drawing.Point(0, 158)
        Me.pnlTown.Name = "pnlTown"
        Me.pnlTown.Size = New System.Drawing.Size(398, 28)
        Me.pnlTown.TabIndex = 19
        '
        'txtTown
        '
        Me.txtTown.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtTown.Location = New System.Drawing.Point(117, 5)
        Me.txtTown.Name = "txtTown"
        Me.txtTown.Size = New System.Drawing.Size(279, 23)
        Me.txtTown.TabIndex = 20
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Location = New System.Drawing.Point(6, 8)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(40, 15)
        Me.Label12.TabIndex = 19
        Me.Label12.Text = "&Town:"
        '
        'pnlAddress
        '
        Me.pnlAddress.Controls.Add(Me.txtAddress)
        Me.pnlAddress.Controls.Add(Me.Label5)
        Me.pnlAddress.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlAddress.Location = New System.Drawing.Point(0, 112)
        Me.pnlAddress.Name = "pnlAddress"
        Me.pnlAddress.Size = New System.Drawing.Size(398, 46)
        Me.pnlAddress.TabIndex = 17
        '
        'txtAddress
        '
        Me.txtAddress.AcceptsReturn = True
        Me.txtAddress.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtAddress.Location = New System.Drawing.Point(117, 5)
        Me.txtAddress.Multiline = True
        Me.txtAddress.Name = "txtAddress"
        Me.txtAddress.Size = New System.Drawing.Size(279, 36)
        Me.txtAddress.TabIndex = 18
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(6, 8)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(52, 15)
        Me.Label5.TabIndex = 17
        Me.Label5.Text = "&Address:"
        '
        'pnlPhone1
        '
        Me.pnlPhone1.Controls.Add(Me.btnDial1)
        Me.pnlPhone1.Controls.Add(Me.txtPhone1)
        Me.pnlPhone1.Controls.Add(Me.Label6)
        Me.pnlPhone1.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlPhone1.Location = New System.Drawing.Point(0, 84)
        Me.pnlPhone1.Name = "pnlPhone1"
        Me.pnlPhone1.Size = New System.Drawing.Size(398, 28)
        Me.pnlPhone1.TabIndex = 8
        '
        'btnDial1
        '
        Me.btnDial1.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnDial1.Image = CType(resources.GetObject("btnDial1.Image"), System.Drawing.Image)
        Me.btnDial1.Location = New System.Drawing.Point(372, 4)
        Me.btnDial1.Name = "btnDial1"
        Me.btnDial1.Size = New System.Drawing.Size(25, 25)
        Me.btnDial1.TabIndex = 10
        Me.btnDial1.UseVisualStyleBackColor = True
        '
        'txtPhone1
        '
        Me.txtPhone1.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtPhone1.Location = New System.Drawing.Point(117, 5)
        Me.txtPhone1.Name = "txtPhone1"
        Me.txtPhone1.Size = New System.Drawing.Size(254, 23)
        Me.txtPhone1.TabIndex = 9
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(6, 8)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(44, 15)
        Me.Label6.TabIndex = 8
        Me.Label6.Text = "Phone:"
        '
        'pnlCompany
        '
        Me.pnlCompany.Controls.Add(Me.btlSelCompany)
        Me.pnlCompany.Controls.Add(Me.txtCompany)
        Me.pnlCompany.Controls.Add(Me.Label4)
        Me.pnlCompany.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlCompany.Location = New System.Drawing.Point(0, 56)
        Me.pnlCompany.Name = "pnlCompany"
        Me.pnlCompany.Size = New System.Drawing.Size(398, 28)
        Me.pnlCompany.TabIndex = 5
        '
        'btlSelCompany
        '
        Me.btlSelCompany.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btlSelCompany.Location = New System.Drawing.Point(416, 4)
        Me.btlSelCompany.Name = "btlSelCompany"
        Me.btlSelCompany.Size = New System.Drawing.Size(25, 25)
        Me.btlSelCompany.TabIndex = 7
        Me.btlSelCompany.UseVisualStyleBackColor = True
        Me.btlSelCompany.Visible = False
        '
        'txtCompany
        '
        Me.txtCompany.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtCompany.Location = New System.Drawing.Point(117, 5)
        Me.txtCompany.Name = "txtCompany"
        Me.txtCompany.Size = New System.Drawing.Size(279, 23)
        Me.txtCompany.TabIndex = 6
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(6, 8)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(62, 15)
        Me.Label4.TabIndex = 5
        Me.Label4.Text = "&Company:"
        '
        'pnlName
        '
        Me.pnlName.Controls.Add(Me.txtName)
        Me.pnlName.Controls.Add(Me.Label3)
        Me.pnlName.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlName.Location = New System.Drawing.Point(0, 28)
        Me.pnlName.Name = "pnlName"
        Me.pnlName.Size = New System.Drawing.Size(398, 28)
        Me.pnlName.TabIndex = 3
        '
        'txtName
        '
        Me.txtName.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtName.Location = New System.Drawing.Point(117, 5)
        Me.txtName.Name = "txtName"
        Me.txtName.Size = New System.Drawing.Size(279, 23)
        Me.txtName.TabIndex = 4
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(6, 8)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(42, 15)
        Me.Label3.TabIndex = 3
        Me.Label3.Text = "&Name:"
        '
        'pnlType
        '
        Me.pnlType.Controls.Add(Me.inpType)
        Me.pnlType.Controls.Add(Me.Label1)
        Me.pnlType.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlType.Location = New System.Drawing.Point(0, 0)
        Me.pnlType.Name = "pnlType"
        Me.pnlType.Size = New System.Drawing.Size(398, 28)
        Me.pnlType.TabIndex = 0
        '
        'inpType
        '
        Me.inpType.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.inpType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.inpType.FormattingEnabled = True
        Me.inpType.Location = New System.Drawing.Point(117, 5)
        Me.inpType.Name = "inpType"
        Me.inpType.Size = New System.Drawing.Size(279, 23)
        Me.inpType.TabIndex = 2
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(6, 8)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(78, 15)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "Contact t&ype:"
        '
        'txtNotes
        '
        Me.txtNotes.AcceptsReturn = True
        Me.txtNotes.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtNotes.Location = New System.Drawing.Point(117, 8)
        Me.txtNotes.Multiline = True
        Me.txtNotes.Name = "txtNotes"
        Me.txtNotes.Size = New System.Drawing.Size(281, 71)
        Me.txtNotes.TabIndex = 25
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(6, 11)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(41, 15)
        Me.Label2.TabIndex = 24
        Me.Label2.Text = "&Notes:"
        '
        'btnDelete
        '
        Me.btnDelete.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnDelete.Enabled = False
        Me.btnDelete.Location = New System.Drawing.Point(128, 381)
        Me.btnDelete.Name = "btnDelete"
        Me.btnDelete.Size = New System.Drawing.Size(90, 25)
        Me.btnDelete.TabIndex = 30
        Me.btnDelete.Text = "&Delete"
        Me.btnDelete.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.btnDelete.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(320, 381)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(90, 25)
        Me.btnCancel.TabIndex = 32
        Me.btnCancel.Text = "Cance&l"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'btnSave
        '
        Me.btnSave.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnSave.Location = New System.Drawing.Point(224, 381)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(90, 25)
        Me.btnSave.TabIndex = 31
        Me.btnSave.Text = "&Save"
        Me.btnSave.UseVisualStyleBackColor = True
        '
        'pnlNotes
        '
        Me.pnlNotes.Controls.Add(Me.Label2)
        Me.pnlNotes.Controls.Add(Me.txtNotes)
        Me.pnlNotes.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlNotes.Location = New System.Drawing.Point(0, 382)
        Me.pnlNotes.Name = "pnlNotes"
        Me.pnlNotes.Size = New System.Drawing.Size(398, 86)
        Me.pnlNotes.TabIndex = 33
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(6, 8)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(39, 15)
        Me.Label9.TabIndex = 27
        Me.Label9.Text = "&Email:"
        '
        'txtEmail
        '
        Me.txtEmail.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtEmail.Location = New System.Drawing.Point(117, 5)
        Me.txtEmail.Name = "txtEmail"
        Me.txtEmail.Size = New System.Drawing.Size(254, 23)
        Me.txtEmail.TabIndex = 28
        '
        'btnEmail
        '
        Me.btnEmail.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnEmail.Image = CType(resources.GetObject("btnEmail.Image"), System.Drawing.Image)
        Me.btnEmail.Location = New System.Drawing.Point(372, 4)
        Me.btnEmail.Name = "btnEmail"
        Me.btnEmail.Size = New System.Drawing.Size(25, 25)
        Me.btnEmail.TabIndex = 29
        Me.btnEmail.UseVisualStyleBackColor = True
        '
        'pnlEmail
        '
        Me.pnlEmail.Controls.Add(Me.btnEmail)
        Me.pnlEmail.Controls.Add(Me.txtEmail)
        Me.pnlEmail.Controls.Add(Me.Label9)
        Me.pnlEmail.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlEmail.Location = New System.Drawing.Point(0, 242)
        Me.pnlEmail.Name = "pnlEmail"
        Me.pnlEmail.Size = New System.Drawing.Size(398, 28)
        Me.pnlEmail.TabIndex = 27
        '
        'pnlDock
        '
        Me.pnlDock.Controls.Add(Me.BottomLabel)
        Me.pnlDock.Controls.Add(Me.pnlNotes)
        Me.pnlDock.Controls.Add(Me.pnlUserId)
        Me.pnlDock.Controls.Add(Me.pnlDepartment)
        Me.pnlDock.Controls.Add(Me.pnlPhone3)
        Me.pnlDock.Controls.Add(Me.pnlPhone2)
        Me.pnlDock.Controls.Add(Me.pnlEmail)
        Me.pnlDock.Controls.Add(Me.pnlWeb)
        Me.pnlDock.Controls.Add(Me.pnlPostcode)
        Me.pnlDock.Controls.Add(Me.pnlTown)
        Me.pnlDock.Controls.Add(Me.pnlAddress)
        Me.pnlDock.Controls.Add(Me.pnlPhone1)
        Me.pnlDock.Controls.Add(Me.pnlCompany)
        Me.pnlDock.Controls.Add(Me.pnlName)
        Me.pnlDock.Controls.Add(Me.pnlType)
        Me.pnlDock.Location = New System.Drawing.Point(12, 13)
        Me.pnlDock.Name = "pnlDock"
        Me.pnlDock.Size = New System.Drawing.Size(398, 354)
        Me.pnlDock.TabIndex = 34
        '
        'pnlUserId
        '
        Me.pnlUserId.Controls.Add(Me.txtUserId)
        Me.pnlUserId.Controls.Add(Me.Label7)
        Me.pnlUserId.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlUserId.Location = New System.Drawing.Point(0, 354)
        Me.pnlUserId.Name = "pnlUserId"
        Me.pnlUserId.Size = New System.Drawing.Size(398, 28)
        Me.pnlUserId.TabIndex = 34
        '
        'txtUserId
        '
        Me.txtUserId.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtUserId.Location = New System.Drawing.Point(117, 5)
        Me.txtUserId.Name = "txtUserId"
        Me.txtUserId.Size = New System.Drawing.Size(279, 23)
        Me.txtUserId.TabIndex = 20
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(6, 8)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(46, 15)
        Me.Label7.TabIndex = 19
        Me.Label7.Text = "&User Id:"
        '
        'pnlDepartment
        '
        Me.pnlDepartment.Controls.Add(Me.txtDepartment)
        Me.pnlDepartment.Controls.Add(Me.Label11)
        Me.pnlDepartment.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlDepartment.Location = New System.Drawing.Point(0, 326)
        Me.pnlDepartment.Name = "pnlDepartment"
        Me.pnlDepartment.Size = New System.Drawing.Size(398, 28)
        Me.pnlDepartment.TabIndex = 36
        '
        'txtDepartment
        '
        Me.txtDepartment.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtDepartment.Location = New System.Drawing.Point(117, 5)
        Me.txtDepartment.Name = "txtDepartment"
        Me.txtDepartment.Size = New System.Drawing.Size(279, 23)
        Me.txtDepartment.TabIndex = 6
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(6, 8)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(73, 15)
        Me.Label11.TabIndex = 5
        Me.Label11.Text = "De&partment:"
        '
        'pnlPhone3
        '
        Me.pnlPhone3.Controls.Add(Me.btnDial3)
        Me.pnlPhone3.Controls.Add(Me.txtPhone3)
        Me.pnlPhone3.Controls.Add(Me.Label14)
        Me.pnlPhone3.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlPhone3.Location = New System.Drawing.Point(0, 298)
        Me.pnlPhone3.Name = "pnlPhone3"
        Me.pnlPhone3.Size = New System.Drawing.Size(398, 28)
        Me.pnlPhone3.TabIndex = 37
        '
        'btnDial3
        '
        Me.btnDial3.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnDial3.Image = CType(resources.GetObject("btnDial3.Image"), System.Drawing.Image)
        Me.btnDial3.Location = New System.Drawing.Point(372, 4)
        Me.btnDial3.Name = "btnDial3"
        Me.btnDial3.Size = New System.Drawing.Size(25, 25)
        Me.btnDial3.TabIndex = 10
        Me.btnDial3.UseVisualStyleBackColor = True
        '
        'txtPhone3
        '
        Me.txtPhone3.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtPhone3.Location = New System.Drawing.Point(117, 5)
        Me.txtPhone3.Name = "txtPhone3"
        Me.txtPhone3.Size = New System.Drawing.Size(254, 23)
        Me.txtPhone3.TabIndex = 9
        '
        'Label14
        '
        Me.Label14.AutoSize = True
        Me.Label14.Location = New System.Drawing.Point(6, 8)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(47, 15)
        Me.Label14.TabIndex = 8
        Me.Label14.Text = "&Mobile:"
        '
        'BottomLabel
        '
        Me.BottomLabel.Dock = System.Windows.Forms.DockStyle.Top
        Me.BottomLabel.Location = New System.Drawing.Point(0, 468)
        Me.BottomLabel.Name = "BottomLabel"
        Me.BottomLabel.Size = New System.Drawing.Size(398, 1)
        Me.BottomLabel.TabIndex = 3
        '
        'pnlPhone2
        '
        Me.pnlPhone2.Controls.Add(Me.btnDial2)
        Me.pnlPhone2.Controls.Add(Me.txtPhone2)
        Me.pnlPhone2.Controls.Add(Me.Label8)
        Me.pnlPhone2.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlPhone2.Location = New System.Drawing.Point(0, 270)
        Me.pnlPhone2.Name = "pnlPhone2"
        Me.pnlPhone2.Size = New System.Drawing.Size(398, 28)
        Me.pnlPhone2.TabIndex = 35
        '
        'btnDial2
        '
        Me.btnDial2.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnDial2.Image = CType(resources.GetObject("btnDial2.Image"), System.Drawing.Image)
        Me.btnDial2.Location = New System.Drawing.Point(372, 4)
        Me.btnDial2.Name = "btnDial2"
        Me.btnDial2.Size = New System.Drawing.Size(25, 25)
        Me.btnDial2.TabIndex = 10
        Me.btnDial2.UseVisualStyleBackColor = True
        '
        'txtPhone2
        '
        Me.txtPhone2.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtPhone2.Location = New System.Drawing.Point(117, 5)
        Me.txtPhone2.Name = "txtPhone2"
        Me.txtPhone2.Size = New System.Drawing.Size(254, 23)
        Me.txtPhone2.TabIndex = 9
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(6, 8)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(29, 15)
        Me.Label8.TabIndex = 8
        Me.Label8.Text = "&DDI:"
        '
        'frmContact
        '
        Me.AcceptButton = Me.btnSave
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(421, 414)
        Me.Controls.Add(Me.btnSave)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnDelete)
        Me.Controls.Add(Me.pnlDock)
        Me.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MaximumSize = New System.Drawing.Size(600, 600)
        Me.Name = "frmContact"
        Me.Text = "Contact"
        Me.pnlWeb.ResumeLayout(False)
        Me.pnlWeb.PerformLayout()
        Me.pnlPostcode.ResumeLayout(False)
        Me.pnlPostcode.PerformLayout()
        Me.pnlTown.ResumeLayout(False)
        Me.pnlTown.PerformLayout()
        Me.pnlAddress.ResumeLayout(False)
        Me.pnlAddress.PerformLayout()
        Me.pnlPhone1.ResumeLayout(False)
        Me.pnlPhone1.PerformLayout()
        Me.pnlCompany.ResumeLayout(False)
        Me.pnlCompany.PerformLayout()
        Me.pnlName.ResumeLayout(False)
        Me.pnlName.PerformLayout()
        Me.pnlType.ResumeLayout(False)
        Me.pnlType.PerformLayout()
        Me.pnlNotes.ResumeLayout(False)
        Me.pnlNotes.PerformLayout()
        Me.pnlEmail.ResumeLayout(False)
        Me.pnlEmail.PerformLayout()
        Me.pnlDock.ResumeLayout(False)
        Me.pnlUserId.ResumeLayout(False)
        Me.pnlUserId.PerformLayout()
        Me.pnlDepartment.ResumeLayout(False)
        Me.pnlDepartment.PerformLayout()
        Me.pnlPhone3.ResumeLayout(False)
        Me.pnlPhone3.PerformLayout()
        Me.pnlPhone2.ResumeLayout(False)
        Me.pnlPhone2.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents txtNotes As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents pnlName As System.Windows.Forms.Panel
    Friend WithEvents txtName As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents pnlType As System.Windows.Forms.Panel
    Friend WithEvents inpType As System.Windows.Forms.ComboBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents pnlCompany As System.Windows.Forms.Panel
    Friend WithEvents btlSelCompany As System.Windows.Forms.Button
    Friend WithEvents txtCompany As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents pnlAddress As System.Windows.Forms.Panel
    Friend WithEvents txtAddress As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents pnlPhone1 As System.Windows.Forms.Panel
    Friend WithEvents txtPhone1 As System.Windows.Forms.TextBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents btnDial1 As System.Windows.Forms.Button
    Friend WithEvents pnlWeb As System.Windows.Forms.Panel
    Friend WithEvents btnWeb As System.Windows.Forms.Button
    Friend WithEvents txtWeb As System.Windows.Forms.TextBox
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents btnSave As System.Windows.Forms.Button
    Friend WithEvents btnDelete As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents pnlPostcode As System.Windows.Forms.Panel
    Friend WithEvents btnZip As System.Windows.Forms.Button
    Friend WithEvents txtZip As System.Windows.Forms.TextBox
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents pnlTown As System.Windows.Forms.Panel
    Friend WithEvents txtTown As System.Windows.Forms.TextBox
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents pnlNotes As System.Windows.Forms.Panel
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents txtEmail As System.Windows.Forms.TextBox
    Friend WithEvents btnEmail As System.Windows.Forms.Button
    Friend WithEvents pnlEmail As System.Windows.Forms.Panel
    Friend WithEvents pnlDock As System.Windows.Forms.Panel
    Friend WithEvents BottomLabel As System.Windows.Forms.Label
    Friend WithEvents pnlUserId As System.Windows.Forms.Panel
    Friend WithEvents txtUserId As System.Windows.Forms.TextBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents pnlPhone2 As System.Windows.Forms.Panel
    Friend WithEvents btnDial2 As System.Windows.Forms.Button
    Friend WithEvents txtPhone2 As System.Windows.Forms.TextBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents pnlDepartment As System.Windows.Forms.Panel
    Friend WithEvents txtDepartment As System.Windows.Forms.TextBox
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents pnlPhone3 As System.Windows.Forms.Panel
    Friend WithEvents btnDial3 As System.Windows.Forms.Button
    Friend WithEvents txtPhone3 As System.Windows.Forms.TextBox
    Friend WithEvents Label14 As System.Windows.Forms.Label
End Class
