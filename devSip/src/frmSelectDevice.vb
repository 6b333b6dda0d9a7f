' Shows a modal checklist of audio or video devices for one device type and returns the devices
' the user checked, in list order, as one semicolon-separated string. SelectDevices first adds the
' saved devices as checked entries. ShowDialog then raises the Load handler, which starts a
' short-lived PortSIP library instance, lists the machine's devices of that type and appends any
' not already saved as unchecked entries. The Up and Down buttons reorder entries and keep their
' check state, and OK or Cancel set the dialog result that SelectDevices reads after ShowDialog
' returns. The type and saved-device fields are shared between SelectDevices and the Load handler,
' so they must be set before the dialog is shown.
Option Strict Off
Option Explicit On
Imports UCClient
Friend Class frmSelectDevice
	Implements PortSIP.SIPCallbackEvents

	''' <summary>
	''' Upper-cased device type ("MICROPHONE", "SPEAKER", "RINGER" or "CAMERA") that the Load
	''' handler uses to choose which device family to list.
	''' </summary>
	Dim m_Type As String
	''' <summary>
	''' Saved device string as passed in; the Load handler searches it to avoid listing a saved
	''' device twice.
	''' </summary>
	Dim m_Device As String

	''' <summary>
	''' Entry point: pass the type and the saved string, get back the new string, or Nothing if the
	''' dialog was cancelled or closed.
	''' </summary>
	Function SelectDevices(ByVal sType As String, ByVal sDevice As String) As String

		' On any error DealError reports it and Resume Next continues with the following
		' statement, so the dialog can still be shown after a failure.
		On Error GoTo L0

        ' Upper-casing makes the type match case-insensitive, so "microphone" and "Microphone"
        ' behave the same; an unknown type lists no detected devices.
        m_Type = UCase(sType)
		m_Device = sDevice

		If Not gTranslate Is Nothing Then
			gTranslate.TranslateComponent(Me)

			' The title is set only when gTranslate exists; for an unrecognized type the form
			' keeps its designer title.
			Select Case m_Type
				Case "MICROPHONE"
					Text = QT("Microphone")
				Case "SPEAKER"
					Text = QT("Headset")
				Case "RINGER"
					Text = QT("Ringer")
				Case "CAMERA"
					Text = QT("Camera")
			End Select
			' RightToLeftLayout only mirrors the form when RightToLeft is on, so both properties
			' take the same setting.
			RightToLeft = gTranslate.RightToLeft
			RightToLeftLayout = gTranslate.RightToLeft
		End If

		Dim sList(), sDev As String
		Dim x As Integer
		' The saved format is "A; B" (as built below); splitting on ";" and trimming each piece
		' recovers "A" and "B", so the output can be fed back in unchanged.
		sList = sDevice.Split(";"c)

		For	Each sDev In sList
			' Under Option Strict Off a non-zero length counts as True, so empty pieces from ";;"
			' or a trailing ";" are skipped.
			If Len(Trim(sDev)) Then
                ' Items.Add returns the new index, which is used straight away to check that
                ' entry, so saved devices start checked and stay at the top.
                lstDevices.SetItemChecked(lstDevices.Items.Add(Trim(sDev)), True)
            End If
        Next sDev

        ' Blocks until OK or Cancel closes the form; the Load handler runs inside this call and
        ' appends detected devices after the saved ones.
        ShowDialog()

        ' Closing the modal form with the window's close box also yields Cancel, so that path
        ' returns Nothing as well.
        If DialogResult = System.Windows.Forms.DialogResult.Cancel Then
            SelectDevices = Nothing
        Else
            sDevice = ""

            For x = 0 To lstDevices.Items.Count - 1
                If lstDevices.GetItemChecked(x) Then
                    ' Each checked item adds a "; " prefix, so the order of the result follows the
                    ' order the user arranged with Up and Down.
                    sDevice = sDevice & ("; " & lstDevices.Items(x))
                End If
            Next x

            ' Drops the leading "; " of the first entry: "; Mic A; Mic B" becomes "Mic A; Mic B";
            ' with nothing checked the result is an empty string, not Nothing.
            SelectDevices = Mid(sDevice, 3)
        End If
        Exit Function
