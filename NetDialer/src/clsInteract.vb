' Turns a packet that describes a target window into a dial button placed next to a named control,
' and reports facts about a window back as a packet. The shared entry points initializeForm and
' interrogateControl each parse the packet text, wrap the window handle in a clsInteract, then
' call Activate or Interrogate. Activate searches the form's control tree through SetControl,
' which passes each matching control to ActivateControl. A contact grid instead gets handlers that
' rebuild one button per phone row. A click on any button ends in btnDial_Click, which builds text
' from the button's Tag and sends it to another window by WM_COPYDATA.
Imports System.Runtime.InteropServices

Public Class clsInteract

  Private Const WM_COPYDATA = &H4A
  Private m_hWnd As IntPtr
  Private m_Window As Control
  Private m_config As UCClient.dbPacket


#Region "Static Functions"

  ''' <summary>
  ''' Returns "NOPACKET" for empty packet text, otherwise whatever status string Activate returns.
  ''' </summary>
  Public Shared Function initializeForm(ByVal hWnd As IntPtr, ByVal sPacket As String) As String
    On Error GoTo ErrHandler

    ' The GoTo jumps over the handler so it runs only when an error is raised. Resume Next then
    ' continues after the failing statement, so the error is logged and that step is skipped
    ' rather than ending the call.
    GoTo Start
ErrHandler:
    DealError(Err.Description & "  @  clsInteract.initializeForm")
    Resume Next
Start:

    If Len(sPacket) = 0 Then Return "NOPACKET"

    Dim config As UCClient.dbPacket = UCClient.UCDatabase.StringToPacket(sPacket)
    Dim oInteract As New clsInteract(hWnd, config)

    Return oInteract.Activate(config)

  End Function

  ''' <summary>
  ''' Returns the XML of the packet built by Interrogate, or an empty string when Interrogate gives
  ''' Nothing.
  ''' </summary>
  Public Shared Function interrogateControl(ByVal hWnd As IntPtr, ByVal sPacket As String) As String

    On Error GoTo ErrHandler

    GoTo Start
ErrHandler:
    DealError(Err.Description & "  @  clsInteract.interrogateControl")
    Resume Next
Start:

    Dim config As UCClient.dbPacket = UCClient.UCDatabase.StringToPacket(sPacket)
    Dim oInteract As New clsInteract(hWnd, config)

    Dim packet As UCClient.dbPacket = oInteract.Interrogate()
    If packet Is Nothing Then Return ""

    Return packet.OuterXml

  End Function

#End Region

#Region "New"

  Public Sub New(ByVal hWnd As IntPtr, ByVal Packet As UCClient.dbPacket)

    On Error GoTo ErrHandler

    GoTo Start
ErrHandler:
    DealError(Err.Description & "  @  clsInteract.New")
    Resume Next
Start:

    m_hWnd = hWnd
    ' Control.FromHandle gives Nothing when the handle belongs to no control in this process, and
    ' Activate and Interrogate test for that.
    m_Window = Control.FromHandle(hWnd)
    m_config = Packet

  End Sub

#End Region

#Region "Activate"

  ''' <summary>
  ''' Every sub-packet whose Type is WINDOWS and whose Form matches the window name, ignoring case,
  ''' is tried, so several controls can get buttons. The result is "SUCCESS" if any search found its
  ''' control, "NOCONTROL" if none did, and "NOWINDOW" when the handle is not a form.
  ''' </summary>
  Public Function Activate(Packet As UCClient.dbPacket) As String

    On Error GoTo ErrHandler

    GoTo Start
ErrHandler:
    DealError(Err.Description & "  @  clsInteract.Activate")
    Resume Next
Start:
    Dim bSuccess As Boolean = False

    Dim frmWindow As Form = TryCast(m_Window, Form)
    If frmWindow Is Nothing Then Return "NOWINDOW"
    If Packet Is Nothing Then Return "NOPACKET"

    Dim xTarget As UCClient.dbPacket
    For Each xTarget In Packet.SubPackets

      If UCase(xTarget.Value("Type", "WINDOWS")) = "WINDOWS" Then

        If UCase(m_Window.Name) = UCase(xTarget.Value("Form", Nothing)) Then

          If SetControl(m_Window, xTarget.Value("Textbox", Nothing)) Then
            bSuccess = True
          End If

        End If

      End If

    Next xTarget

    If bSuccess Then Return "SUCCESS"
    Return "NOCONTROL"

  End Function

  Public Sub ActivateControl(ByVal Ctl As Control)

    On Error GoTo ErrHandler

    GoTo Start
ErrHandler:
    DealError(Err.Description & "  @  clsInteract.ActivateControl")
    Resume Next
