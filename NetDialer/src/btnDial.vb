Imports System.Runtime.InteropServices

''' <summary>
''' The dial button clsInteract places: a click dials the control or grid cell in its Tag
''' (clsInteract.btnDial_Click).
''' </summary>
Public Class btnDial
  Inherits Button

#Region "New"

  Public Sub New()

    MyBase.New()

    Me.Size = New System.Drawing.Size(22, 22)
    Me.Text = ""
    Me.Image = My.Resources.Makecall16

  End Sub

#End Region

  Private Sub btnDial_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Click
    clsInteract.btnDial_Click(sender, e)
  End Sub

End Class
