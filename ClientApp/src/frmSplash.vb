Imports System.Runtime.InteropServices

''' <summary>
''' The hidden window on the UI thread: the tray menu's parent, the target of BeginInvoke, and the
''' window other programs find by its caption to send a verb (e.g. "Dial(123)") by WM_COPYDATA.
''' </summary>
Public Class frmSplash
    Inherits Form

    Private Const WM_COPYDATA As Integer = &H4A

    ''' <summary>COPYDATASTRUCT: the text is UTF-16, cbData its byte count (no closing null).</summary>
    Private Structure CopyData
        Dim dwData As IntPtr
        Dim cbData As Integer
        Dim lpData As IntPtr
    End Structure

    Public Sub New()
        Text = "Phone Splash Screen"
        ShowInTaskbar = False
        FormBorderStyle = FormBorderStyle.None
        Size = New Size(1, 1)
    End Sub

    Protected Overrides Sub WndProc(ByRef m As Message)
        If m.Msg = WM_COPYDATA Then
            Dim cd As CopyData = CType(Marshal.PtrToStructure(m.LParam, GetType(CopyData)), CopyData)
            DoAction(Marshal.PtrToStringUni(cd.lpData, cd.cbData \ 2), Nothing)
            m.Result = New IntPtr(1)
            Exit Sub
        End If
        MyBase.WndProc(m)
    End Sub
End Class
