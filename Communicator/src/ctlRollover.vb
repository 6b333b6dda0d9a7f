' Shows a branded image that changes with mouse state and with whether the control is enabled.
' Each event handler picks a state name (Enabled, Disabled, Hover or Click), and SetPicture
' appends it to the RolloverImage prefix to look up a branding image. Errors are reported through
' Common.DealError, and execution then resumes at the next statement.
Option Strict Off
Option Explicit On

Imports System.Drawing.Image
Public Class ctlRollover
    ''' <summary>
    ''' Prefix for branding image keys; it is empty until RolloverImage is set.
    ''' </summary>
    Private m_RolloverImage As String = ""
    Public Property RolloverImage() As String
        Get
            RolloverImage = m_RolloverImage
        End Get
        Set(ByVal Value As String)
            m_RolloverImage = Value
            ' Assigning the prefix refreshes the picture at once for the current Enabled state.
            SetPicture(IIf(Me.Enabled, "Enabled", "Disabled"))
        End Set
    End Property

    Private Sub ctlRollover_EnabledChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.EnabledChanged
        SetPicture(IIf(Me.Enabled, "Enabled", "Disabled"))
    End Sub

    Private Sub ctlRollover_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        On Error GoTo ErrorHandler
        ' A disabled control ignores presses, so the Disabled image stays shown.
        If Not (Me.Enabled) Then Exit Sub
        SetPicture("Click")
        Exit Sub
ErrorHandler:
        Common.DealError(Err.Description & " @ ctlRollover_MouseDown")
        Resume Next
    End Sub

    Private Sub ctlRollover_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.MouseEnter
        On Error GoTo ErrorHandler
        If Not (Me.Enabled) Then Exit Sub
        SetPicture("Hover")
        Exit Sub
ErrorHandler:
        Common.DealError(Err.Description & " @ ctlRollover_MouseEnter")
        Resume Next
    End Sub

    Private Sub ctlRollover_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.MouseLeave
        On Error GoTo ErrorHandler
        SetPicture(IIf(Me.Enabled, "Enabled", "Disabled"))
        Exit Sub
ErrorHandler:
        Common.DealError(Err.Description & " @ ctlRollover_MouseLeave")
        Resume Next
    End Sub

    Private Sub ctlRollover_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
        On Error GoTo ErrorHandler
        ' After a release, an enabled control shows Hover rather than Enabled.
        SetPicture(IIf(Me.Enabled, "Hover", "Disabled"))
        Exit Sub
ErrorHandler:
        Common.DealError(Err.Description & " @ ctlRollover_MouseUp")
        Resume Next
    End Sub

    Private Sub SetPicture(ByVal sText As String)
        On Error GoTo ErrorHandler
        Dim Image As Image = libBranding.GetBrandingImage(m_RolloverImage & sText)
        If Image Is Nothing Then
            ' UCase makes the fallback match case-insensitive. With prefix "btnSend", Click tries
            ' "btnSendClick", then "btnSendHover", then "btnSendEnabled"; Hover tries
            ' "btnSendHover", then "btnSendEnabled".
            Select Case UCase(sText)
                Case "CLICK"
                    Image = libBranding.GetBrandingImage(m_RolloverImage & "Hover")
                Case "HOVER"
                    Image = libBranding.GetBrandingImage(m_RolloverImage & "Enabled")
            End Select
        End If
        ' Any state still without an image, including Disabled, falls back to the Enabled image.
        If Image Is Nothing Then Image = libBranding.GetBrandingImage(m_RolloverImage & "Enabled")
        Me.Image = Image
        Exit Sub
ErrorHandler:
        Common.DealError(Err.Description & " @ SetPicture")
        Resume Next
    End Sub
    Public Sub New()
        Me.Cursor = Cursors.Hand
    End Sub
End Class
