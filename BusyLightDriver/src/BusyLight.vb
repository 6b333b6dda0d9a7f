Imports System.Drawing
Imports System.IO
Imports System.Runtime.InteropServices
Imports Microsoft.Win32.SafeHandles
Imports System.Threading

Public Class BusyLight


    Private Delegate Sub MarshalToForm(ByVal action As String, ByVal textToAdd As String)

    Private deviceNotificationHandle As IntPtr
    Private exclusiveAccess As Boolean
    Private fileStreamdevicedata As FileStream
    Private hidHandle As SafeFileHandle
    Private hidUsage As String
    Private myDeviceDetected As Boolean
    Private myDevicePathName As String
    Private transferInProgress As Boolean = False
    Private writeHandle As SafeFileHandle

    Private VendorID1 As Int32 = &H4D8
    Private VendorID2 As Int32 = &H27BB
    Private VendorID3 As Int32 = &H27BB
    Private VendorID4 As Int32 = &H27BB
    Private VendorID5 As Int32 = &H27BB


    Private ProductID1 As Int32 = &HF848
    Private ProductID2 As Int32 = &H3BCB
    Private ProductID3 As Int32 = &H3BCA
    Private ProductID4 As Int32 = &H3BCC
    Private ProductID5 As Int32 = &H3BCD


    Private MyDeviceManagement As New DeviceManagement
    Private MyHid As New Hid()

    Private tmrBlink As New Timers.Timer    'used for pulsing to save resources (one timer instance not recreating it all the time
    Private tmrUpdateLamp As New Timers.Timer
    Private pulseColor As Color
    Private pulseAlternate As Color
    Private altCol As Boolean = True

    Public Sub New()
        On Error GoTo errl

        'Timer to update the color of the lamp every 8sec - if the lamp gets disconnected, de- and reconnected, it does not show the last color!

        tmrUpdateLamp.Interval = 8000
        AddHandler tmrUpdateLamp.Elapsed, AddressOf UpdateLampEvent
        tmrUpdateLamp.Start()

        Exit Sub
errl:
        ' With Resume Next, execution continues at the line after the one that failed, so later
        ' steps still run after an error. The other handlers in this class work the same way.
        Call DealError(Err.Description & "  @  BusyLightDriver.New")
        Resume Next
    End Sub


    ''' <summary>
    ''' Resends a query every 8 seconds so a lamp that was unplugged and plugged back shows its
    ''' color again. Once the handle is gone the timer stops until Connect opens the lamp again.
    ''' </summary>
    Private Sub UpdateLampEvent(sender As Object, e As Timers.ElapsedEventArgs)
        On Error GoTo errl

        If IsNothing(hidHandle) OrElse hidHandle.IsInvalid Then
            tmrUpdateLamp.Stop()
            Exit Sub
        End If

        Dim outputReport As Byte() = Nothing
        Array.Resize(outputReport, MyHid.Capabilities.OutputReportByteLength)
        'SetCurrentTime would put current LED status into permanent storage of device
        outputReport(1) = Convert.ToByte(&H8F) 'ReadCurrentLEDState , use to query color currently displayed

        Call WriteToBusyLight(outputReport)

        Exit Sub
errl:
        Call DealError(Err.Description & "  @  BusyLightDriver.UpdateLampEvent")
        Resume Next
    End Sub

    Public Sub Pulse(ByVal PulseSpeed As Integer, ByVal lightColor As Color, ByVal alternateColor As Color)
        On Error GoTo errl

        ' Removes the handler from the previous pulse first, so the ticks of two calls never run
        ' on the same timer.
        StopPulse()

        pulseColor = lightColor
        ' An omitted alternate color blinks between lightColor and off.
        pulseAlternate = If(alternateColor = Nothing, Color.Black, alternateColor)

        altCol = True
        ' PulseSpeed is in milliseconds and is the time each color stays on.
        tmrBlink.Interval = PulseSpeed
        AddHandler tmrBlink.Elapsed, AddressOf PulseEvent
        tmrBlink.Start()

        Exit Sub
