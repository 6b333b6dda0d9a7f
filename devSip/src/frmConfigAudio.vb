' Dialog for choosing the microphone, speaker and ringer devices, the echo, AGC and
' noise-reduction levels, and which codecs are enabled. On load it fills the combo boxes from the
' AUDIODEVICES property of m_Device and restores the saved choices from Config. OK replaces Config
' with a packet built from the controls and closes with DialogResult.OK, while Cancel closes
' without touching Config. The caller must set m_Device before showing the form, and reads Config
' after it closes.
Option Strict Off
Option Explicit On
Friend Class frmConfigAudio
	Inherits System.Windows.Forms.Form
	
	''' <summary>
	''' Holds the saved settings read on load and the new settings written on OK. OK assigns a new
	''' packet, so a reference to the old one taken earlier will not see the new values.
	''' </summary>
	Public Config As New UCClient.dbPacket
	''' <summary>The account whose audio devices (AUDIODEVICES) are listed.</summary>
	Public m_Device As Device
	
	Private Sub frmConfig_Load(ByVal eventSender As Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
		On Error GoTo ErrorHandler
		
        Dim Objx As Object
        Dim AudioDevices As UCClient.dbPacket = m_Device.GetProperty("AUDIODEVICES")
		Dim DevInfo As UCClient.dbPacket
		Dim i As Integer
		
        ' The default entry has an empty Id and is always index 0 of each device list, which is
        ' why index 0 is used below as the fallback text.
        DevInfo = New UCClient.dbPacket("Device")
        DevInfo.ToStringName = "Name"
        DevInfo.Value("Id") = ""
        DevInfo.Value("Name") = "(" & QT("Default device") & ")"

        cmbMicrophone.Items.Add(DevInfo)
        cmbSpeaker.Items.Add(DevInfo)
        cmbRinger.Items.Add(DevInfo)

        ' SubPacket(1) feeds only the microphone list. SubPacket(2) feeds both the speaker and
        ' ringer lists, which share the same packet objects.
        For Each Objx In AudioDevices.SubPacket(1).SubPackets("Device")
            DevInfo = New UCClient.dbPacket("Device")
            DevInfo.ToStringName = "Name"
            ' Id and Name are both the product name, so a device is saved and matched by its
            ' displayed name.
            DevInfo.Value("Id") = Objx("ProductName")
            DevInfo.Value("Name") = Objx("ProductName")

            cmbMicrophone.Items.Add(DevInfo)

        Next

        For Each Objx In AudioDevices.SubPacket(2).SubPackets("Device")
            DevInfo = New UCClient.dbPacket("Device")
            DevInfo.ToStringName = "Name"
            DevInfo.Value("Id") = Objx("ProductName")
            DevInfo.Value("Name") = Objx("ProductName")

            cmbSpeaker.Items.Add(DevInfo)
            cmbRinger.Items.Add(DevInfo)

        Next

		' The choice is restored by text, not by Id. A missing key shows the default entry's
		' label, and a saved name that is no longer listed still appears as plain text.
		cmbMicrophone.Text = Config.Value("Microphone", cmbMicrophone.Items(0).ToString)
		cmbSpeaker.Text = Config.Value("Speaker", cmbSpeaker.Items(0).ToString)
		cmbRinger.Text = Config.Value("Ringer", cmbRinger.Items(0).ToString)
		
		'Options
		DevInfo = New UCClient.dbPacket("Device")
        DevInfo.ToStringName = "Name"
		' Each Id is the level value stored in Config, and the Low, Medium and High labels show
		' it, for example "Low (125)".
		DevInfo.Value("Id") = "0"
		DevInfo.Value("Name") = QT("None")
		cmbEcho.Items.Add(DevInfo)
		
		DevInfo = New UCClient.dbPacket("Device")
        DevInfo.ToStringName = "Name"
		DevInfo.Value("Id") = "125"
		DevInfo.Value("Name") = QT("Low") & " (125)"
		cmbEcho.Items.Add(DevInfo)
		
		DevInfo = New UCClient.dbPacket("Device")
        DevInfo.ToStringName = "Name"
		DevInfo.Value("Id") = "250"
		DevInfo.Value("Name") = QT("Medium") & " (250)"
		cmbEcho.Items.Add(DevInfo)
		
		DevInfo = New UCClient.dbPacket("Device")
        DevInfo.ToStringName = "Name"
		DevInfo.Value("Id") = "500"
		DevInfo.Value("Name") = QT("High") & " (500)"
		cmbEcho.Items.Add(DevInfo)
		
		DevInfo = New UCClient.dbPacket("Device")
        DevInfo.ToStringName = "Name"
		DevInfo.Value("Id") = "0"
		DevInfo.Value("Name") = QT("None")
		cmbAGC.Items.Add(DevInfo)
		
		DevInfo = New UCClient.dbPacket("Device")
        DevInfo.ToStringName = "Name"
		DevInfo.Value("Id") = "15"
		DevInfo.Value("Name") = QT("Low") & " (15)"
		cmbAGC.Items.Add(DevInfo)
		
		DevInfo = New UCClient.dbPacket("Device")
        DevInfo.ToStringName = "Name"
		DevInfo.Value("Id") = "30"
		DevInfo.Value("Name") = QT("Medium") & " (30)"
		cmbAGC.Items.Add(DevInfo)
		
		DevInfo = New UCClient.dbPacket("Device")
        DevInfo.ToStringName = "Name"
		DevInfo.Value("Id") = "45"
		DevInfo.Value("Name") = QT("High") & " (45)"
		cmbAGC.Items.Add(DevInfo)
		
		DevInfo = New UCClient.dbPacket("Device")
        DevInfo.ToStringName = "Name"
		DevInfo.Value("Id") = "0"
		DevInfo.Value("Name") = QT("None")
		cmbNR.Items.Add(DevInfo)
		
		DevInfo = New UCClient.dbPacket("Device")
        DevInfo.ToStringName = "Name"
		DevInfo.Value("Id") = "1"
		DevInfo.Value("Name") = QT("Low")
		cmbNR.Items.Add(DevInfo)
		
		DevInfo = New UCClient.dbPacket("Device")
        DevInfo.ToStringName = "Name"
		DevInfo.Value("Id") = "2"
		DevInfo.Value("Name") = QT("Medium")
		cmbNR.Items.Add(DevInfo)
		
		DevInfo = New UCClient.dbPacket("Device")
        DevInfo.ToStringName = "Name"
		DevInfo.Value("Id") = "3"
		DevInfo.Value("Name") = QT("High")
		cmbNR.Items.Add(DevInfo)
		
		' The fallbacks 250, 30 and 1 match the Medium, Medium and Low entries built above.
		SetComboId(cmbEcho, Config.Value("Echo", "250"))
		SetComboId(cmbAGC, Config.Value("AGC", "30"))
		SetComboId(cmbNR, Config.Value("NR", "1"))
		
		'Codecs
		For i = 0 To LstCodecs.Items.Count - 1
			' The key is "Codec" plus the item text, so an item X reads the key CodecX.
			LstCodecs.SetItemChecked(i, IsTrue(Config.Value("Codec" & LstCodecs.Items.Item(i), Nothing)))
		Next 
		
		Exit Sub
ErrorHandler: 
		DealError(Err.Description & " @ devUC.frmConfig.Form_Load")
		' Resume Next carries on from the following statement, so one failing step does not stop
		' the rest of the setup.
		Resume Next
	End Sub
	
	Private Sub OK_Click(ByVal eventSender As Object, ByVal eventArgs As System.EventArgs) Handles OK.Click
		On Error GoTo ErrorHandler
		
		Dim I As Integer
		
		' Config starts empty here, so any key not written below is dropped.
		Config = New UCClient.dbPacket
		Config.Value("Microphone", True) = cmbMicrophone.Text
		Config.Value("Speaker", True) = cmbSpeaker.Text
		Config.Value("Ringer", True) = cmbRinger.Text
		
		' SelectedItem is late-bound. If nothing is selected, the error handler's Resume Next
		' skips this assignment and the key is left out.
		Config.Value("Echo", True) = cmbEcho.SelectedItem.Id
		Config.Value("AGC", True) = cmbAGC.SelectedItem.Id
		Config.Value("NR", True) = cmbNR.SelectedItem.Id
		
		'Codecs
		For I = 0 To LstCodecs.Items.Count - 1
			' Each codec is written as "1" or "0" under the same key that load reads back.
			Config.Value("Codec" & LstCodecs.Items.Item(I), True) = IIf(LstCodecs.GetItemChecked(I), "1", "0")
		Next 
		
		Me.DialogResult = System.Windows.Forms.DialogResult.OK
		Me.Close()
		
		Exit Sub
ErrorHandler: 
		DealError(Err.Description & " @ devUC.frmConfig.OK_Click")
		Resume Next
		
	End Sub
	
	Private Sub cancel_Click(ByVal eventSender As Object, ByVal eventArgs As System.EventArgs) Handles Cancel.Click
		On Error GoTo ErrorHandler
		
		Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
		Me.Close()
		
		Exit Sub
ErrorHandler: 
		DealError(Err.Description & " @ devUC.frmConfig.Cancel_Click")
		Resume Next
	End Sub
End Class
