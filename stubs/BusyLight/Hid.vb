' Stand-in for the hid.dll helpers (HidD_*, HidP_GetCaps) the busy-lamp driver calls. A device here is a
' file in DeviceManagement.DeviceFolder whose name carries its ids ("vid_27bb&pid_3bca", as in a Windows
' HID path); each such file is one lamp with 65-byte input and output reports, and the output reports the
' driver writes land in that file.
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports Microsoft.Win32.SafeHandles

Public Class Hid

    <StructLayout(LayoutKind.Sequential)>
    Public Structure HIDD_ATTRIBUTES
        Public Size As Int32
        Public VendorID As UInt16
        Public ProductID As UInt16
        Public VersionNumber As UInt16
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure HIDP_CAPS
        Public Usage As Int16
        Public UsagePage As Int16
        Public InputReportByteLength As Int16
        Public OutputReportByteLength As Int16
    End Structure

    Public Capabilities As HIDP_CAPS
    Public DeviceAttributes As HIDD_ATTRIBUTES

    ' GUID_DEVINTERFACE_HID
    Public Shared Sub HidD_GetHidGuid(ByRef HidGuid As Guid)
        HidGuid = New Guid("4D1E55B2-F16F-11CF-88CB-001111000030")
    End Sub

    ' Vendor and product id from the device path the handle was opened on.
    Public Shared Function HidD_GetAttributes(ByVal HidDeviceObject As SafeFileHandle, ByRef Attributes As HIDD_ATTRIBUTES) As Boolean
        Dim m = Regex.Match(FileIO.PathOf(HidDeviceObject), "vid_([0-9a-f]{4})&pid_([0-9a-f]{4})", RegexOptions.IgnoreCase)
        If Not m.Success Then Return False
        Attributes.VendorID = Convert.ToUInt16(m.Groups(1).Value, 16)
        Attributes.ProductID = Convert.ToUInt16(m.Groups(2).Value, 16)
        Return True
    End Function

    ' The lamp's report descriptor: vendor page 0xFF00, usage 1, 64 data bytes plus the report id.
    Public Function GetDeviceCapabilities(ByVal hidHandle As SafeFileHandle) As HIDP_CAPS
        Dim caps As New HIDP_CAPS
        If FileIO.PathOf(hidHandle) = "" Then Return caps
        caps.UsagePage = &HFF00S
        caps.Usage = 1
        caps.InputReportByteLength = 65
        caps.OutputReportByteLength = 65
        Return caps
    End Function

    Public Function GetHidUsage(ByVal MyCapabilities As HIDP_CAPS) As String
        Return Hex(CUShort(MyCapabilities.UsagePage And &HFFFF)) & "/" & Hex(MyCapabilities.Usage)
    End Function

    ' The lamp queues no input reports, so there is nothing to discard.
    Public Function FlushQueue(ByVal hidHandle As SafeFileHandle) As Boolean
        Return FileIO.PathOf(hidHandle) <> ""
    End Function

End Class