errl:
        Call DealError(Err.Description & "  @  BusyLightDriver.Pulse")
        Resume Next
    End Sub

    Private Sub PulseEvent(sender As Object, e As Timers.ElapsedEventArgs)
        On Error GoTo errl

        If IsNothing(hidHandle) OrElse hidHandle.IsInvalid Then
            tmrBlink.Stop()
            Exit Sub
        End If

        ' The first tick shows lightColor, and each tick after that switches color.
        SendColor(If(altCol, pulseColor, pulseAlternate))
        altCol = If(altCol = True, False, True)

        Exit Sub
errl:
        Call DealError(Err.Description & "  @  BusyLightDriver.PulseEvent")
        Resume Next
    End Sub

    Public Sub StopPulse()
        On Error GoTo errl

        If IsNothing(tmrBlink) Then Exit Sub
        tmrBlink.Stop()
        RemoveHandler tmrBlink.Elapsed, AddressOf PulseEvent
        ' A new timer instance ensures that no old Elapsed handler survives. This is why LampOff
        ' and SetColor stop whichever instance is current.
        tmrBlink = New Timers.Timer

        Exit Sub
errl:
        Call DealError(Err.Description & "  @  BusyLightDriver.StopPulse")
        Resume Next
    End Sub

    Public Sub Pulse1(ByVal Color1 As Color, ByVal Color2 As Color, ByVal Color3 As Color, ByVal Color4 As Color, ByVal Color5 As Color, ByVal Color6 As Color, ByVal Color7 As Color, ByVal Color8 As Color)
        On Error GoTo errl

        StopPulse()    'stop any running pulsing routine

        Dim outputReport As Byte() = Nothing
        ' Each step takes 8 bytes, and step n (zero-based) starts at byte 1 + 8n. The byte after
        ' each step's 0x80 is the first byte of the following step, and it holds that step's
        ' zero-based index plus one.
        Array.Resize(outputReport, MyHid.Capabilities.OutputReportByteLength)

        'step one Color 1 2 seconds
        outputReport(1) = Convert.ToByte(&H1)
        outputReport(3) = Color1.R
        outputReport(4) = Color1.G
        outputReport(5) = Color1.B
        outputReport(6) = Convert.ToByte(&H1)
        outputReport(8) = Convert.ToByte(&H80) 'play sound
        outputReport(9) = Convert.ToByte(&H2) 'next step

        'step two Color 2 for 2 seconds
        If Color2 <> Nothing Then
            outputReport(11) = Color2.R
            outputReport(12) = Color2.G
            outputReport(13) = Color2.B
        End If
        outputReport(14) = Convert.ToByte(&H1)
        outputReport(16) = Convert.ToByte(&H80)
        outputReport(17) = Convert.ToByte(&H3)

        'step three Color 3 2 seconds
        If Color3 <> Nothing Then
            outputReport(19) = Color3.R
            outputReport(20) = Color3.G
            outputReport(21) = Color3.B
        End If
        outputReport(22) = Convert.ToByte(&H1)
        outputReport(24) = Convert.ToByte(&H80)
        outputReport(25) = Convert.ToByte(&H4)

        'step 4 Color 4 2 seconds
        If Color4 <> Nothing Then
            outputReport(27) = Color4.R
            outputReport(28) = Color4.G
            outputReport(29) = Color4.B
        End If
        outputReport(30) = Convert.ToByte(&H1)
        outputReport(32) = Convert.ToByte(&H80)
        outputReport(33) = Convert.ToByte(&H5)

        'step 5 Color 5 2 seconds
        If Color5 <> Nothing Then
            outputReport(35) = Color5.R
            outputReport(36) = Color5.G
            outputReport(37) = Color5.B
        End If
        outputReport(38) = Convert.ToByte(&H1)
        outputReport(40) = Convert.ToByte(&H80)
        outputReport(41) = Convert.ToByte(&H6)

        'step 6 Color 6
        If Color6 <> Nothing Then
            outputReport(43) = Color6.R
            outputReport(44) = Color6.G
            outputReport(45) = Color6.B
        End If
        outputReport(46) = Convert.ToByte(&H1)
        outputReport(48) = Convert.ToByte(&H80)
        outputReport(49) = Convert.ToByte(&H7)

        'step 7 Color 7 2 seconds
        If Color7 <> Nothing Then
            outputReport(51) = Color7.R
            outputReport(52) = Color7.G
            outputReport(53) = Color7.B
        End If
        outputReport(54) = Convert.ToByte(&H1)
        outputReport(56) = Convert.ToByte(&H80)

        Call WriteToBusyLight(outputReport)

        Exit Sub
