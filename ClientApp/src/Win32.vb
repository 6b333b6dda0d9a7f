Imports System.Runtime.InteropServices

''' <summary>
''' The Windows calls the programs make (user32, dwmapi). user32 exists on Windows only: elsewhere a
''' call throws, and the callers' own error handling carries on without it. The desktop window
''' manager answers elsewhere as on Windows with composition off.
''' </summary>
Module Win32
    Public Const WM_NCCALCSIZE As Integer = &H83
    Public Const WM_NCHITTEST As Integer = &H84
    Public Const WM_NCPAINT As Integer = &H85
    Public Const DI_NORMAL As Integer = 3

    Public Structure Margins
        Public Left As Int32
        Public Right As Int32
        Public Top As Int32
        Public Bottom As Int32
    End Structure

    <DllImport("user32")> Public Function SetForegroundWindow(hWnd As IntPtr) As Boolean
    End Function
    Public Function SetForegroundWindow(hWnd As Integer) As Boolean
        Return SetForegroundWindow(New IntPtr(hWnd))
    End Function
    <DllImport("user32")> Public Function GetDC(hWnd As IntPtr) As Int32
    End Function
    <DllImport("user32")> Public Function ReleaseDC(hWnd As IntPtr, hdc As Int32) As Int32
    End Function
    <DllImport("user32")> Public Function DrawIconEx(hdc As Int32, x As Int32, y As Int32, hIcon As IntPtr, cx As Int32, cy As Int32, iStep As Int32, hBrush As Int32, iFlags As Int32) As Boolean
    End Function

    Private ReadOnly m_Dwm As Boolean = Environment.OSVersion.Platform = PlatformID.Win32NT

    Public Function DwmExtendFrameIntoClientArea(hWnd As IntPtr, ByRef pMarInset As Margins) As Integer
        If Not m_Dwm Then Return &H80263001 ' DWM_E_COMPOSITIONDISABLED
        Return NativeMethods.DwmExtendFrameIntoClientArea(hWnd, pMarInset)
    End Function

    Public Function DwmIsCompositionEnabled() As Boolean
        Return m_Dwm AndAlso NativeMethods.DwmIsCompositionEnabled()
    End Function

    ''' <summary>1 when DWM handled the message (its result in result), else 0.</summary>
    Public Function DwmDefWindowProc(hWnd As IntPtr, msg As Integer, wParam As IntPtr, lParam As IntPtr, ByRef result As IntPtr) As Integer
        If Not m_Dwm Then Return 0
        Return NativeMethods.DwmDefWindowProc(hWnd, msg, wParam, lParam, result)
    End Function

    Private Class NativeMethods
        <DllImport("dwmapi")> Shared Function DwmExtendFrameIntoClientArea(hWnd As IntPtr, ByRef pMarInset As Margins) As Integer
        End Function
        <DllImport("dwmapi", PreserveSig:=False)> Shared Function DwmIsCompositionEnabled() As Boolean
        End Function
        <DllImport("dwmapi")> Shared Function DwmDefWindowProc(hWnd As IntPtr, msg As Integer, wParam As IntPtr, lParam As IntPtr, ByRef result As IntPtr) As Integer
        End Function
    End Class
End Module
