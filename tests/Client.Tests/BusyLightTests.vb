Imports System.Drawing
Imports System.IO
Imports System.Threading
Imports BusyLightDriver

Public Class BusyLightTests

    ' A fresh device folder holding one stand-in lamp (VID 0x27BB, PID 0x3BCA); returns the file its reports land in.
    Private Shared Function PlugLamp() As String
        DeviceManagement.DeviceFolder = Path.Combine(Path.GetTempPath(), "hid-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(DeviceManagement.DeviceFolder)
        ' The file name carries the lamp's vendor and product ids in the form the driver matches,
        ' so a file with other ids, as in ConnectFindsTheLampByVidPid, is not taken.
        Dim f = Path.Combine(DeviceManagement.DeviceFolder, "vid_27bb&pid_3bca")
        ' The file starts empty, so every byte read back later was written by the driver during
        ' the test.
        File.WriteAllBytes(f, New Byte() {})
        Return f
    End Function

    Private Shared Function Reports(f As String) As List(Of Byte())
        Dim all As Byte()
        ' FileShare.ReadWrite lets the file be opened while the driver still holds its own write
        ' handle on it.
        Using s As New FileStream(f, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            all = New Byte(CInt(s.Length) - 1) {}
            s.Read(all, 0, all.Length)
        End Using
        ' Splits the bytes into 65-byte reports; integer division drops a trailing partial report,
        ' so 130 bytes give two reports and 140 bytes still give two.
        Return Enumerable.Range(0, all.Length \ 65).Select(Function(i) all.Skip(i * 65).Take(65).ToArray()).ToList()
    End Function

    Private Shared Function Connected(f As String) As BusyLight
        Dim b As New BusyLight()
        ' Fails the test at once if no lamp is found, so later assertions always run against a
        ' connected driver.
        Assert.True(b.Connect())
        Return b
    End Function

    <Fact>
    Public Sub ConnectFindsTheLampByVidPid()
        DeviceManagement.DeviceFolder = Path.Combine(Path.GetTempPath(), "hid-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(DeviceManagement.DeviceFolder)
        File.WriteAllBytes(Path.Combine(DeviceManagement.DeviceFolder, "vid_046d&pid_c52b"), New Byte() {}) ' some other HID device
        Dim b As New BusyLight()
        Assert.False(b.Connect())
        Assert.False(b.IsConnected())
        PlugLamp()
        ' Connect searches the folder again on each call, so the lamp plugged after the failed
        ' attempt is found now.
        Assert.True(b.Connect())
        Assert.True(b.IsConnected())
        ' The lamp's stream stops taking writes (unplugged): the next write disconnects, and the lamp is looked for again.
        CType(GetType(BusyLight).GetField("fileStreamdevicedata", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(b), FileStream).Close()
        b.SetColor(Color.Red)
        Assert.False(b.IsConnected())
    End Sub

    <Fact>
    Public Sub SteadyColourAndOffSendChecksummedReports()
        Dim f = PlugLamp()
        Dim b = Connected(f)
        b.SetColor(Color.Red)
        b.LampOff()
        Dim r = Reports(f)
        Assert.Equal(2, r.Count)
        Dim red = New Byte(64) {}
        Dim steps() As Byte = {&H10, 1, &HFF, 0, 0, 1, 0, &H80}
        steps.CopyTo(red, 1)
        Dim tail() As Byte = {4, 4, &H55, &HFF, &HFF, &HFF, &H4, &HEB}
        ' Bytes 63 and 64 hold the sum of bytes 1 to 62, high byte first: the step bytes add up to
        ' 401 and bytes 57 to 62 to 858, so 1259 gives 0x04EB.
        tail.CopyTo(red, 57)
        Assert.Equal(red, r(0))
        ' The off report differs only in byte 3 and the checksum: 1259 - 255 = 1004, which is
        ' 0x03EC.
        red(3) = 0 : red(63) = &H3 : red(64) = &HEC
        Assert.Equal(red, r(1))
    End Sub

    <Fact>
    Public Sub PulseAlternatesUntilStopped()
        Dim f = PlugLamp()
        Dim b = Connected(f)
        b.Pulse(100, Color.Blue, Nothing)
        Thread.Sleep(550)
        b.StopPulse()
        Dim n = Reports(f).Count
        Thread.Sleep(300)
        Dim r = Reports(f)
        ' A second read 300 ms after StopPulse must find the same count, so no report is written
        ' once the pulse is stopped.
        Assert.Equal(n, r.Count)
        Assert.InRange(n, 3, 6)
        For i = 0 To n - 1
            ' Byte 5 starts at 0xFF and then alternates, so reports 0, 2, 4 carry 0xFF and 1, 3, 5
            ' carry 0.
            Assert.Equal(CByte(If(i Mod 2 = 0, &HFF, 0)), r(i)(5))
        Next
    End Sub

    <Fact>
    Public Sub DeviceSideSequencesChainTheirSteps()
        Dim f = PlugLamp()
        Dim b = Connected(f)
        b.Pulse1(Color.Red, Color.Lime, Color.Blue, Nothing, Nothing, Nothing, Nothing, Nothing)
        b.Pulse2(Color.Red, Color.Blue)
        Dim r = Reports(f)
        Assert.Equal(2, r.Count)
        ' Steps sit in consecutive 8-byte slots from index 1, so step 2 starts at index 9 and step
        ' 3 at index 17.
        Assert.Equal(New Byte() {1, 0, &HFF, 0, 0, 1, 0, &H80, 2, 0, 0, &HFF, 0, 1, 0, &H80, 3, 0, 0, 0, &HFF}, r(0).Skip(1).Take(21).ToArray())
        Assert.Equal(New Byte() {0, 0, 0, 1, 0, &H80}, r(0).Skip(51).Take(6).ToArray()) ' step 7 ends the chain
        Assert.Equal(New Byte() {&H11, 1, &HFF, 0, 0, 2, 0, &H80, &H10, 1, 0, 0, &HFF, 2, 0, &H80, 0}, r(1).Skip(1).Take(17).ToArray())
        Assert.Equal(r(1).Skip(1).Take(62).Sum(Function(x) CInt(x)), r(1)(63) * 256 + r(1)(64))
    End Sub

    <Fact>
    Public Sub KeepAliveQueriesALampConnectedAfterTheFirstTick()
        Dim f = PlugLamp()
        Dim b As New BusyLight()
        Thread.Sleep(8600) ' first keep-alive tick finds no lamp
        Assert.True(b.Connect())
        Dim until = Now.AddSeconds(10)
        ' Polls every 200 ms until a report appears or 10 seconds pass, so a missing tick fails on
        ' the assertions below instead of hanging.
        Do Until Reports(f).Count > 0 OrElse Now > until
            Thread.Sleep(200)
        Loop
        Dim r = Reports(f)
        ' Exactly one report: Connect itself wrote nothing to the lamp, and only one tick fired
        ' before the loop stopped.
        Assert.Equal(1, r.Count)
        Assert.Equal(&H8F, CInt(r(0)(1)))
        Assert.Equal(6, CInt(r(0)(57)))
    End Sub

End Class