Start:

    Dim ProgName = UCase(Ctl.ProductName)
    Dim FrmName = UCase(Ctl.Name)
    Dim FrmPName As String = UCase(Ctl.FindForm().Name)
    Dim FrmProgName As String = UCase(Ctl.FindForm().ProductName)

    If TypeOf Ctl Is DataGridView Then
      ActivateGridView(CType(Ctl, DataGridView))
      Exit Sub  ' The gridview will handle its own handlers.
    End If


    ' The btnDial constructor already sets a 22-pixel size and the image; the lines below set the
    ' size to 21 instead.
    Dim p As Button = New btnDial

    p.Name = "btnDial"
    p.Size = New Drawing.Size(21, 21)
    p.Text = ""
    p.Image() = My.Resources.Makecall16

    ' The parent is set before the Select so the room check and the layout below work in Ctl's
    ' container.
    p.Parent = Ctl.Parent


    ' Select Case True runs the first Case whose expression is true. The ledger case comes after
    ' the no-room test, so a ledger control near the right edge gets the overlay placement.
    Select Case True

      Case ProgName = "PEACHTREE ACCOUNTING BY SAGE" 'Good For Most
        Dim x As Integer
        Dim y As Integer
        Dim loops As Integer
        y = Ctl.Top
        x = Ctl.Left + Ctl.Width
        p.Parent = Ctl.Parent
        ' Climbs at most ten parents, adding each container's offset. Example: a control at Left
        ' 100, Width 80, Top 40 inside a panel at (10, 20) whose parent is the tab page gives
        ' (190, 60).
        For loops = 1 To 10 'Searching For TabPageControlN1
          y = y + p.Parent.Top
          x = x + p.Parent.Left
          p.Parent = p.Parent.Parent
          If Right(UCase(p.Parent.Name), 14) = "TABPAGECONTROL" Then Exit For
        Next
        p.Location = New Drawing.Point(x, y)
        p.Size = New Drawing.Size(21, 21)

      ' Overlays the button on the right end of the control. Example: Left 50, Width 120 and a
      ' 21-pixel button give x = 150, y = Top - 3.
      Case ProgName = "ACT!", _
      Ctl.Parent.ClientSize.Width - Ctl.Right < p.Width
        'No Room to put it to the right
        Dim g As Graphics = Ctl.FindForm.CreateGraphics
        ' dpix is the display scale relative to 96 DPI, for example 1.25 at 120 DPI.
        Dim dpix As Double = 0
        Using g
          dpix = (g.DpiX / 96)
        End Using

        If UCase(Ctl.Name) = "PHONEMASKEDITBOX" And Not dpix = 1 Then
          ' Example at 1.25 scale: Left 200, Width 100, button 21 gives (300 - 21 - 20) / 1.25 =
          ' 207.2, rounded to 207.
          p.Location = New Drawing.Point(CInt((Ctl.Left + Ctl.Width - p.Width - 20) / dpix), Ctl.Top)
        Else
          p.Location = New Drawing.Point(Ctl.Left + Ctl.Width - p.Width + 1, Ctl.Top - 3)
        End If

      Case FrmProgName = "MMS.PURCHASELEDGER", FrmProgName = "MMS.SALESLEDGER"
        p.Location = New Drawing.Point(Ctl.Left + Ctl.Width - p.Width + 1, Ctl.Top - 1)
        p.Height = 22

      Case Else
        p.Location = New Drawing.Point(Ctl.Left + Ctl.Width, Ctl.Top - 1)
    End Select
    ' DialText reads the control from the Tag on click, and the TabIndex places the button right
    ' after the control in tab order.
    p.Tag = Ctl
    p.TabIndex = Ctl.TabIndex + 1
    p.Visible = True
    p.BringToFront()

  End Sub

  Public Shared Sub btnDial_Move(ByVal sender As System.Object, ByVal e As System.EventArgs)

    CType(sender, Control).BringToFront()

  End Sub

#End Region

#Region "Activate GridView"

  ''' <summary>
  ''' Only the grid named DATAGRIDVIEWCONTACT inside PANELCONTACT qualifies. Buttons are created
  ''' later by ActivateGridView2 on each Resize or VisibleChanged, not here.
  ''' </summary>
  Public Sub ActivateGridView(ByVal dv As DataGridView)

    On Error GoTo ErrHandler

    GoTo Start
ErrHandler:
    DealError(Err.Description & "  @  clsInteract.ActivateGridView")
    Resume Next
