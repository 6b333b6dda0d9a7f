''' <summary>
''' A drop-down that lists every telephony device enumerated by AccountManagement and keeps the
''' selection in step with the "DialDeviceId" property of a bound device. Initialize binds the
''' device, fills the list and selects the stored id. Choosing an item writes its id back to the
''' device. A "DIALDEVICE" event from the device moves the selection to the id it reports.
''' </summary>
Public Class DialDevice
    Inherits ComboBox
#Region " Declaration "

    Private WithEvents m_Device As UCClient.Interfaces.IDevice = Nothing
#End Region
#Region " Initialization "
    Sub Initialize(Device As UCClient.Interfaces.IDeviceTelephony)
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  DialDevice.Initialize")
        Resume Next
L1:
        m_Device = Device

        ' When no device is passed, the global gDevice is bound instead, so the id read below and
        ' all later writes go to it.
        If m_Device Is Nothing Then ' Fallback Hack
            m_Device = gDevice
        End If
        Dim sId As String = m_Device.GetProperty("DialDeviceId")


        Items.Clear()
        Dim iDevices As Integer
        For Each C As UCClient.Interfaces.IDeviceTelephony In New UCClient.AccountManagement("IDeviceTelephony")
            Dim vItem As New UCClient.dbPacket("Device")
            vItem.Value("Id") = C.Id
            Dim sName As String = ""
            sName = C.GetProperty("DisplayName")

            Select Case C.State
                Case "INITIALIZING"
                    sName &= " " & QT("(Initializing)", False, "", "")
                Case "FAILED"
                    sName &= " " & QT("(Out of service)", False, "", "")
            End Select
            vItem.Value("Name") = sName
            vItem.ToStringName = "Name"
            Items.Add(vItem)
            iDevices += 1
        Next
        SetComboId(Me, sId)

        ' The control is shown only when at least two devices were listed, since with one or none
        ' there is nothing to choose.
        Me.Visible = iDevices >= 2
    End Sub
#End Region

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub InitializeComponent()
        Me.SuspendLayout()
        Me.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Size = New System.Drawing.Size(121, 21)
        Me.ResumeLayout(False)
    End Sub

#Region " Implementation "
    Private Sub DialDevice_SelectedIndexChanged(sender As Object, e As System.EventArgs) Handles Me.SelectedIndexChanged
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  DialDevice.Initialize")
        Resume Next
L1:
        If SelectedItem IsNot Nothing Then
            m_Device.SetProperty("DialDeviceId", SelectedItem.id)
        End If
    End Sub
#End Region
#Region " Events "
    Private Sub m_Device_DeviceEvent(Packet As UCClient.dbPacket) Handles m_Device.DeviceEvent
        On Error GoTo L0
        GoTo L1
L0:
        DealError(Err.Description & "  @  DialDevice.m_Device_DeviceEvent")
        Resume Next
L1:
        Select Case UCase(Packet.Value("Event"))
            Case "DIALDEVICE"
                If InvokeRequired Then
                    ' Device events can arrive off the UI thread, so the handler re-posts itself
                    ' to the control's thread and returns; the posted call then reaches
                    ' SetComboId.
                    BeginInvoke(New UCClient.Delegate_DeviceEvent(AddressOf m_Device_DeviceEvent), Packet)
                    Exit Sub
                End If
                SetComboId(Me, Packet.Value("DialDeviceId"))
        End Select
    End Sub
#End Region

End Class
