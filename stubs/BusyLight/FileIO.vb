' Stand-in for the kernel32 CreateFile the busy-lamp driver opens HID devices with: a device path is a file
' (see Hid.vb); a missing path gives an invalid handle, as CreateFile does.
Imports System.IO
Imports Microsoft.Win32.SafeHandles

Module FileIO

    Public Const GENERIC_READ As Int32 = &H80000000
    Public Const GENERIC_WRITE As Int32 = &H40000000
    Public Const FILE_SHARE_READ As Int32 = 1
    Public Const FILE_SHARE_WRITE As Int32 = 2
    Public Const OPEN_EXISTING As Int32 = 3

    Private ReadOnly paths As New Dictionary(Of IntPtr, String)

    Public Function CreateFile(ByVal lpFileName As String, ByVal dwDesiredAccess As Int32, ByVal dwShareMode As Int32, ByVal lpSecurityAttributes As IntPtr, ByVal dwCreationDisposition As Int32, ByVal dwFlagsAndAttributes As Int32, ByVal hTemplateFile As Int32) As SafeFileHandle
        If dwCreationDisposition <> OPEN_EXISTING OrElse Not File.Exists(lpFileName) Then Return New SafeFileHandle(New IntPtr(-1), True)
        Dim access = If((dwDesiredAccess And GENERIC_WRITE) <> 0, FileAccess.ReadWrite, FileAccess.Read)
        Dim fs As New FileStream(lpFileName, FileMode.Open, access, CType(dwShareMode, FileShare))
        fs.Seek(0, SeekOrigin.End)
        GC.SuppressFinalize(fs) ' the handle outlives this stream; whoever holds it closes it
        SyncLock paths
            paths(fs.SafeFileHandle.DangerousGetHandle()) = lpFileName
        End SyncLock
        Return fs.SafeFileHandle
    End Function

    Friend Function PathOf(ByVal h As SafeFileHandle) As String
        If h Is Nothing OrElse h.IsInvalid OrElse h.IsClosed Then Return ""
        SyncLock paths
            Return If(paths.ContainsKey(h.DangerousGetHandle()), paths(h.DangerousGetHandle()), "")
        End SyncLock
    End Function

End Module