Start:

    If UCase(dv.Name) <> "DATAGRIDVIEWCONTACT" Then Exit Sub
    If dv.Parent Is Nothing Then Exit Sub
    If UCase(dv.Parent.Name) <> "PANELCONTACT" Then Exit Sub

    AddHandler dv.Resize, AddressOf ActivateGridView2
    AddHandler dv.VisibleChanged, AddressOf ActivateGridView2

  End Sub

  Public Sub ActivateGridView2(ByVal sender As System.Object, ByVal e As System.EventArgs)

    On Error GoTo ErrHandler

    GoTo Start
ErrHandler:
    DealError(Err.Description & "  @  clsInteract.ActivateGridView2")
    Resume Next
Start:
    Dim cIndex As Integer
    Dim dv As DataGridView = CType(sender, DataGridView)
    Dim c As Control
    ' Removes up to ten Button children, one per pass, because changing the collection ends that
    ' For Each. This clears buttons from an earlier run before new ones are placed.
    For cIndex = 1 To 10
      For Each c In dv.Controls
        If TypeOf c Is Button Then
          dv.Controls.Remove(c)
          Exit For
        End If
      Next c
    Next cIndex

    If dv.Rows.Count < 1 Then Exit Sub
    Dim r As DataGridViewRow
    ' Checks only the first three rows. A row gets a button when its first cell reads HOME:, WORK:
    ' or MOBILE:, and the Tag is the row's second cell, which DialText reads by Value.
    For cIndex = 0 To Math.Min(2, dv.Rows.Count - 1)
      r = dv.Rows(cIndex)
      Select Case UCase(r.Cells(0).Value)
        Case "HOME:", "WORK:", "MOBILE:"
          Dim p As Button = New btnDial

          p.Size = New Drawing.Size(21, 21)
          p.Text = ""
          p.Image() = My.Resources.Makecall16

          ' The button sits at the grid's right edge at row height × index, for example y = 44 for
          ' row 2 of 22-pixel rows.
          p.Location = New Drawing.Point(dv.Width - 21, r.Height * cIndex)
          p.Tag = dv.Rows(cIndex).Cells(1)
          p.TabIndex = dv.TabIndex + 1
          p.Parent = dv
          p.Visible = True
          p.BringToFront()
      End Select
    Next cIndex

  End Sub

#End Region

#Region "Find Control"

  ''' <summary>
  ''' Depth-first search by name, ignoring case. A direct child match is activated and returns True
  ''' at once. Deeper matches are activated by the recursive call and only set the flag, so the
  ''' search continues through the remaining siblings.
  ''' </summary>
  Public Function SetControl(ByVal comp As Control, ByVal sCtlName As String) As Boolean

    On Error GoTo ErrHandler

    GoTo Start
ErrHandler:
    DealError(Err.Description & "  @  clsInteract.SetControl")
    Resume Next
Start:
    Dim iCounter As Integer
    Dim Ctl As Control
    Dim bSuccess As Boolean
    sCtlName = UCase(sCtlName)

    For Each Ctl In comp.Controls
      iCounter = iCounter + 1

      If UCase(Ctl.Name) = sCtlName Then
        ActivateControl(Ctl)
        Return True
      Else
        If Ctl.Controls.Count > 0 Then
          If SetControl(Ctl, sCtlName) Then
            bSuccess = True
          End If
        End If
      End If

    Next

    Return bSuccess

  End Function

#End Region

#Region "Interrogate"

  ''' <summary>
  ''' Returns Nothing when the handle maps to no control; otherwise it gives name and text, the
  ''' enclosing form's details, a dotted path and, for text and combo boxes, the nearest label on
  ''' the left.
  ''' </summary>
  Public Function Interrogate() As UCClient.dbPacket

    On Error GoTo ErrHandler

    GoTo Start
ErrHandler:
    DealError(Err.Description & "  @  clsInteract.Interrogate")
    Resume Next
