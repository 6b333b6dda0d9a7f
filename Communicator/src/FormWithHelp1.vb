' Restyles any form derived from it when the program runs with "-help" on its command line. The
' window frame is extended over the whole client area, the form's controls move onto an inset
' panel, the caption and icon are painted by hand, and a flat help button sits in the title bar.
' WndProc captures the frame margins from the first WM_NCCALCSIZE, and Load, Resize and the hit
' test size their regions from them. Load sets m_ready, which gates frame re-extension on
' activation, caption painting and the DWM message pre-check. The button's Tag carries a help page
' number chosen from the form's Name, and a click shows that Tag.
Imports System.Runtime.InteropServices
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports UCClientUI.UCClientUi

Public Class FormWithHelp1
    Inherits Form

    ''' <summary>
    ''' Set only by Load once the restyling has run; until then Activated, Paint and WndProc keep
    ''' the window's default behaviour.
    ''' </summary>
    Private m_ready As Boolean
    ''' <summary>
    ''' Frame thickness on each side, filled from the first WM_NCCALCSIZE with wParam 1 and reused
    ''' for the panel inset, the hit-test regions and the frame extension.
    ''' </summary>
    Private dwmMargins As Win32.Margins
    Private m_hasmargin As Boolean
    ''' <summary>
    ''' Whether desktop composition was on at Load; picks a transparent clear over a solid colour in
    ''' both paint handlers.
    ''' </summary>
    Private m_aero As Boolean
    Private fntCaption As New Font("Segoe UI", 11, FontStyle.Regular)

    Enum HelpPage
        AddressBook = 1
        CallHistory = 2
        Chat = 3
        MessageHistory = 4
        Phone = 5
        Presence = 6
        Agent = 11
        [Call] = 12
        CallFilter = 13
        Configuration = 14
        Contact = 15
        DialDetect = 16
        DialRec = 17
        Edit = 18
        [Event] = 19
        GroupEntry = 20
        Player = 21
        RecordDetect = 22
        SelectEntity = 23
        SelectGroup = 24
        SelectPeers = 25
    End Enum

    Dim WithEvents btnHelp As New Button
    Private pnlBack As New Panel
    ''' <summary>
    ''' -1 turns every customisation off; otherwise 0, 1 or 2, which also suffixes the button image
    ''' resource names and shifts the button's position.
    ''' </summary>
    Private WindowsVer As Integer

    Sub New()
        ' Any runtime error below jumps to failed, is reported through DealError, and execution
        ' resumes after the failing statement; every handler here repeats this pattern.
        On Error GoTo failed
        GoTo succeeded
failed:     DealError(Err.Description & "  @  HelpButton.New")
        Resume Next
succeeded:
        ' The switch is matched case-insensitively anywhere in the command line. Val reads only
        ' the leading number of the version string, so "6.1.7601.0" gives 6.1 and WindowsVer 1;
        ' 6.2 and 6.3 give 2, anything else 0.
        If InStr(Command(), "-help", CompareMethod.Text) = 0 Then
            WindowsVer = -1
        Else
            Select Case Val(Environment.OSVersion.Version.ToString() & "")
                Case 6.3, 6.2
                    WindowsVer = 2
                Case 6.1
                    WindowsVer = 1
                Case Else
                    WindowsVer = 0
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Wired up only by AddHandler in Load, as it has no Handles clause; shows the Tag, an Integer
    ''' from GetHelpId or the string stored by SetHelpId.
    ''' </summary>
    Sub btnHelp_Click(sender As Object, e As EventArgs)

        On Error GoTo failed
        GoTo succeeded
failed:     DealError(Err.Description & "  @  HelpButton.btnHelp_Click")
        Resume Next
succeeded:
        MsgBox(sender.tag)
    End Sub

    Private Sub Form_Activated(sender As Object, e As EventArgs) Handles MyBase.Activated

        On Error GoTo failed
        GoTo succeeded
failed:     DealError(Err.Description & "  @  HelpButton.Form_Activated")
        Resume Next