errl:
        Call DealError(Err.Description & "  @  BusyLightDriver.Pulse2")
        Resume Next
    End Sub

    Public Sub Pulse2(ByVal Color1 As Color, Optional ByVal Color2 As Color = Nothing, Optional ByVal Color3 As Color = Nothing, Optional ByVal Color4 As Color = Nothing, Optional ByVal Color5 As Color = Nothing, Optional ByVal Color6 As Color = Nothing, Optional ByVal Color7 As Color = Nothing, Optional ByVal Color8 As Color = Nothing)
        On Error GoTo errl

        StopPulse()    'stop any running pulsing routine

        Dim outputReport As Byte() = Nothing
        Array.Resize(outputReport, MyHid.Capabilities.OutputReportByteLength)

        ' Same 8-byte step layout as Pulse1. Each added step rewrites the first byte of the step
        ' before it from 0x10 to 0x10 plus its own zero-based index. The last step written keeps
        ' 0x10, for example 0x11 at byte 1 and 0x10 at byte 9 for two colors.
        outputReport(1) = Convert.ToByte(&H10)
        outputReport(2) = Convert.ToByte(&H1)
        outputReport(3) = Color1.R
        outputReport(4) = Color1.G
        outputReport(5) = Color1.B
        outputReport(6) = Convert.ToByte(&H2)
        outputReport(7) = Convert.ToByte(&H0)
        outputReport(8) = Convert.ToByte(&H80)
        ' The sequence ends at the first color left as Nothing, and any colors after it are
        ' ignored. Only Color1 to Color4 are ever written.
        If Color2 <> Nothing Then
            outputReport(1) = Convert.ToByte(&H11)
            outputReport(9) = Convert.ToByte(&H10)
            outputReport(10) = Convert.ToByte(&H1)
            outputReport(11) = Color2.R
            outputReport(12) = Color2.G
            outputReport(13) = Color2.B
            outputReport(14) = Convert.ToByte(&H2)
            outputReport(15) = Convert.ToByte(&H0)
            outputReport(16) = Convert.ToByte(&H80)
        Else
            GoTo Done
        End If
        If Color3 <> Nothing Then
            outputReport(9) = Convert.ToByte(&H12)
            outputReport(17) = Convert.ToByte(&H10)
            outputReport(18) = Convert.ToByte(&H1)
            outputReport(19) = Color3.R
            outputReport(20) = Color3.G
            outputReport(21) = Color3.B
            outputReport(22) = Convert.ToByte(&H2)
            outputReport(23) = Convert.ToByte(&H0)
            outputReport(24) = Convert.ToByte(&H80)
        Else
            GoTo Done
        End If
        If Color4 <> Nothing Then
            outputReport(17) = Convert.ToByte(&H13)
            outputReport(25) = Convert.ToByte(&H10)
            outputReport(26) = Convert.ToByte(&H1)
            outputReport(27) = Color4.R
            outputReport(28) = Color4.G
            outputReport(29) = Color4.B
            outputReport(30) = Convert.ToByte(&H2)
            outputReport(31) = Convert.ToByte(&H0)
            outputReport(32) = Convert.ToByte(&H80)
        Else
            GoTo Done
        End If
        'Write to the Device
Done:
        Call WriteToBusyLight(outputReport)

        Exit Sub
errl:
        Call DealError(Err.Description & "  @  BusyLightDriver.Pulse2")
        Resume Next
    End Sub

    Public Sub LampOff()
        On Error GoTo errl

        ' Stops blinking so a later blink tick does not overwrite the color sent here.
        tmrBlink.Stop()
        Call SendColor(Color.Black)

        Exit Sub
errl:
        Call DealError(Err.Description & "  @  BusyLightDriver.LampOff")
        Resume Next
    End Sub


    Public Sub SetColor(ByVal myColor As Color)
        On Error GoTo errl

        tmrBlink.Stop()
        Call SendColor(myColor)

        Exit Sub
