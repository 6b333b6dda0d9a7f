Imports System.Drawing
Imports System.Reflection
Imports System.Windows.Forms
Imports NetDialer

' The other program's part (the loader calling clsInteract inside it) is done in-process on forms made here.
Public Class NetDialerTests

    ''' <summary>
    ''' Adds a TextBox at a fixed Top of 10 with the given left edge and width to the parent, and
    ''' returns it so a test can change its text or take its handle.
    ''' </summary>
    Private Shared Function Box(parent As Control, name As String, x As Integer, w As Integer, text As String) As TextBox
        Dim t As New TextBox With {.Name = name, .Left = x, .Top = 10, .Width = w, .Text = text}
        parent.Controls.Add(t)
        Return t
    End Function

    ''' <summary>
    ''' Builds the customer form. txtPhone spans 100 to 200 inside the 240-wide pnlMain, next to the
    ''' labels. txtMobile spans 10 to 145 inside the 150-wide pnlSide, leaving 5 pixels.
    ''' PanelContact holds a two-column grid with two label and number rows.
    ''' </summary>
    Private Shared Function Customer() As Form
        Dim f As New Form With {.Name = "frmCustomer", .Size = New Size(500, 260)}
        Dim pnlMain As New Panel With {.Name = "pnlMain", .Bounds = New Rectangle(0, 0, 240, 60)}
        pnlMain.Controls.Add(New Label With {.Name = "lblCustomer", .Text = "Customer", .Bounds = New Rectangle(0, 12, 40, 20)})
        pnlMain.Controls.Add(New Label With {.Name = "lblPhone", .Text = "Phone:", .Bounds = New Rectangle(45, 12, 50, 20)})
        Box(pnlMain, "txtPhone", 100, 100, "0123 456")
        Dim pnlSide As New Panel With {.Name = "pnlSide", .Bounds = New Rectangle(250, 0, 150, 60)}
        Box(pnlSide, "txtMobile", 10, 135, "0777")
        Dim pnlContact As New Panel With {.Name = "PanelContact", .Bounds = New Rectangle(0, 70, 300, 150)}
        Dim dv As New DataGridView With {.Name = "DataGridViewContact", .Dock = DockStyle.Fill, .AllowUserToAddRows = False, .ColumnCount = 2}
        dv.Rows.Add("Home:", "0201 111")
        dv.Rows.Add("Work:", "0202 222")
        pnlContact.Controls.Add(dv)
        f.Controls.AddRange({pnlMain, pnlSide, pnlContact})
        Return f
    End Function

    ''' <summary>
    ''' Wraps each box name in its own Item under frmCustomer, so one packet can ask initializeForm
    ''' for several boxes.
    ''' </summary>
    Private Shared Function Packet(ParamArray boxes() As String) As String
        Return "<Packet>" & String.Concat(boxes.Select(Function(b) "<Item><Form>frmCustomer</Form><Textbox>" & b & "</Textbox></Item>")) & "</Packet>"
    End Function

    ''' <summary>
    ''' Single throws unless the parent holds exactly one btnDial, so each use also checks that only
    ''' one button was added.
    ''' </summary>
    Private Shared Function DialButton(parent As Control) As btnDial
        Return parent.Controls.OfType(Of btnDial)().Single()
    End Function

    <Fact>
    Public Sub InitializeFormPlacesButtonsBesideTheNamedBoxes()
        Using f = Customer()
            Dim phone = f.Controls("pnlMain").Controls("txtPhone"), mobile = f.Controls("pnlSide").Controls("txtMobile")
            ' A textbox handle is refused as a window, an unknown box name is refused as a
            ' control, and only the form handle with known names succeeds.
            Assert.Equal("NOWINDOW", clsInteract.initializeForm(phone.Handle, Packet("txtPhone")))
            Assert.Equal("NOCONTROL", clsInteract.initializeForm(f.Handle, Packet("txtFax")))
            Assert.Equal("SUCCESS", clsInteract.initializeForm(f.Handle, Packet("txtPhone", "txtMobile")))
            Dim b = DialButton(phone.Parent)
            Assert.Same(phone, b.Tag)
            ' txtPhone ends at 100 + 100 = 200 and pnlMain is 240 wide, so a 21-pixel button fits
            ' beside it at 200, one pixel above the box's top of 10.
            Assert.Equal(New Rectangle(200, 9, 21, 21), b.Bounds) ' right of the box
            b = DialButton(mobile.Parent)
            ' txtMobile ends at 145, and 145 + 21 passes pnlSide's width of 150, so the button's
            ' left edge is expected at 125, inside the box.
            Assert.Equal(New Rectangle(125, 7, 21, 21), b.Bounds) ' no room in its panel: over the box's right end
        End Using
    End Sub

    <Fact>
    Public Sub ContactGridGetsAButtonPerPhoneRow()
        Using f = Customer()
            Assert.Equal("SUCCESS", clsInteract.initializeForm(f.Handle, Packet("DataGridViewContact")))
            ' The form is shown and its messages pumped before the grid's buttons are collected.
            f.Show()
            Application.DoEvents()
            Dim dv = f.Controls("PanelContact").Controls("DataGridViewContact")
            ' Sorting the texts makes the check independent of the order in which the buttons were
            ' added.
            Dim texts = dv.Controls.OfType(Of btnDial)().Select(Function(b) clsInteract.DialText(b)).OrderBy(Function(s) s).ToList()
            Assert.Equal({"Dial(0201 111)", "Dial(0202 222)"}, texts)
        End Using
    End Sub

    <Fact>
    Public Sub InterrogateDescribesTheControlAndItsLabel()
        Using f = Customer()
            Dim phone = f.Controls("pnlMain").Controls("txtPhone")
            ' The returned string is parsed as a packet. FullName is expected to join the parent
            ' panel's name and the box's name.
            Dim x = UCClient.UCDatabase.StringToPacket(clsInteract.interrogateControl(phone.Handle, ""))
            Assert.Equal("txtPhone|0123 456|pnlMain.txtPhone|frmCustomer|lblPhone|Phone:",
                         String.Join("|", {"Name", "Text", "FullName", "Form\Name", "Label\Name", "Label\Text"}.Select(Function(n) CStr(x.Value(n)))))
            ' A handle that belongs to no control gives an empty string.
            Assert.Equal("", clsInteract.interrogateControl(New IntPtr(12345), ""))
        End Using
    End Sub

    <Fact>
    Public Sub DialTextComesFromTheFieldAndTheLedgerNumberParts()
        Using f = Customer()
            Dim phone = f.Controls("pnlMain").Controls("txtPhone")
            clsInteract.initializeForm(f.Handle, Packet("txtPhone"))
            ' The text is changed after initializeForm, so the expected dial text shows that the
            ' button reads the box's current text.
            phone.Text = "0999 1"
            Dim b = DialButton(phone.Parent)
            Assert.Equal("Dial(0999 1)", clsInteract.DialText(b))
            b.PerformClick() ' user32 is missing here: the send gives up quietly
        End Using
        ' A form of the MMS sales ledger: its assembly's product names it.
        Dim ab = AppDomain.CurrentDomain.DefineDynamicAssembly(New AssemblyName("Ledger"), Emit.AssemblyBuilderAccess.Run)
        ' The form type is defined in this assembly so that its product attribute reads
        ' MMS.SalesLedger.
        ab.SetCustomAttribute(New Emit.CustomAttributeBuilder(GetType(AssemblyProductAttribute).GetConstructor({GetType(String)}), {"MMS.SalesLedger"}))
        Dim t = ab.DefineDynamicModule("Ledger").DefineType("frmLedger", TypeAttributes.Public, GetType(Form)).CreateType()
        Using f = CType(Activator.CreateInstance(t), Form)
            f.Name = "frmLedger"
            Box(f, "txtTelCountryCode", 10, 30, "44")
            Box(f, "txtTelAreaCode", 50, 30, "20")
            Dim n = Box(f, "txtTelNumber", 90, 100, "1234567")
            Assert.Equal("SUCCESS", clsInteract.initializeForm(f.Handle, "<Packet><Item><Form>frmLedger</Form><Textbox>txtTelNumber</Textbox></Item></Packet>"))
            Dim b = DialButton(f)
            ' txtTelNumber spans 90 to 190, and the button is expected at 170, over the box's
            ' right end, and 22 pixels high.
            Assert.Equal(New Rectangle(170, 9, 21, 22), b.Bounds)
            ' The parts are expected to be joined as + then 44, 20 and 1234567, without the number
            ' box's own text alone.
            Assert.Equal("Dial(+44201234567)", clsInteract.DialText(b))
        End Using
    End Sub

End Class