succeeded:
        If Not m_ready Then Exit Sub
        ' Re-extends the frame by the captured margins on each activation and enables the help
        ' button so its paint handler draws the image.
        Win32.DwmExtendFrameIntoClientArea(MyBase.Handle, dwmMargins)
        btnHelp.Enabled = True
    End Sub

    Private Sub FormWithHelp_Deactivate(sender As Object, e As EventArgs) Handles MyBase.Deactivate

        On Error GoTo failed
        GoTo succeeded
failed:     DealError(Err.Description & "  @  HelpButton.FormWithHelp_Deactivate")
        Resume Next
succeeded:
    End Sub

    Private Sub FormWithHelp_Load(sender As Object, e As EventArgs) Handles Me.Load

        On Error GoTo failed
        GoTo succeeded
failed:     DealError(Err.Description & "  @  HelpButton.FormWithHelp_Load")
        Resume Next
succeeded:
        If WindowsVer = -1 Then Exit Sub
        If DesignMode Then Exit Sub

        m_aero = Win32.DwmIsCompositionEnabled()

        m_ready = True

        ' Offsetting the panel by the left and top margins keeps the moved controls clear of the
        ' frame drawn over the client area.
        pnlBack.Location = New Point(dwmMargins.Left, dwmMargins.Top)
        pnlBack.Anchor = AnchorStyles.Bottom + AnchorStyles.Top + AnchorStyles.Left + AnchorStyles.Right
        pnlBack.Visible = True
        pnlBack.Size = Size

        Dim i As Integer
        ' Setting Parent removes the control from Controls, so index 0 is always the next one; the
        ' counter caps the loop at 101 moves. pnlBack and btnHelp are attached after the loop, so
        ' neither lands in the panel.
        Do While Controls.Count > 0 And i <= 100
            Controls(0).Parent = pnlBack
            i += 1
        Loop
        pnlBack.Size = New Size(ClientSize.Width - dwmMargins.Left - dwmMargins.Right, ClientSize.Height - dwmMargins.Top - dwmMargins.Bottom)
        pnlBack.BackColor = MyBase.BackColor
        pnlBack.Parent = Me

        btnHelp.FlatStyle = FlatStyle.Flat

        ' Distance from the window's right edge: 66, plus 33 for each of the minimize and maximize
        ' boxes, plus 6 or 12 when WindowsVer is 1. With both boxes and WindowsVer 2 the button
        ' sits 132 pixels from the right; with WindowsVer 1, 138.
        Dim xOffset As Integer = 66
        If MinimizeBox Then xOffset += 33
        If MaximizeBox Then xOffset += 33
        If WindowsVer = 1 Then xOffset += IIf(MinimizeBox, 6, 12)
        btnHelp.Location = New Point(Me.Width - xOffset, 1)
        btnHelp.Anchor = AnchorStyles.Top + AnchorStyles.Right
        btnHelp.Size = New Size(26, 20)
        btnHelp.Visible = True
        btnHelp.Tag = GetHelpId()
        ' The resource name carries the version, e.g. "Help16_2"; the hover handlers swap between
        ' this and the "HelpHover16_" variant.
        btnHelp.Image = GetResource("Help16_" & WindowsVer)
        btnHelp.Text = "?"
        btnHelp.Parent = Me
        AddHandler btnHelp.Click, AddressOf btnHelp_Click
    End Sub

    Public Function GetHelpId() As Integer

        On Error GoTo failed
        GoTo succeeded
failed:     DealError(Err.Description & "  @  HelpButton.GetHelpId")
        Resume Next