L0:
        DealError(Err.Description & " @ devSIP.frmConfig.SelectDevices")
        Resume Next
    End Function

	''' <summary>
	''' Enumerates real devices of the current type with a temporary PortSIP instance used only for
	''' this lookup.
	''' </summary>
	Private Sub frmSelectDevice_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load


        On Error GoTo L0

        ' A separate library instance is created here rather than reusing one; it is torn down at
        ' the end of this handler.
        Dim sipObj As New PortSIP.PortSIPLib(1, 1, Nothing)

        ' If callback handlers cannot be created the handler exits early, and the list shows only
        ' the saved devices.
        If Not sipObj.createCallbackHandlers() Then Exit Sub

        ' The library must be initialized before the device-count and device-name queries below
        ' return results.
        sipObj.initialize(PortSIP.TRANSPORT_TYPE.TRANSPORT_UDP, PortSIP.PORTSIP_LOG_LEVEL.PORTSIP_LOG_NONE, My.Computer.FileSystem.SpecialDirectories.Temp, 4, "SIP Softphone", 0, 0)

        Dim sName As String
        Dim i As Integer
        Dim count As Integer
        If m_Type = "MICROPHONE" Then
            Dim szRecordingDeviceName As System.Text.StringBuilder
            count = sipObj.getNumOfRecordingDevices()
            For i = 0 To count - 1
                szRecordingDeviceName = New System.Text.StringBuilder(256)
                ' A return of 0 is treated as success; on any other value that index is skipped.
                ' The 256 passed matches the buffer capacity.
                If sipObj.getRecordingDeviceName(i, szRecordingDeviceName, 256) = 0 Then
                    sName = NiceDevice(szRecordingDeviceName.ToString)
                    ' InStr is a case-insensitive substring test against the whole saved string,
                    ' so a device is skipped when its cleaned name appears anywhere in it; "USB
                    ' Mic" would be hidden if "USB Mic 2" is saved.
                    If InStr(m_Device, sName, CompareMethod.Text) = 0 Then lstDevices.Items.Add(sName)
                End If
            Next

        End If

        ' Speaker and ringer share the playout device list.
        If m_Type = "SPEAKER" Or m_Type = "RINGER" Then
            Dim szPlayoutDeviceName As System.Text.StringBuilder
            count = sipObj.getNumOfPlayoutDevices()
            For i = 0 To count - 1
                szPlayoutDeviceName = New System.Text.StringBuilder(256)
                If sipObj.getPlayoutDeviceName(i, szPlayoutDeviceName, 256) = 0 Then
                    sName = NiceDevice(szPlayoutDeviceName.ToString)
                    If InStr(m_Device, sName, CompareMethod.Text) = 0 Then lstDevices.Items.Add(sName)
                End If
            Next

        End If

        If m_Type = "CAMERA" Then
            Dim szVideoDeviceName As System.Text.StringBuilder
            Dim szUniqueVideoName As System.Text.StringBuilder

            count = sipObj.getNumOfVideoCaptureDevices()

            For i = 0 To count - 1
                szVideoDeviceName = New System.Text.StringBuilder(256)
                szUniqueVideoName = New System.Text.StringBuilder(256)
                If sipObj.getVideoCaptureDeviceName(i, szVideoDeviceName, 256, szUniqueVideoName, 256) = 0 Then

                    ' Cameras are listed by their unique name rather than the display name, so the
                    ' saved string holds unique names for this type.
                    sName = NiceDevice(szUniqueVideoName.ToString)
                    If InStr(m_Device, sName, CompareMethod.Text) = 0 Then lstDevices.Items.Add(sName)
                End If
            Next
        End If

        ' Teardown reverses setup: uninitialize first, then release the callback handlers created
        ' at the start.
        sipObj.unInitialize()
        sipObj.releaseCallbackHandlers()
        Exit Sub
