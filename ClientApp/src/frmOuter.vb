''' <summary>The branded frame around a child form (the phone): it follows the child as it moves.</summary>
Public Class frmOuter
    Inherits Form

    Public Sub ChildForm_LocationChanged(sender As Object, e As EventArgs)
        For Each frm As Form In OwnedForms
            Bounds = Rectangle.Inflate(frm.Bounds, 8, 8)
        Next
    End Sub
End Class