succeeded:
        ' Matched on the upper-cased Name, so its casing does not matter; an unlisted Name falls
        ' to Case Else.
        Select Case UCase(Me.Name)
            Case "FRMAB"
                GetHelpId = HelpPage.AddressBook
            Case "FRMCALLHISTORY"
                GetHelpId = HelpPage.CallHistory
            Case "FRMCHAT"
                GetHelpId = HelpPage.Chat
            Case "FRMMSGHISTORY"
                GetHelpId = HelpPage.MessageHistory
            Case "FRMPHONE"
                GetHelpId = HelpPage.Phone
            Case "FRMPRESENCE"
                GetHelpId = HelpPage.Presence

            Case "FRMAGENT"
                GetHelpId = HelpPage.Agent
            Case "FRMCALL"
                GetHelpId = HelpPage.[Call]
            Case "FRMCALLFILTER"
                GetHelpId = HelpPage.CallFilter
            Case "FRMCONFIG"
                GetHelpId = HelpPage.Configuration
            Case "FRMCONTACT"
                GetHelpId = HelpPage.Contact
            Case "FRMDIALDETECT"
                GetHelpId = HelpPage.DialDetect
            Case "FRMDIALREC"
                GetHelpId = HelpPage.DialRec
            Case "FRMEDIT"
                GetHelpId = HelpPage.Edit
            Case "FRMEVENT"
                GetHelpId = HelpPage.[Event]
            Case "FRMGROUPENTRY"
                GetHelpId = HelpPage.GroupEntry
            Case "FRMPLAYER"
                GetHelpId = HelpPage.Player
            Case "FRMRECORDDETECT"
                GetHelpId = HelpPage.RecordDetect
            Case "FRMSELECTENTITY"
                GetHelpId = HelpPage.SelectEntity
            Case "FRMSELECTGROUP"
                GetHelpId = HelpPage.SelectGroup
            Case "FRMSELECTPEERS"
                GetHelpId = HelpPage.SelectPeers
            Case Else
                GetHelpId = vbNullString
        End Select
    End Function

    Function SetHelpId(iHelpId As Integer)

        On Error GoTo failed
        GoTo succeeded
failed:     DealError(Err.Description & "  @  HelpButton.SetHelpId")
        Resume Next
succeeded:
        ' Replaces the Tag set at Load with a string, which the click handler then shows instead.
        btnHelp.Tag = iHelpId & ""
    End Function

    Private Sub Form_Paint(sender As Object, e As PaintEventArgs) Handles MyBase.Paint

        On Error GoTo failed
        GoTo succeeded
failed:     DealError(Err.Description & "  @  HelpButton.Form_Paint")
        Resume Next
succeeded:
        If Not m_ready Then Exit Sub
        ' With composition on, clearing to transparent lets the extended frame show through;
        ' otherwise a fixed light blue fills the background.
        If m_aero Then
            e.Graphics.Clear(Color.Transparent)
        Else
            e.Graphics.Clear(Color.FromArgb(194, 217, 247))
        End If
        Dim iWidth As Integer

        If ShowIcon Then e.Graphics.DrawIcon(Icon, New Rectangle(10, 8, 16, 16))

        ' Centres the caption across the full window width: for a 400-pixel form and a title
        ' measuring 120 pixels, the text starts at x = 200 - 60 = 140, y = 5.
        iWidth = e.Graphics.MeasureString(Me.Text, fntCaption, 1000).Width

        e.Graphics.TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAliasGridFit
        e.Graphics.DrawString(Me.Text, fntCaption, System.Drawing.Brushes.Black, New Point((Me.Width / 2) - (iWidth / 2), 5))

    End Sub

    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)

        On Error GoTo failed
        GoTo succeeded
failed:     DealError(Err.Description & "  @  HelpButton.WndProc")
        Resume Next
