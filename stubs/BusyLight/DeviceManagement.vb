' Stand-in for the setupapi enumeration (SetupDiGetClassDevs/SetupDiEnumDeviceInterfaces) the busy-lamp
' driver calls: the HID device paths are the files in DeviceFolder (see Hid.vb).
Imports System.IO

Public Class DeviceManagement

    Public Shared DeviceFolder As String = Path.Combine(Path.GetTempPath(), "hid")

    Public Function FindDeviceFromGuid(ByVal myGuid As Guid, ByRef devicePathName() As String) As Boolean
        Dim hidGuid As Guid
        Hid.HidD_GetHidGuid(hidGuid)
        If myGuid <> hidGuid OrElse Not Directory.Exists(DeviceFolder) Then Return False
        Dim paths = Directory.GetFiles(DeviceFolder)
        If paths.Length > devicePathName.Length Then ReDim Preserve devicePathName(paths.Length - 1)
        paths.CopyTo(devicePathName, 0)
        Return paths.Length > 0
    End Function

End Class