L0:
        DealError(Err.Description & " @ devSIP.frmConfig.Form_Load")
        Resume Next

    End Sub

	''' <summary>
	''' Removes numbered prefixes of the form "N- " for N from 40 down to 1 and returns the rest of
	''' the name.
	''' </summary>
	Private Function NiceDevice(ByVal sName As String) As String

		On Error Resume Next

		Dim y As Integer

		' Counting down matters: for "12- Mic", ascending order would first match "2- " inside
		' "12- " and leave "1Mic", while descending removes "12- " and gives "Mic".
		For y = 40 To 1 Step -1
			' Replace removes every occurrence, not only a leading one, so "3- Mic 3- B" becomes
			' "Mic B".
			If InStr(sName, y & "- ") > 0 Then sName = Replace(sName, y & "- ", "")
		Next y

		NiceDevice = sName

	End Function

	Private Sub OK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles OK.Click


        On Error GoTo L0

        ' SelectDevices checks this value after ShowDialog returns; setting it before Close gives
        ' the OK path.
        DialogResult = DialogResult.OK
        Me.Close()
        Exit Sub
L0:
        DealError(Err.Description & " @ devSIP.frmConfig.OK_Click")
        Resume Next

    End Sub

	Private Sub cancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Cancel.Click
        On Error GoTo L0
        ' A Cancel result makes SelectDevices return Nothing.
        DialogResult = DialogResult.Cancel
        Me.Close()
        Exit Sub
L0:
        DealError(Err.Description & " @ devSIP.frmConfig.Cancel_Click")
        Resume Next
    End Sub

	Private Sub btnUp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUp.Click

		On Error GoTo L0

		Dim sName As String
		Dim i As Integer
		Dim iChecked As Integer

		i = lstDevices.SelectedIndex
		' Assigning the Boolean to an Integer gives -1 for checked and 0 for unchecked under
		' Option Strict Off.
		iChecked = lstDevices.GetItemChecked(i)

		sName = lstDevices.SelectedItem
		' The item is removed before reinserting, so indexes shift left by one past the removed
		' position.
		lstDevices.Items.Remove(lstDevices.SelectedItem)

		i = i - 1
		' Example: with [A, B, C] and B selected at 1, removal gives [A, C] and inserting at 0
		' gives [B, A, C].
		lstDevices.Items.Insert(i, sName)
		' Math.Abs turns -1 into 1 (Checked) and 0 into 0 (Unchecked), so the moved entry keeps
		' its check mark.
		lstDevices.SetItemCheckState(i, Math.Abs(iChecked))
		' Reselecting keeps the moved item highlighted and fires SelectedIndexChanged, which
		' updates the Up and Down buttons.
		lstDevices.SelectedIndex = i

		Exit Sub

L0:
		DealError(Err.Description & "  @  frmSelectDevice.btnUp_Click")
		Resume Next

	End Sub

	Private Sub btnDown_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDown.Click

		On Error GoTo L0

		Dim sName As String
		Dim i As Integer
		Dim iChecked As Integer

		i = lstDevices.SelectedIndex
		iChecked = lstDevices.GetItemChecked(i)

		sName = lstDevices.SelectedItem
		' The target index is computed before removal, and the removal shortens the list, so
		' inserting at i + 1 lands after the old neighbour: [A, B, C] with B at 1 gives [A, C]
		' then [A, C, B].
		i = i + 1
		lstDevices.Items.Remove(lstDevices.SelectedItem)
		lstDevices.Items.Insert(i, sName)
		' Same check-state carry-over as in btnUp_Click: -1 becomes 1 (Checked), 0 stays 0
		' (Unchecked).
		lstDevices.SetItemCheckState(i, Math.Abs(iChecked))
		lstDevices.SelectedIndex = i

		Exit Sub

L0:
		DealError(Err.Description & "  @  frmSelectDevice.btnDown_Click")
		Resume Next

	End Sub

	''' <summary>
	''' Keeps the move buttons matched to the selection so Up and Down always have a neighbour to
	''' swap with.
	''' </summary>
	Private Sub lstDevices_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstDevices.SelectedIndexChanged

		On Error GoTo L0

		' Up is disabled on the first row. Down is disabled on the last row: with 3 items and
		' index 2, Up is on and Down is off.
		btnUp.Enabled = (lstDevices.SelectedIndex > 0)
		' With no selection (index -1) Up is off, and Down is on whenever the list has more than
		' one item.
		btnDown.Enabled = (lstDevices.SelectedIndex < lstDevices.Items.Count - 1)

		Exit Sub