succeeded:
        ' Without "-help", or in the designer, the window gets plain default handling.
        If Me.DesignMode Or WindowsVer = -1 Then
            MyBase.WndProc(m)
            Exit Sub
        End If

        Dim result As New IntPtr

        If m_ready Then
            ' Once Load has run, DWM gets the first chance at each message; a return of 1 means it
            ' handled it, and its result is passed back as is.
            If Win32.DwmDefWindowProc(m.HWnd, m.Msg, m.WParam, m.LParam, result) = 1 Then
                m.Result = result
                Exit Sub
            End If
        End If

        ' The margins are taken once, as side-by-side differences between the two rectangles:
        ' rect1.Top 100 and rect2.Top 131 give a top margin of 31. The structure is written back
        ' as read and base processing is skipped, so the default frame is not subtracted from the
        ' client area.
        If m.Msg = WM_NCCALCSIZE AndAlso m.WParam = 1 Then
            Dim nccsp As HelpButton.NCCALCSIZE_PARAMS = CType(Marshal.PtrToStructure(m.LParam, GetType(HelpButton.NCCALCSIZE_PARAMS)), HelpButton.NCCALCSIZE_PARAMS)
            If Not m_hasmargin Then
                dwmMargins.Top = nccsp.rect2.Top - nccsp.rect1.Top
                dwmMargins.Left = nccsp.rect2.Left - nccsp.rect1.Left
                dwmMargins.Bottom = nccsp.rect1.Bottom - nccsp.rect2.Bottom
                dwmMargins.Right = nccsp.rect1.Right - nccsp.rect2.Right
                m_hasmargin = True
            End If
            Marshal.StructureToPtr(nccsp, m.LParam, False)
            m.Result = New IntPtr(1)
            Exit Sub
        End If

        ' Only messages with no result yet get the custom hit test, which lets the painted frame
        ' drag and resize the window.
        If m.Msg = WM_NCHITTEST AndAlso m.Result = 0 Then
            m.Result = HitTestNCA(m.HWnd, m.WParam, m.LParam)
            Exit Sub
        End If

        MyBase.WndProc(m)
    End Sub

    Private Function HitTestNCA(ByVal hwnd As IntPtr, ByVal wparam As IntPtr, _
        ByVal lparam As IntPtr) As IntPtr

        On Error GoTo failed
        GoTo succeeded
failed:     DealError(Err.Description & "  @  HelpButton.HitTestNCA")
        Resume Next
succeeded:
        Dim HTCLIENT As Integer = &H1
        Dim HTTOP As Integer = &HC
        Dim HTTOPLEFT As Integer = &HD
        Dim HTTOPRIGHT As Integer = &HE
        Dim HTLEFT As Integer = &HA
        Dim HTRIGHT As Integer = &HB
        Dim HTBOTTOMLEFT As Integer = &H10
        Dim HTBOTTOM As Integer = &HF
        Dim HTBOTTOMRIGHT As Integer = &H11
        Dim HTCAPTION As Integer = &H2

        ' lParam packs screen x in its low 16 bits and y in the next 16, both signed; the shifts
        ' sign-extend each word, so 0x0064FFF6 gives x = -10, y = 100.
        Dim p As Point = New Point(CInt(lparam.ToInt64() << 48 >> 48), CInt(lparam.ToInt64() << 32 >> 48))

        ' Rectangles are laid out from the window's top-left and converted to screen coordinates.
        ' Corners are tested first, then the top strip, caption, sides and bottom, and the first
        ' match wins; the left margin doubles as the top border thickness. With Left 8 and Top 31,
        ' rows 0 to 7 hit HTTOP and rows 8 to 30 HTCAPTION.
        Dim rcTopLeft As Rectangle = RectangleToScreen(New Rectangle(0, 0, dwmMargins.Left, dwmMargins.Left))
        If rcTopLeft.Contains(p) Then Return New IntPtr(HTTOPLEFT)

        Dim rcTopRight As Rectangle = RectangleToScreen(New Rectangle(Me.Width - dwmMargins.Right, 0, dwmMargins.Right, dwmMargins.Right))
        If rcTopRight.Contains(p) Then Return New IntPtr(HTTOPRIGHT)

        Dim rcBottomLeft As Rectangle = RectangleToScreen(New Rectangle(0, Me.Height - dwmMargins.Bottom, dwmMargins.Left, dwmMargins.Bottom))
        If rcBottomLeft.Contains(p) Then Return New IntPtr(HTBOTTOMLEFT)

        Dim rcBottomRight As Rectangle = RectangleToScreen(New Rectangle(Me.Width - dwmMargins.Right, Me.Height - dwmMargins.Bottom, dwmMargins.Right, dwmMargins.Bottom))
        If rcBottomRight.Contains(p) Then Return New IntPtr(HTBOTTOMRIGHT)

        Dim rcTop As Rectangle = RectangleToScreen(New Rectangle(0, 0, Me.Width, dwmMargins.Left))
        If rcTop.Contains(p) Then Return New IntPtr(HTTOP)

        Dim rcCaption As Rectangle = RectangleToScreen(New Rectangle(0, dwmMargins.Left, Me.Width, dwmMargins.Top - dwmMargins.Left))
        If rcCaption.Contains(p) Then Return New IntPtr(HTCAPTION)

        Dim rcLeft As Rectangle = RectangleToScreen(New Rectangle(0, 0, dwmMargins.Left, Me.Height))
        If rcLeft.Contains(p) Then Return New IntPtr(HTLEFT)

        Dim rcRight As Rectangle = RectangleToScreen(New Rectangle(Me.Width - dwmMargins.Right, 0, dwmMargins.Right, Me.Height))
        If rcRight.Contains(p) Then Return New IntPtr(HTRIGHT)

        Dim rcBottom As Rectangle = RectangleToScreen(New Rectangle(0, Me.Height - dwmMargins.Bottom, Me.Width, dwmMargins.Bottom))
        If rcBottom.Contains(p) Then Return New IntPtr(HTBOTTOM)

        ' Any point inside all margins counts as client area.
        Return New IntPtr(HTCLIENT)
    End Function

    Private Sub btnHelp_MouseEnter(sender As Object, e As EventArgs) Handles btnHelp.MouseEnter

        On Error GoTo failed
        GoTo succeeded