errl:
        Call DealError(Err.Description & "  @  BusyLightDriver.SetColor")
        Resume Next
    End Sub

    Private Sub SendColor(ByVal myColor As Color)
        On Error GoTo errl


        Dim outputReport As Byte() = Nothing
        ' The report size comes from the capabilities read in Connect. Before a successful
        ' Connect, indexing into this array fails and the error goes to DealError.
        Array.Resize(outputReport, MyHid.Capabilities.OutputReportByteLength)

        outputReport(1) = Convert.ToByte(&H10)
        outputReport(2) = Convert.ToByte(&H1)
        outputReport(3) = myColor.R
        outputReport(4) = myColor.G
        outputReport(5) = myColor.B
        outputReport(6) = Convert.ToByte(&H1)
        outputReport(7) = Convert.ToByte(0)
        outputReport(8) = Convert.ToByte(&H80)

        Call WriteToBusyLight(outputReport)
        Exit Sub
errl:
        Call DealError(Err.Description & "  @  BusyLightDriver.SendColor")
        Resume Next
errSend:
        hidHandle = Nothing
        Resume Next
    End Sub

    ''' <summary>
    ''' Fills the checksum bytes of the report in place, so the caller's buffer is changed. The
    ''' buffer needs at least 65 bytes because indexes 57 to 64 are written here.
    ''' </summary>
    Private Sub WriteToBusyLight(ByRef outputReportBuffer() As Byte)
        On Error GoTo errl
        Dim bCrc16 As Int16
        Dim ByteIndex As Int16

        If Not IsNothing(hidHandle) AndAlso Not hidHandle.IsInvalid Then
            If MyHid.Capabilities.OutputReportByteLength > 0 Then
                If fileStreamdevicedata.CanWrite Then

                    ' Write the output report to the device.
                    If outputReportBuffer(1) >> 7 = 0 Then
                        outputReportBuffer(57) = Convert.ToByte(&H4)
                    Else
                        outputReportBuffer(57) = Convert.ToByte(&H6)
                    End If
                    ' Implement SystemSetMS
                    outputReportBuffer(58) = Convert.ToByte(&H4)
                    outputReportBuffer(59) = Convert.ToByte(&H55)
                    outputReportBuffer(60) = Convert.ToByte(&HFF)
                    outputReportBuffer(61) = Convert.ToByte(&HFF)
                    outputReportBuffer(62) = Convert.ToByte(&HFF)

                    ' Calculate the CRC-16 for data verification.

                    ' Note: This code is for example only.
                    ' In a production application, the 16 bit CRC must be calculated 
                    ' according to the creator's rules
                    ' and results must be compared with the verification values at the
                    ' end of input reports.

                    ' Conceptually, with the intended device, 
                    ' the simple sum of data bytes isn't the fastest method to calculate a 
                    ' CRC. However, the official algorithms are beyond the scope of this example.
                    For ByteIndex = 1 To 62
                        bCrc16 = bCrc16 + outputReportBuffer(ByteIndex)
                    Next
                    ' High byte first. A sum of 0x0123 gives byte 63 = 0x01 and byte 64 = 0x23.
                    outputReportBuffer(63) = bCrc16 >> 8
                    outputReportBuffer(64) = &HFF And bCrc16

                    ' Write the output report
                    On Error GoTo errWrite
                    fileStreamdevicedata.Write(outputReportBuffer, 0, outputReportBuffer.Length)
                    On Error GoTo errl
                Else
                    ' The stream cannot write, so both handles are closed. Reconnecting needs a
                    ' new Connect call.
                    Call Disconnect()
                    Console.WriteLine("Cannot Write!")
                End If
            End If
        Else
            Console.WriteLine("Cannot Set!")
        End If

        Exit Sub
errl:
        Call DealError(Err.Description & "  @  BusyLightDriver.WriteToBusyLight")
        Resume Next
errWrite:
        hidHandle = Nothing
        Resume Next
    End Sub

    ' ********************************************************************************************
    ' <summary>
    ' Closes open handles to the device.
    ' </summary>
    ' ********************************************************************************************
    Private Sub Disconnect()
        On Error GoTo errl

        ' The device is no longer connected.
        If (Not (fileStreamdevicedata) Is Nothing) Then
            fileStreamdevicedata.Close()
        End If

        ' Close the open handles.
        If ((Not (hidHandle) Is Nothing) _
                    AndAlso Not (hidHandle.IsInvalid)) Then
            hidHandle.Close()
        End If

        ' Connect must run again before the lamp is used, because it reopens both the handle and
        ' the stream.
        myDeviceDetected = False

        Exit Sub
