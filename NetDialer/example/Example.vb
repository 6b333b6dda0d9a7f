' Does the part of the other program and of the loader that injects NetDialer into it: a customer form with a
' labelled phone box and a contact grid, handed to clsInteract.initializeForm with a packet naming both.
Imports System.Drawing
Imports System.Windows.Forms
Imports NetDialer

Module Example
    Sub Main()
        Dim f As New Form With {.Name = "frmCustomer", .Text = "Customer", .Size = New Size(360, 220)}
        f.Controls.Add(New Label With {.Name = "lblPhone", .Text = "Phone:", .Bounds = New Rectangle(10, 14, 50, 20)})
        Dim txtPhone As New TextBox With {.Name = "txtPhone", .Text = "0123 456789", .Bounds = New Rectangle(65, 12, 150, 20)}
        f.Controls.Add(txtPhone)
        Dim pnl As New Panel With {.Name = "PanelContact", .Bounds = New Rectangle(10, 50, 320, 110)}
        Dim dv As New DataGridView With {.Name = "DataGridViewContact", .Dock = DockStyle.Fill, .ColumnCount = 2, .AllowUserToAddRows = False}
        dv.Rows.Add("Home:", "0201 111")
        dv.Rows.Add("Work:", "0202 222")
        pnl.Controls.Add(dv)
        f.Controls.Add(pnl)
        Dim sPacket = "<Packet><Item><Form>frmCustomer</Form><Textbox>txtPhone</Textbox></Item>" &
                      "<Item><Form>frmCustomer</Form><Textbox>DataGridViewContact</Textbox></Item></Packet>"
        Console.WriteLine(clsInteract.initializeForm(f.Handle, sPacket))
        Console.WriteLine(clsInteract.interrogateControl(txtPhone.Handle, ""))
        AddHandler f.Shown, Sub()
                                For Each b In f.Controls.OfType(Of btnDial)().Concat(dv.Controls.OfType(Of btnDial)())
                                    Console.WriteLine(clsInteract.DialText(b))
                                Next
                            End Sub
        Application.Run(f)
    End Sub
End Module
