Imports System.Windows.Forms

''' <summary>
''' Puts the user's language into texts: Translate fills the placeholders &lt;1&gt; and &lt;2&gt;.
''' </summary>
Public Class Translation
    Private m_RightToLeft As RightToLeft = RightToLeft.No

    Public Function Translate(ByVal sText As String, Optional ByVal bAccelerator As Boolean = False, Optional ByVal sP1 As String = "", Optional ByVal sP2 As String = "") As String
        Return Replace(Replace(sText & "", "<1>", sP1 & ""), "<2>", sP2 & "")
    End Function

    ''' <summary>Translates the texts of a control, its child controls and its menu items.</summary>
    Public Sub TranslateComponent(ByVal ctl As Control)
        If ctl Is Nothing Then Exit Sub
        If Len(ctl.Text) > 0 Then ctl.Text = Translate(ctl.Text, True)
        If TypeOf ctl Is ToolStrip Then
            For Each t As ToolStripItem In CType(ctl, ToolStrip).Items
                If Len(t.Text) > 0 Then t.Text = Translate(t.Text, True)
            Next
        End If
        For Each c As Control In ctl.Controls
            TranslateComponent(c)
        Next
    End Sub

    Public Property RightToLeft As RightToLeft
        Get
            Return m_RightToLeft
        End Get
        Set(ByVal value As RightToLeft)
            m_RightToLeft = value
        End Set
    End Property
End Class