errl:
        Call DealError(Err.Description & "  @  BusyLightDriver.Disconnect")
        Resume Next
    End Sub

    Public Function IsConnected() As Boolean
        On Error GoTo errl

        ' Only the handle is checked, not whether the file stream can write. Disconnect closes
        ' the handle, which leaves it valid but closed.
        If (Not (hidHandle) Is Nothing) _
                    AndAlso Not (hidHandle.IsInvalid) AndAlso Not hidHandle.IsClosed Then
            Return True
        Else
            Return False
        End If

        Exit Function
errl:
        Call DealError(Err.Description & "  @  BusyLightDriver.Connected")
        Exit Function
    End Function


    Public Function Connect() As Boolean
        On Error GoTo errl
        ' Visual Basic .NET does not automatically initialize the members of every 
        ' instance of a structure. Therefore, before passing a structure instance 
        ' to a Windows API method, initialize the members of the structure.

        Dim hidGuid As System.Guid

        Dim devicePathName(127) As String

        Dim index As Int32
        Dim success As Boolean

        Dim readBuffer() As Byte = Nothing
        Dim writeBuffer() As Byte = Nothing

        myDeviceDetected = False


        ' ***
        ' API function: HidD_GetHidGuid

        ' Get the GUID for all system HIDs.
        Hid.HidD_GetHidGuid(hidGuid)

        ' ***
        ' API function: SetupDiGetClassDevs

        ' Fill an array with the path names of the detected devices in the HID class.
        success = MyDeviceManagement.FindDeviceFromGuid(hidGuid, devicePathName)

        ' ***


        ' *** This block not implemented here.
        '  API function: SetupDiEnumDeviceInterfaces
        'Identify which devices to test.

        ' Criteria can be the VID and PID, a serial number, the top-level collection's usage page and usage ID, 
        ' or strings exposed by the device. Any or all criteria can be used.

        ' Instead of determining intended devices individually in an enumeration loop, this application stores
        ' an array of device pathnames that match the VID, PID, and usage page and usage ID.


        ' ***
        'API function: CreateFile
        ' Returns: a handle that enables reading and writing to the device.

        If (success) Then

            ' Get the device's vid & pid

            index = 0

            ' devicePathName has 128 slots (0 to 127). The loop ends at the first device whose
            ' vendor and product pair matches one of the five pairs, or after all 128 slots.
            Do

                ' Get a handle to the device
                hidHandle = FileIO.CreateFile(devicePathName(index), 0, FileIO.FILE_SHARE_READ Or FileIO.FILE_SHARE_WRITE, IntPtr.Zero, FileIO.OPEN_EXISTING, 0, 0)

                If Not hidHandle.IsInvalid Then

                    ' ***
                    'API function: HidD_GetAttributes
                    'Purpose: retrieves a HIDD_ATTRIBUTES structure containing the device's vendor ID, 
                    ' product ID, and product version number. Use this information to decide if the 
                    ' detected device is the one with which to communicate.

                    ' Set the Size property to the number of bytes in the structure. 
                    MyHid.DeviceAttributes.Size = Marshal.SizeOf(MyHid.DeviceAttributes)

                    success = Hid.HidD_GetAttributes(hidHandle, MyHid.DeviceAttributes)

                    If success Then

                        ' Find out if the device matches the one we're looking for.

                        If ((MyHid.DeviceAttributes.VendorID = VendorID1) _
                                    And (MyHid.DeviceAttributes.ProductID = ProductID1)) Or
                            ((MyHid.DeviceAttributes.VendorID = VendorID2) _
                             And (MyHid.DeviceAttributes.ProductID = ProductID2)) Or
                            ((MyHid.DeviceAttributes.VendorID = VendorID3) _
                             And (MyHid.DeviceAttributes.ProductID = ProductID3)) Or
                            ((MyHid.DeviceAttributes.VendorID = VendorID4) _
                             And (MyHid.DeviceAttributes.ProductID = ProductID4)) Or
                            ((MyHid.DeviceAttributes.VendorID = VendorID5) _
                             And (MyHid.DeviceAttributes.ProductID = ProductID5)) Then

                            ' Device detected.
                            myDeviceDetected = True

                            ' Save the devicePath. It's required in order to open additional handles.
                            myDevicePathName = devicePathName(index)
                        Else

                            myDeviceDetected = False

                            ' It's not a match, so close the handle.
                            hidHandle.Close()

                        End If
                    Else

                        myDeviceDetected = False

                        ' There was a problem in retrieving the information.
                        hidHandle.Close()

                    End If
                End If

                index = index + 1

            Loop Until ((myDeviceDetected Or (index = devicePathName.Length)))
        End If
        ' If the device was detected, get the device capabilities and compare the UsagePage and Usage
        ' in the device's Capabilities structure to the UsagePage and Usage for which to the application is searching.
        If myDeviceDetected Then


            ' Get the device's capablities.

            MyHid.Capabilities = MyHid.GetDeviceCapabilities(hidHandle)

            hidUsage = MyHid.GetHidUsage(MyHid.Capabilities)

            ' Close the handle created using a device path returned by SetupDiEnumDeviceInterfaces
            ' and get a handle to the device using a device path returned by the Windows
            ' Plug and Play GUID_DEVICE_INTERFACE_NOTIFICATION event.
            ' The device's path is device-specific but only one application can open the path in FILE_FLAG_OVERLAPPED mode.
            ' Because this application uses multiple threads, it must open the path in normal (non-overlapped) mode.

            hidHandle.Close()
            ' Open the device with read and write access.


            hidHandle = FileIO.CreateFile(myDevicePathName, (FileIO.GENERIC_READ _
                                            Or FileIO.GENERIC_WRITE), FileIO.FILE_SHARE_READ _
                                            Or FileIO.FILE_SHARE_WRITE, IntPtr.Zero, FileIO.OPEN_EXISTING, 0, 0)

            ' An invalid handle here still lets the function return True because myDeviceDetected
            ' stays set. Only IsConnected tells whether the lamp can be written.
            If hidHandle.IsInvalid Then
                ' The device is in use by another application.
                exclusiveAccess = True
            Else

                ' Prepare to read or write input and output reports.
                If MyHid.Capabilities.InputReportByteLength > 0 Then

                    ' Set the size of the Input report buffer. 
                    Array.Resize(readBuffer, MyHid.Capabilities.InputReportByteLength)
                    ' Execute a FileStream to perform file read and write operations.
                    fileStreamdevicedata = New FileStream(hidHandle, FileAccess.ReadWrite, _
                    readBuffer.Length, False)

                End If

                If MyHid.Capabilities.OutputReportByteLength > 0 Then
                    Array.Resize(writeBuffer, MyHid.Capabilities.OutputReportByteLength)
                End If

                ' Flush any waiting reports in the input buffer. (optional)
                MyHid.FlushQueue(hidHandle)
                tmrUpdateLamp.Start()

            End If
        Else
            ' Leaves with the default return value, False.
            Exit Function    ' no device found so exit
        End If

        Return myDeviceDetected
        Exit Function

errl:
        Call DealError(Err.Description & "  @  BusyLightDriver.Connect")
        Resume Next
        Return False
    End Function

    Private gErrors As Integer = 0
    Public Sub DealError(ByVal errl As String) 'deal with errror and throttle them
        On Error Resume Next

        gErrors += 1
        ' Creating an event source needs administrator rights. If it fails, On Error Resume Next
        ' skips the failure, and later writes may fail the same way.
        If EventLog.SourceExists(My.Application.Info.AssemblyName) = False Then
            EventLog.CreateEventSource(My.Application.Info.AssemblyName, "Telephony Events")
        End If
        ' The counter never resets. Errors 1 to 99 are logged as warnings, the 100th logs one
        ' error saying the limit was reached, and later errors are only counted.
        If gErrors = 100 Then
            EventLog.WriteEntry(My.Application.Info.AssemblyName, "Max number of warnings: 100", EventLogEntryType.Error)
        ElseIf gErrors <= 100 Then
            EventLog.WriteEntry(My.Application.Info.AssemblyName, errl, EventLogEntryType.Warning)
        End If

        errl = errl 'need a line for breakpoint
    End Sub


End Class
