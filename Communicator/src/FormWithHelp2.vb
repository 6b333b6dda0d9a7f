Public Class FormWithHelp2
    Inherits Form

    Enum HelpPage
        CallHistory = 1
    End Enum

    Public Sub New()
    End Sub

    Public Sub AddHelpToForm(iHelp As HelpPage)

    End Sub

    Protected Overrides Sub WndProc(ByRef m As Message)
        MyBase.WndProc(m)

        ' This runs after the base handler so the icon is drawn over the default frame painting.
        ' The DC is released on each pass.
        If m.Msg = WM_NCPAINT Then
            Dim hdc As Int32

            hdc = Win32.GetDC(Me.Handle) 'Gets the Device Context of the window
            Win32.DrawIconEx(hdc, 40, 0, Me.Icon.Handle, 16, 16, 0, 0, DI_NORMAL) 'Draws the icon of the window at the specified location
            Win32.ReleaseDC(Me.Handle, hdc) 'Releases the Device Context of the window
        End If
    End Sub

End Class