L0:
		DealError(Err.Description & "  @  frmConfig.lstDevices_SelectedIndexChanged")

		Resume Next

	End Sub

    ''' <summary>
    ''' The callback functions from here to the end of the class have empty bodies, so each returns
    ''' the Integer default of 0 and does nothing else.
    ''' </summary>
    Function onACTVTransferFailure(callbackIndex As Integer, callbackObject As Integer, sessionId As Integer, reason As String, code As Integer) As Integer Implements PortSIP.SIPCallbackEvents.onACTVTransferFailure

    End Function

    Function onACTVTransferSuccess(callbackIndex As Integer, callbackObject As Integer, sessionId As Integer) As Integer Implements PortSIP.SIPCallbackEvents.onACTVTransferSuccess

    End Function

    Function onAudioRawCallback(callbackObject As IntPtr, sessionId As Integer, callbackType As Integer, data() As Byte, dataLength As Integer, samplingFreqHz As Integer) As Integer Implements PortSIP.SIPCallbackEvents.onAudioRawCallback

    End Function

    Function onInviteAnswered(callbackIndex As Integer, callbackObject As Integer, sessionId As Integer, callerDisplayName As String, caller As String, calleeDisplayName As String, callee As String, audioCodecNames As String,
 videoCodecNames As String, existsAudio As Boolean, existsVideo As Boolean) As Integer Implements PortSIP.SIPCallbackEvents.onInviteAnswered

    End Function

    Function onInviteBeginingForward(callbackIndex As Integer, callbackObject As Integer, forwardTo As String) As Integer Implements PortSIP.SIPCallbackEvents.onInviteBeginingForward

    End Function

    Function onInviteClosed(callbackIndex As Integer, callbackObject As Integer, sessionId As Integer) As Integer Implements PortSIP.SIPCallbackEvents.onInviteClosed

    End Function

    Function onInviteConnected(callbackIndex As Integer, callbackObject As Integer, sessionId As Integer) As Integer Implements PortSIP.SIPCallbackEvents.onInviteConnected

    End Function

    Function onInviteFailure(callbackIndex As Integer, callbackObject As Integer, sessionId As Integer, reason As String, code As Integer) As Integer Implements PortSIP.SIPCallbackEvents.onInviteFailure

    End Function

    Function onInviteIncoming(callbackIndex As Integer, callbackObject As Integer, sessionId As Integer, callerDisplayName As String, caller As String, calleeDisplayName As String, callee As String, audioCodecNames As String,
 videoCodecNames As String, existsAudio As Boolean, existsVideo As Boolean) As Integer Implements PortSIP.SIPCallbackEvents.onInviteIncoming

    End Function

    Function onInviteRinging(callbackIndex As Integer, callbackObject As Integer, sessionId As Integer, statusText As String, statusCode As Integer) As Integer Implements PortSIP.SIPCallbackEvents.onInviteRinging

    End Function

    Function onInviteSessionProgress(callbackIndex As Integer, callbackObject As Integer, sessionId As Integer, audioCodecNames As String, videoCodecNames As String, existsEarlyMedia As Boolean, existsAudio As Boolean, existsVideo As Boolean) As Integer Implements PortSIP.SIPCallbackEvents.onInviteSessionProgress

    End Function

    Function onInviteTrying(callbackIndex As Integer, callbackObject As Integer, sessionId As Integer) As Integer Implements PortSIP.SIPCallbackEvents.onInviteTrying

    End Function

    Function onInviteUpdated(callbackIndex As Integer, callbackObject As Integer, sessionId As Integer, audioCodecNames As String, videoCodecNames As String, existsAudio As Boolean, existsVideo As Boolean) As Integer Implements PortSIP.SIPCallbackEvents.onInviteUpdated

    End Function

    Function onPlayAudioFileFinished(callbackIndex As Integer, callbackObject As Integer, sessionId As Integer, fileName As String) As Integer Implements PortSIP.SIPCallbackEvents.onPlayAudioFileFinished

    End Function

    Function onPlayVideoFileFinished(callbackIndex As Integer, callbackObject As Integer, sessionId As Integer) As Integer Implements PortSIP.SIPCallbackEvents.onPlayVideoFileFinished

    End Function

    Function onPresenceOffline(callbackIndex As Integer, callbackObject As Integer, fromDisplayName As String, from As String) As Integer Implements PortSIP.SIPCallbackEvents.onPresenceOffline

    End Function

    Function onPresenceOnline(callbackIndex As Integer, callbackObject As Integer, fromDisplayName As String, from As String, stateText As String) As Integer Implements PortSIP.SIPCallbackEvents.onPresenceOnline

    End Function

    Function onPresenceRecvSubscribe(callbackIndex As Integer, callbackObject As Integer, subscribeId As Integer, fromDisplayName As String, from As String, subject As String) As Integer Implements PortSIP.SIPCallbackEvents.onPresenceRecvSubscribe

    End Function

    Function onReceivedRefer(callbackIndex As Integer, callbackObject As Integer, sessionId As Integer, referId As Integer, [to] As String, [from] As String, referSipMessage As String) As Integer Implements PortSIP.SIPCallbackEvents.onReceivedRefer

    End Function

    Function onReceivedRtpPacket(callbackObject As IntPtr, sessionId As Integer, isAudio As Boolean, RTPPacket() As Byte, packetSize As Integer) As Integer Implements PortSIP.SIPCallbackEvents.onReceivedRtpPacket

    End Function

    Function onReceivedSignaling(callbackIndex As Integer, callbackObject As Integer, sessionId As Integer, signaling As System.Text.StringBuilder) As Integer Implements PortSIP.SIPCallbackEvents.onReceivedSignaling

    End Function

    Function onRecvDtmfTone(callbackIndex As Integer, callbackObject As Integer, sessionId As Integer, tone As Integer) As Integer Implements PortSIP.SIPCallbackEvents.onRecvDtmfTone

    End Function

    Function onRecvInfo(callbackIndex As Integer, callbackObject As Integer, infoMessage As System.Text.StringBuilder) As Integer Implements PortSIP.SIPCallbackEvents.onRecvInfo

    End Function

    Function onRecvMessage(callbackIndex As Integer, callbackObject As Integer, sessionId As Integer, mimeType As String, subMimeType As String, messageData() As Byte, messageDataLength As Integer) As Integer Implements PortSIP.SIPCallbackEvents.onRecvMessage

    End Function

    Function onRecvOptions(callbackIndex As Integer, callbackObject As Integer, optionsMessage As System.Text.StringBuilder) As Integer Implements PortSIP.SIPCallbackEvents.onRecvOptions

    End Function

    Function onRecvOutOfDialogMessage(callbackIndex As Integer, callbackObject As Integer, fromDisplayName As String, from As String, toDisplayName As String, [to] As String, mimeType As String, subMimeType As String, messageData() As Byte, messageDataLength As Integer) As Integer Implements PortSIP.SIPCallbackEvents.onRecvOutOfDialogMessage

    End Function

    Function onReferAccepted(callbackIndex As Integer, callbackObject As Integer, sessionId As Integer) As Integer Implements PortSIP.SIPCallbackEvents.onReferAccepted

    End Function

    Function onReferRejected(callbackIndex As Integer, callbackObject As Integer, sessionId As Integer, reason As String, code As Integer) As Integer Implements PortSIP.SIPCallbackEvents.onReferRejected

    End Function

    Function onRegisterFailure(callbackIndex As Integer, callbackObject As Integer, statusText As String, statusCode As Integer) As Integer Implements PortSIP.SIPCallbackEvents.onRegisterFailure

    End Function

    Function onRegisterSuccess(callbackIndex As Integer, callbackObject As Integer, statusText As String, statusCode As Integer) As Integer Implements PortSIP.SIPCallbackEvents.onRegisterSuccess

    End Function

    Function onRemoteHold(callbackIndex As Integer, callbackObject As Integer, sessionId As Integer) As Integer Implements PortSIP.SIPCallbackEvents.onRemoteHold

    End Function

    Function onRemoteUnHold(callbackIndex As Integer, callbackObject As Integer, sessionId As Integer, audioCodecNames As String, videoCodecNames As String, existsAudio As Boolean, existsVideo As Boolean) As Integer Implements PortSIP.SIPCallbackEvents.onRemoteUnHold

    End Function

    Function onSendingRtpPacket(callbackObject As IntPtr, sessionId As Integer, isAudio As Boolean, RTPPacket() As Byte, packetSize As Integer) As Integer Implements PortSIP.SIPCallbackEvents.onSendingRtpPacket

    End Function

    Function onSendingSignaling(callbackIndex As Integer, callbackObject As Integer, sessionId As Integer, signaling As System.Text.StringBuilder) As Integer Implements PortSIP.SIPCallbackEvents.onSendingSignaling

    End Function

    Function onSendMessageFailure(callbackIndex As Integer, callbackObject As Integer, sessionId As Integer, messageId As Integer, reason As String, code As Integer) As Integer Implements PortSIP.SIPCallbackEvents.onSendMessageFailure

    End Function

    Function onSendMessageSuccess(callbackIndex As Integer, callbackObject As Integer, sessionId As Integer, messageId As Integer) As Integer Implements PortSIP.SIPCallbackEvents.onSendMessageSuccess

    End Function

    Function onSendOutOfDialogMessageFailure(callbackIndex As Integer, callbackObject As Integer, messageId As Integer, fromDisplayName As String, from As String, toDisplayName As String, [to] As String, reason As String, code As Integer) As Integer Implements PortSIP.SIPCallbackEvents.onSendOutOfDialogMessageFailure

    End Function

    Function onSendOutOfDialogMessageSuccess(callbackIndex As Integer, callbackObject As Integer, messageId As Integer, fromDisplayName As String, from As String, toDisplayName As String, [to] As String) As Integer Implements PortSIP.SIPCallbackEvents.onSendOutOfDialogMessageSuccess

    End Function

    Function onTransferRinging(callbackIndex As Integer, callbackObject As Integer, sessionId As Integer) As Integer Implements PortSIP.SIPCallbackEvents.onTransferRinging

    End Function

    Function onTransferTrying(callbackIndex As Integer, callbackObject As Integer, sessionId As Integer) As Integer Implements PortSIP.SIPCallbackEvents.onTransferTrying

    End Function

    Function onVideoRawCallback(callbackObject As IntPtr, sessionId As Integer, callbackType As Integer, width As Integer, height As Integer, data() As Byte, dataLength As Integer) As Integer Implements PortSIP.SIPCallbackEvents.onVideoRawCallback

    End Function

    Function onWaitingFaxMessage(callbackIndex As Integer, callbackObject As Integer, messageAccount As String, urgentNewMessageCount As Integer, urgentOldMessageCount As Integer, newMessageCount As Integer, oldMessageCount As Integer) As Integer Implements PortSIP.SIPCallbackEvents.onWaitingFaxMessage

    End Function

    Function onWaitingVoiceMessage(callbackIndex As Integer, callbackObject As Integer, messageAccount As String, urgentNewMessageCount As Integer, urgentOldMessageCount As Integer, newMessageCount As Integer, oldMessageCount As Integer) As Integer Implements PortSIP.SIPCallbackEvents.onWaitingVoiceMessage

    End Function

    ''' <summary>
    ''' Like the other callbacks, this video decoder notification is accepted and ignored, returning
    ''' 0.
    ''' </summary>
    Public Function onVideoDecoderCallback(callbackObject As System.IntPtr, sessionId As Integer, width As Integer, height As Integer, framerate As Integer, bitrate As Integer) As Integer Implements PortSIP.SIPCallbackEvents.onVideoDecoderCallback

    End Function
End Class
