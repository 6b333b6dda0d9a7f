''' <summary>
''' A volume widget for speaker or microphone that shows a level icon when collapsed and a slider
''' bar with a draggable ball when expanded. The level is held in pixels from 0 to Range and
''' converted to a 0–100 percentage in Initialize, the Volume property and the VolumeChanged event.
''' Clicks, dragging, the property setters and the timer all update the fields and then call
''' RedrawLeft, which lays out the images and raises the change events. Timer5 is restarted on each
''' slider interaction and collapses the slider when it ticks, unless a drag is in progress.
''' </summary>
Public Class ctlVolume
#Region " Declaration "
    ''' <summary>
    ''' Width in pixels of the slider track; m_Value is stored in this unit, so 100% equals 65.
    ''' </summary>
    Private Const Range As Integer = 65
    ''' <summary>
    ''' Pixel offset of the track start; the white bar is m_Value + Offset wide, and a click
    ''' position is turned back into a level by subtracting it.
    ''' </summary>
    Private Const Offset As Integer = 12
    Private m_Mode As String = "SPK" ' MIC/SPK
    Private m_Expanded As Boolean = False
    Private m_Value As Integer = 50

    ''' <summary>
    ''' Level remembered by a mute click so that the next click on the icon can restore it.
    ''' </summary>
    Private m_LastValue As Integer = 50

    Private m_Dragging As Boolean = False
    ''' <summary>
    ''' Cursor screen X minus the level at drag start, so the current cursor X minus this value
    ''' gives the new level.
    ''' </summary>
    Private m_LastX As Integer = -1

    Event VolumeChanged(ByVal sMode As String, ByVal iNewVolume As Integer)
    Event ExpandedChanged(ByVal bExpanded As Boolean)
#End Region
#Region " Initialise "
    Public Sub Initialize(sMode As String, iPerc As Integer)
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  Volume.Initialize")
        Resume Next
L1:
        ' A mode not starting with "MIC" leaves the current mode unchanged, which is "SPK" by
        ' default.
        If UCase(Mid(sMode, 1, 3)) = "MIC" Then m_Mode = "MIC"
        ' The percentage is scaled to pixels and rounded to an Integer; for example, 40 becomes
        ' 26.
        m_Value = iPerc * Range / 100
        RedrawLeft()
    End Sub
#End Region
#Region " Button Events "
    Private Sub Button_MouseHover(sender As Object, e As System.EventArgs) Handles VolumeRight.MouseHover
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  Volume.Button_MouseHover")
        Resume Next
L1:
        VolumeRight.Image = My.Resources.VolumeRightHover
    End Sub

    Private Sub VolumeRight_MouseLeave(sender As Object, e As System.EventArgs) Handles VolumeRight.MouseLeave
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  Volume.VolumeRight_MouseLeave")
        Resume Next
L1:
        VolumeRight.Image = My.Resources.VolumeRight
    End Sub

#End Region
#Region " Control Events " ' VolumeLeft
    Private Sub VolumeLeft_MouseHover(sender As Object, e As System.EventArgs) Handles VolumeLeft.MouseHover
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  Volume.VolumeLeft_MouseHover")
        Resume Next
L1:
        ' While expanded, the left image shows the black track, so the hover icon is skipped.
        If m_Expanded Then Exit Sub
        VolumeLeft.Image = IIf(m_Mode = "MIC", My.Resources.VolumeMicHover, My.Resources.VolumeSpkHover)
    End Sub


    Private Sub VolumeLeft_MouseLeave(sender As Object, e As System.EventArgs) Handles VolumeLeft.MouseLeave
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  Volume.VolumeLeft_MouseLeave")
        Resume Next
L1:
        ' Redrawing restores the plain icon for the current level and mode.
        RedrawLeft()
    End Sub

    Private Sub VolumeRight_Click(sender As Object, e As System.EventArgs) Handles VolumeRight.Click
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  ctlVolume.VolumeRight_Click")
        Resume Next
L1:
        m_Expanded = Not m_Expanded
        RedrawLeft()
    End Sub

    Private Sub VolumeLeft_Click(sender As Object, e As System.EventArgs) Handles VolumeLeft.Click
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  ctlVolume.VolumeLeft_Click")
        Resume Next
L1:
        ' When expanded, a click on the track image sets the level at the cursor, just as a click
        ' on the white bar does; when collapsed, it toggles mute.
        If m_Expanded Then
            VolumeWhite_Click(VolumeLeft, Nothing)
        Else
            If m_Value = 0 Then
                m_Value = m_LastValue
            Else
                m_LastValue = m_Value
                m_Value = 0
            End If
        End If
        RedrawLeft()
    End Sub
#End Region
#Region " Redraw "
    Private Sub Volume_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  ctlVolume.Volume_Load")
        Resume Next
L1:

        ' Reparenting the bar and ball into VolumeLeft makes their positions relative to the track
        ' image and draws them over it, with the ball on top.
        VolumeWhite.Parent = VolumeLeft
        VolumeBall.Parent = VolumeLeft
        VolumeBall.BringToFront()
        RedrawLeft()
    End Sub
    Sub RedrawLeft()
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  ctlVolume.RedrawLeft")
        Resume Next