Start:
    Dim p As Control
    Dim sName As String = ""
    Dim frmMain As Form = Nothing
    Dim packet As New UCClient.dbPacket
    Dim Label As Control = Nothing
    If m_Window Is Nothing Then Return Nothing
    sName = m_Window.Name

    packet.Value("Name") = m_Window.Name
    packet.Value("Text") = m_Window.Text

    p = m_Window.Parent
    ' Each non-form ancestor name is prefixed until a Form is reached. Example: form > panel1 >
    ' txtPhone gives panel1.txtPhone, without the form name.
    Do Until p Is Nothing
      If TypeOf p Is Form Then
        frmMain = CType(p, Form)
        packet.Value("Form\Name") = frmMain.Name
        packet.Value("Form\Text") = frmMain.Text
        packet.Value("Application\Name") = frmMain.ProductName
        Exit Do
      End If
      sName = p.Name & "." & sName
      p = p.Parent
    Loop

    packet.Value("FullName") = sName

    ' Among labels in the same container that lie left of the box and overlap it vertically, keeps
    ' the one with the greatest Left. Example: labels at Left 10 and 60 beside a box at 120 give
    ' the one at 60.
    If Not frmMain Is Nothing And _
  (TypeOf m_Window Is TextBox Or _
  TypeOf m_Window Is ComboBox) Then
      For Each p In m_Window.Parent.Controls
        If TypeOf p Is Label Then
          If p.Left < m_Window.Left Then
            If p.Bottom > m_Window.Top And p.Top < m_Window.Bottom Then
              If Label Is Nothing Then
                Label = p
              ElseIf p.Left > Label.Left Then
                Label = p
              End If
            End If
          End If
        End If
      Next
      If Not Label Is Nothing Then
        packet.Value("Label\Name") = Label.Name
        packet.Value("Label\Text") = Label.Text
      End If
    End If

    Return packet

  End Function

#End Region


  ''' <summary>
  ''' The "Dial(number)" text a click on the dial button sender sends. The Tag holds
  ''' either a grid cell, read by Value, or a control, read by Text.
  ''' </summary>
  Public Shared Function DialText(ByVal sender As System.Object) As String
    On Error Resume Next
    Dim sDial As String
    Dim ParentCtl As Control

    If TypeOf sender.tag Is DataGridViewTextBoxCell Then
      sDial = "Dial(" & sender.Tag.value & ")"
    Else
      sDial = "Dial(" & sender.Tag.text & ")"
    End If

    If Not sender.tag.parent Is Nothing Then
      ParentCtl = CType(sender.tag, Control).Parent
      ' The commas make InStr match only a whole product name. On ledger forms the number becomes
      ' "+" plus the text of the sibling controls named with CountryCode and AreaCode in place of
      ' Number, followed by the number itself.
      If InStr(",MMS.PURCHASELEDGER,MMS.SALESLEDGER,", "," & sender.tag.FindForm.productName & ",", vbTextCompare) > 0 Then  'is on mms ledger
        sDial = ("Dial(+" + ParentCtl.Controls(Replace(sender.tag.name, "Number", "CountryCode")).Text + ParentCtl.Controls(Replace(sender.tag.name, "Number", "AreaCode")).Text & sender.tag.text & ")")
      End If
    End If
    Return sDial
  End Function

  ''' <summary>
  ''' Sends DialText by WM_COPYDATA to the window titled Phone Splash Screen.
  ''' </summary>
  Public Shared Sub btnDial_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
    On Error Resume Next
    Dim cd As CopyData
    Dim lHandle As Integer
    Dim lProcessId As Integer
    Dim sDial As String = DialText(sender)

    ' Exits without sending when no window has this title or its process id reads 0.
    lHandle = FindWindow(Nothing, "Phone Splash Screen")

    If lHandle = 0 Then Exit Sub
    GetWindowThreadProcessId(lHandle, lProcessId)
    If lProcessId = 0 Then Exit Sub

    cd.dwData = lProcessId
    cd.lpData = Marshal.StringToHGlobalAuto(sDial)
    ' The byte count is characters × system character size, so the terminating null is not
    ' counted. Example: "Dial(123)" at 2 bytes per character gives 18.
    cd.cbData = sDial.Length * Marshal.SystemDefaultCharSize
    SendMessage(lHandle, WM_COPYDATA, lProcessId, cd)
    ' SendMessage returns only after the receiver has handled the message, so the buffer is freed
    ' after it has been read.
    Marshal.FreeHGlobal(cd.lpData)
  End Sub

#Region "Declarations"

  ''' <summary>
  ''' The field order follows the Win32 COPYDATASTRUCT; passing it ByRef makes lParam carry its
  ''' address.
  ''' </summary>
  Private Structure CopyData
    Dim dwData As IntPtr
    Dim cbData As Integer
    Dim lpData As IntPtr
  End Structure
  <DllImportAttribute("user32", EntryPoint:="GetWindowThreadProcessId", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
  Private Shared Function GetWindowThreadProcessId(ByVal hWnd As Integer, ByRef lpdwProcessId As Integer) As Integer
  End Function
  Private Declare Function FindWindow Lib "user32" Alias "FindWindowA" _
  (ByVal lpClassName As Integer, ByVal lpWindowName As String) As Integer
  <DllImportAttribute("user32", CharSet:=CharSet.Auto, SetLastError:=True)> _
  Private Shared Function SendMessage(ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As IntPtr, ByRef lParam As CopyData) As Boolean
  End Function

#End Region

End Class