failed:     DealError(Err.Description & "  @  HelpButton.btnHelp_MouseEnter")
        Resume Next
succeeded:
        btnHelp.Image = GetResource("HelpHover16_" & WindowsVer)
    End Sub

    Private Sub btnHelp_MouseLeave(sender As Object, e As EventArgs) Handles btnHelp.MouseLeave

        On Error GoTo failed
        GoTo succeeded
failed:     DealError(Err.Description & "  @  HelpButton.btnHelp_MouseLeave")
        Resume Next
succeeded:
        btnHelp.Image = GetResource("Help16_" & WindowsVer)
    End Sub

    Private Sub btnHelp_Paint(sender As Object, e As PaintEventArgs) Handles btnHelp.Paint

        On Error GoTo failed
        GoTo succeeded
failed:     DealError(Err.Description & "  @  HelpButton.btnHelp_Paint")
        Resume Next
succeeded:
        If WindowsVer = -1 Then Exit Sub
        If m_aero Then
            e.Graphics.Clear(Color.Transparent)
        Else
            e.Graphics.Clear(Color.FromArgb(194, 217, 247))
        End If

        ' A disabled button is only cleared to the background; after Activated enables it, the
        ' current image is stretched over the whole button.
        If btnHelp.Enabled Then e.Graphics.DrawImage(btnHelp.Image, New Rectangle(0, 0, btnHelp.Width, btnHelp.Height))

    End Sub

    Private Sub FormWithHelp_Resize(sender As Object, e As EventArgs) Handles MyBase.Resize

        On Error GoTo failed
        GoTo succeeded
failed:     DealError(Err.Description & "  @  HelpButton.FormWithHelp_Resize")
        Resume Next
succeeded:
        If WindowsVer = -1 Then Exit Sub
        ' Keeps the panel inset on every resize: a 400 by 300 client area with margins 8, 31, 8
        ' and 8 gives a 384 by 261 panel.
        pnlBack.Size = New Size(ClientSize.Width - dwmMargins.Left - dwmMargins.Right, ClientSize.Height - dwmMargins.Top - dwmMargins.Bottom)
    End Sub
End Class