L1:

        If m_Expanded Then
            VolumeLeft.Image = My.Resources.VolumeBlack
            VolumeLeft.Left = 0
            VolumeWhite.Visible = True
            VolumeBall.Visible = True

            ' For example, a level of 32 gives a 44-pixel white bar, and the ball is centred on
            ' its right end.
            VolumeWhite.Width = m_Value + Offset
            VolumeBall.Left = VolumeWhite.Width - VolumeBall.Width / 2
            ' Disabling and then re-enabling the timer restarts the auto-collapse countdown.
            Timer5.Enabled = False
            Timer5.Enabled = True
        Else
            VolumeWhite.Visible = False
            VolumeBall.Visible = False
            If m_Mode = "MIC" Then
                If m_Value = 0 Then
                    VolumeLeft.Image = My.Resources.VolumeMicOff
                ElseIf m_Value <= Range / 2 Then
                    VolumeLeft.Image = My.Resources.VolumeMicLow
                Else
                    VolumeLeft.Image = My.Resources.VolumeMicHigh
                End If
            Else
                If m_Value = 0 Then
                    VolumeLeft.Image = My.Resources.VolumeSpkOff
                ElseIf m_Value <= Range / 2 Then
                    VolumeLeft.Image = My.Resources.VolumeSpkLow
                Else
                    VolumeLeft.Image = My.Resources.VolumeSpkHigh

                End If

            End If
            ' When collapsed, the icon is shifted right by the track width.
            VolumeLeft.Left = Range
        End If
        ' Static locals keep the last reported level and state between calls, so the events fire
        ' only on a real change; both are set from the values at the first call, so that first
        ' call raises neither event.
        Static iOld As Integer = m_Value
        If m_Value <> iOld Then
            iOld = m_Value
            ' Converts pixels back to a percentage; for example, 26 gives 40.
            RaiseEvent VolumeChanged(m_Mode, m_Value / Range * 100)
        End If
        Static bOld As Boolean = m_Expanded
        If m_Expanded <> bOld Then
            bOld = m_Expanded
            RaiseEvent ExpandedChanged(m_Expanded)
        End If
    End Sub


#End Region
#Region " Dragging "
    Private Sub VolumeBall_MouseCaptureChanged(sender As Object, e As System.EventArgs) Handles VolumeBall.MouseCaptureChanged
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  Volume.VolumeBall_MouseCaptureChanged")
        Resume Next
L1:
        ' Losing mouse capture is treated as a release, so dragging cannot stay active after
        ' capture is lost.
        VolumeBall_MouseUp(Nothing, Nothing)
    End Sub

    Private Sub VolumeBall_MouseDown(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles VolumeBall.MouseDown
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  Volume.VolumeBall_MouseDown")
        Resume Next
L1:
        m_LastX = Cursor.Position.X - m_Value
        m_Dragging = True
        VolumeBall.Capture = True
    End Sub

    Dim bInMove As Boolean

    Private Sub VolumeBall_MouseMove(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles VolumeBall.MouseMove
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  Volume.VolumeBall_MouseMove")
        Resume Next
L1:
        If Not m_Dragging Then Exit Sub
        ' Blocks re-entry while RedrawLeft is running for an earlier move.
        If bInMove Then Exit Sub

        bInMove = True
        Timer5.Enabled = False
        Timer5.Enabled = True
        ' For example, if a drag starts at screen X 500 with level 20, m_LastX is 480; moving to
        ' 530 gives 50, and the clamp keeps the result within 0 to 65.
        m_Value = Cursor.Position.X - m_LastX
        m_Value = Math.Max(Math.Min(m_Value, Range), 0)
        RedrawLeft()
        bInMove = False
    End Sub

    Private Sub VolumeBall_MouseUp(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles VolumeBall.MouseUp
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  Volume.VolumeBall_MouseUp")
        Resume Next
L1:
        m_Dragging = False
        VolumeBall.Capture = False
    End Sub

    Private Sub Timer5_Tick(sender As Object, e As System.EventArgs) Handles Timer5.Tick
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  Volume.Timer5_Tick")
        Resume Next
L1:
        ' A tick during a drag leaves the slider open; a later interaction restarts the timer.
        If m_Dragging Then Exit Sub
        m_Expanded = False
        RedrawLeft()
        Timer5.Enabled = False
    End Sub

    Public Sub DealError(sText As String)
        MsgBox(sText)
    End Sub
#End Region

    Private Sub VolumeWhite_Click(sender As Object, e As System.EventArgs) Handles VolumeWhite.Click
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  Volume.VolumeWhite_Click")
        Resume Next
L1:
        Timer5.Enabled = False
        Timer5.Enabled = True
        ' Converts the click position to a level measured from the track start, then clamps it to
        ' the track.
        m_Value = Me.PointToClient(Cursor.Position).X - Offset
        m_Value = Math.Max(Math.Min(m_Value, Range), 0)
        RedrawLeft()
    End Sub

    Property Volume As Integer
        Get
            ' Rounding happens in both directions, so setting 50 stores 32, and reading it back
            ' returns 49.
            Return m_Value * 100 / Range
        End Get
        Set(value As Integer)
            m_Value = value * Range / 100
            RedrawLeft()
        End Set
    End Property

    Property Expanded As Boolean
        Get
            Return m_Expanded
        End Get
        Set(value As Boolean)
            m_Expanded = value
            RedrawLeft()
        End Set
    End Property

End Class
