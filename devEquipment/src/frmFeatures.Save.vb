' Saves the settings dialog back to the server as XSI REST calls, and handles Cancel. OK_Click
' walks the tabs in order and sends only those whose Tag equals "x", building each request body as
' an XML string from the controls. Every call receives the same sErrors string. Once all tabs and
' the optional password change are done, any collected text is posted once through
' m_Device.PostEventError and the form closes. Cancel_Click sends nothing.
Imports System.Security

Partial Friend Class frmFeatures
    Inherits System.Windows.Forms.Form

    Private Sub OK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' The GoTo skips over the handler block. On an error, Resume Next continues with the
        ' statement after the failing one, so one failed request does not stop the tabs after it
        ' from being saved.
        On Error GoTo SaveError
        GoTo SaveStart
SaveError:
        ' The method name is appended so the reported message shows where the error came from.
        DealError(Err.Description & "  @  frmFeatures.OK_Click")
        Resume Next
SaveStart:
        Dim sErrors As String = ""
        ' DialogResult is set to OK before any request is sent, so the caller sees OK even when
        ' some requests end up adding error text.
        DialogResult = Windows.Forms.DialogResult.OK
        ' When the tab control is disabled, every save step is skipped and the form just closes
        ' with OK.
        If Tabs.Enabled Then
            If TabPage1.Tag = "x" Then
                ' Each section first switches to its own tab and runs DoEvents. This lets the form
                ' repaint the visible page before the blocking requests for that section start.
                Tabs.SelectedIndex = 0
                System.Windows.Forms.Application.DoEvents()
                ' LCase turns Boolean.ToString's "True"/"False" into the lowercase "true"/"false"
                ' that the XML expects. An empty number box sends xs:nil='true' with empty
                ' content, for example an empty txtForwardAll gives <forwardToPhoneNumber
                ' xs:nil='true' ...></forwardToPhoneNumber>. User text is escaped with
                ' SecurityElement.Escape so characters such as & or < cannot break the XML.
                XsiRequest("PUT", "services/CallForwardingAlways", "<?xml version='1.0' encoding='UTF-8'?><CallForwardingAlways xmlns='http://schema.broadsoft.com/xsi'><active>" & LCase(chkForwardAll.Checked.ToString) & "</active><forwardToPhoneNumber xs:nil='" & LCase((Len(txtForwardAll.Text) = 0).ToString) & "' xmlns:xs='http://www.w3.org/2001/XMLSchema-instance'>" & SecurityElement.Escape(txtForwardAll.Text) & "</forwardToPhoneNumber></CallForwardingAlways>", sErrors)
                XsiRequest("PUT", "services/CallForwardingBusy", "<?xml version='1.0' encoding='UTF-8'?><CallForwardingBusy xmlns='http://schema.broadsoft.com/xsi'><active>" & LCase(chkForwardBusy.Checked.ToString) & "</active><forwardToPhoneNumber  xs:nil='" & LCase((Len(txtForwardBusy.Text) = 0).ToString) & "' xmlns:xs='http://www.w3.org/2001/XMLSchema-instance'>" & SecurityElement.Escape(txtForwardBusy.Text) & "</forwardToPhoneNumber></CallForwardingBusy>", sErrors)
                ' No-answer forwarding is the only forwarding type that also sends a ring count,
                ' taken escaped from txtForwardNoAnsRings as typed.
                XsiRequest("PUT", "services/CallForwardingNoAnswer", "<?xml version='1.0' encoding='UTF-8'?><CallForwardingNoAnswer xmlns='http://schema.broadsoft.com/xsi'><active>" & LCase(chkForwardNoAns.Checked.ToString) & "</active><forwardToPhoneNumber xs:nil='" & LCase((Len(txtForwardNoAns.Text) = 0).ToString) & "' xmlns:xs='http://www.w3.org/2001/XMLSchema-instance'>" & SecurityElement.Escape(txtForwardNoAns.Text) & "</forwardToPhoneNumber><numberOfRings>" & SecurityElement.Escape(txtForwardNoAnsRings.Text) & "</numberOfRings></CallForwardingNoAnswer>", sErrors)
                XsiRequest("PUT", "services/CallForwardingNotReachable", "<?xml version='1.0' encoding='UTF-8'?><CallForwardingNotReachable xmlns='http://schema.broadsoft.com/xsi'><active>" & LCase(chkForwardUnavail.Checked.ToString) & "</active><forwardToPhoneNumber xs:nil='" & LCase((Len(txtForwardUnavail.Text) = 0).ToString) & "' xmlns:xs='http://www.w3.org/2001/XMLSchema-instance'>" & SecurityElement.Escape(txtForwardUnavail.Text) & "</forwardToPhoneNumber></CallForwardingNotReachable>", sErrors)
            End If
            If TabPage2.Tag = "x" Then
                Tabs.SelectedIndex = 1
                System.Windows.Forms.Application.DoEvents()
                ' The BroadWorks Anywhere service flag is saved first, then deleted locations,
                ' then each grid row.
                XsiRequest("PUT", "services/BroadWorksAnywhere", "<?xml version='1.0' encoding='UTF-8'?><BroadWorksAnywhere xmlns='http://schema.broadsoft.com/xsi'><alertAllLocationsForClickToDialCalls>" & LCase(chkAnywhereAll.Checked.ToString) & "</alertAllLocationsForClickToDialCalls></BroadWorksAnywhere>", sErrors)
                Dim sXml As String
                ' m_DelLoc is a comma-separated list of location numbers to remove. Empty pieces
                ' are skipped, so "123,,456" sends DELETE for 123 and 456 only, and an empty list
                ' sends none. Deletes run before the grid rows, so a number that was removed and
                ' added again is deleted first and then re-created by the POST below.
                For Each ds As String In m_DelLoc.Split(",")
                    If Len(ds) Then XsiRequest("DELETE", "services/BroadWorksAnywhere/location/" & ds, "", sErrors)
                Next
                For Each dr As DataGridViewRow In grdAnywhere.Rows
                    ' The columns map to fields as follows: 0 is the number, 1 active, 4 call
                    ' control, 2 diversion inhibitor, 3 answer confirmation. Comparing a cell with
                    ' True gives False for an unchecked or empty cell.
                    sXml = "<?xml version='1.0' encoding='UTF-8'?><BroadWorksAnywhereLocation xmlns='http://schema.broadsoft.com/xsi'><phoneNumber>" & SecurityElement.Escape(dr.Cells(0).Value) & "</phoneNumber><active>" & LCase(dr.Cells(1).Value = True) & "</active><broadworksCallControl>" & LCase(dr.Cells(4).Value = True) & "</broadworksCallControl><useDiversionInhibitor>" & LCase(dr.Cells(2).Value = True) & "</useDiversionInhibitor><answerConfirmationRequired>" & LCase(dr.Cells(3).Value = True) & "</answerConfirmationRequired></BroadWorksAnywhereLocation>"
                    ' A row with a Tag already exists on the server. It is updated at the number
                    ' stored in the Tag's "phoneNumber" entry, not at the number now in the grid.
                    ' A row with no Tag and no number, such as a blank new row, sends nothing.
                    If Not dr.Tag Is Nothing Then
                        XsiRequest("PUT", "services/BroadWorksAnywhere/location/" & dr.Tag("phoneNumber"), sXml, sErrors)
                    ElseIf Len(dr.Cells(0).Value) > 0 Then
                        XsiRequest("POST", "services/BroadWorksAnywhere/location/" & dr.Cells(0).Value, sXml, sErrors)
                    End If
                    If Len(dr.Cells(0).Value) > 0 Then
                        ' The description goes in a separate PUT to the number now in column 0,
                        ' after the create or update above. An empty description is sent as ".".
                        If Len(dr.Cells(5).Value) = 0 Then
                            sXml = "<?xml version='1.0' encoding='UTF-8'?><BroadWorksAnywhereLocation xmlns='http://schema.broadsoft.com/xsi'><description xmlns:xs='http://www.w3.org/2001/XMLSchema-instance'>.</description></BroadWorksAnywhereLocation>"
                        Else
                            sXml = "<?xml version='1.0' encoding='UTF-8'?><BroadWorksAnywhereLocation xmlns='http://schema.broadsoft.com/xsi'><description xmlns:xs='http://www.w3.org/2001/XMLSchema-instance'>" & SecurityElement.Escape(dr.Cells(5).Value) & "</description></BroadWorksAnywhereLocation>"
                        End If
                        XsiRequest("PUT", "services/BroadWorksAnywhere/location/" & dr.Cells(0).Value, sXml, sErrors)
                    End If
                Next
            End If
            If TabPage3.Tag = "x" Then
                Tabs.SelectedIndex = 2
                System.Windows.Forms.Application.DoEvents()
                ' Remote office uses the same pattern: an active flag plus a number that is nil
                ' when the box is empty.
                XsiRequest("PUT", "services/RemoteOffice", "<?xml version='1.0' encoding='UTF-8'?><RemoteOffice xmlns='http://schema.broadsoft.com/xsi'><active>" & LCase(chkRemote.Checked.ToString) & "</active><remoteOfficeNumber xs:nil='" & LCase((Len(txtRemote.Text) = 0).ToString) & "' xmlns:xs='http://www.w3.org/2001/XMLSchema-instance'>" & SecurityElement.Escape(txtRemote.Text) & "</remoteOfficeNumber></RemoteOffice>", sErrors)
            End If
            If TabPage4.Tag = "x" Then
                Tabs.SelectedIndex = 3
                System.Windows.Forms.Application.DoEvents()
                ' This tab holds two independent toggles, so it sends two separate requests.
                XsiRequest("PUT", "services/DoNotDisturb", "<?xml version='1.0' encoding='UTF-8'?><DoNotDisturb xmlns='http://schema.broadsoft.com/xsi'><active>" & LCase(chkDnd.Checked.ToString) & "</active></DoNotDisturb>", sErrors)
                XsiRequest("PUT", "services/CallingLineIDDeliveryBlocking", "<?xml version='1.0' encoding='UTF-8'?><CallingLineIDDeliveryBlocking xmlns='http://schema.broadsoft.com/xsi'><active>" & LCase(chkHideTel.Checked.ToString) & "</active></CallingLineIDDeliveryBlocking>", sErrors)
            End If
            If TabPage5.Tag = "x" Then
                Tabs.SelectedIndex = 4
                System.Windows.Forms.Application.DoEvents()
                ' The CommPilot Express bodies carry no namespace on their root element. The first
                ' radio button chooses "Transfer To Voice Mail" and any other choice sends
                ' "Forward". The forwarding text is trimmed before escaping.
                XsiRequest("PUT", "services/commpilotexpress/availableinoffice", "<?xml version='1.0' encoding='UTF-8'?><availableInOffice><additionalPhoneNumberToRing xs:nil='" & LCase((Len(txtInAlso.Text) = 0).ToString) & "' xmlns:xs='http://www.w3.org/2001/XMLSchema-instance'>" & SecurityElement.Escape(Trim(txtInAlso.Text)) & "</additionalPhoneNumberToRing><busySetting><action>" & IIf(radInBusy1.Checked, "Transfer To Voice Mail", "Forward") & "</action><forwardingAddress xs:nil='" & LCase((Len(txtInBusyForward.Text) = 0).ToString) & "' xmlns:xs='http://www.w3.org/2001/XMLSchema-instance'>" & SecurityElement.Escape(Trim(txtInBusyForward.Text)) & "</forwardingAddress></busySetting><noAnswerSetting><action>" & IIf(radInNoans1.Checked, "Transfer To Voice Mail", "Forward") & "</action><forwardingAddress xs:nil='" & LCase((Len(txtInNoansForward.Text) = 0).ToString) & "' xmlns:xs='http://www.w3.org/2001/XMLSchema-instance'>" & SecurityElement.Escape(Trim(txtInNoansForward.Text)) & "</forwardingAddress></noAnswerSetting></availableInOffice>", sErrors)
            End If
            If TabPage6.Tag = "x" Then
                Tabs.SelectedIndex = 5
                System.Windows.Forms.Application.DoEvents()
                ' chkOutEmail.Checked is lowercased without ToString. The Boolean converts to
                ' "True"/"False" first, so the result is the same "true"/"false".
                XsiRequest("PUT", "services/commpilotexpress/availableoutofoffice", "<?xml version='1.0' encoding='UTF-8'?><availableOutOfOffice><incomingCalls><action>" & IIf(radOut1.Checked, "Transfer To Voice Mail", "Forward") & "</action><forwardingAddress xs:nil='" & LCase((Len(txtOutForward.Text) = 0).ToString) & "' xmlns:xs='http://www.w3.org/2001/XMLSchema-instance'>" & SecurityElement.Escape(Trim(txtOutForward.Text)) & "</forwardingAddress></incomingCalls><incomingCallNotify><sendEmail>" & LCase(chkOutEmail.Checked) & "</sendEmail><emailAddress xs:nil='" & LCase((Len(txtOutEmail.Text) = 0).ToString) & "' xmlns:xs='http://www.w3.org/2001/XMLSchema-instance'>" & SecurityElement.Escape(Trim(txtOutEmail.Text)) & "</emailAddress></incomingCallNotify></availableOutOfOffice>", sErrors)
            End If
            If TabPage7.Tag = "x" Then
                Tabs.SelectedIndex = 6
                System.Windows.Forms.Application.DoEvents()
                ' Send-to-voicemail-except-excluded is true when any of the three exclude boxes
                ' has text. For example, only txtBusyExclude2 = "100" gives a joined length of 3,
                ' so the value is true. All three empty gives false.
                XsiRequest("PUT", "services/commpilotexpress/busy", "<?xml version='1.0' encoding='UTF-8'?><busy><incomingCalls><sendCallsToVoiceMailExceptExcludedAddresses>" & LCase((Len(txtBusyExclude1.Text & txtBusyExclude2.Text & txtBusyExclude3.Text) > 0).ToString) & "</sendCallsToVoiceMailExceptExcludedAddresses><excludedAddress1 xs:nil='" & LCase((Len(txtBusyExclude1.Text) = 0).ToString) & "' xmlns:xs='http://www.w3.org/2001/XMLSchema-instance'>" & SecurityElement.Escape(Trim(txtBusyExclude1.Text)) & "</excludedAddress1><excludedAddress2 xs:nil='" & LCase((Len(txtBusyExclude2.Text) = 0).ToString) & "' xmlns:xs='http://www.w3.org/2001/XMLSchema-instance'>" & SecurityElement.Escape(Trim(txtBusyExclude2.Text)) & "</excludedAddress2><excludedAddress3 xs:nil='" & LCase((Len(txtBusyExclude3.Text) = 0).ToString) & "' xmlns:xs='http://www.w3.org/2001/XMLSchema-instance'>" & SecurityElement.Escape(Trim(txtBusyExclude3.Text)) & "</excludedAddress3><forwardToAddress xs:nil='" & LCase((Len(txtBusyForward.Text) = 0).ToString) & "' xmlns:xs='http://www.w3.org/2001/XMLSchema-instance'>" & SecurityElement.Escape(Trim(txtBusyForward.Text)) & "</forwardToAddress></incomingCalls></busy>", sErrors)
            End If
            If TabPage8.Tag = "x" Then
                Tabs.SelectedIndex = 7
                System.Windows.Forms.Application.DoEvents()
                ' Same structure as the busy profile, plus the greeting: radUnavail1 selects "No
                ' Answer", otherwise "Unavailable".
                XsiRequest("PUT", "services/commpilotexpress/unavailable", "<?xml version='1.0' encoding='UTF-8'?><unavailable><incomingCalls><sendCallsToVoiceMailExceptExcludedAddresses>" & LCase((Len(txtUnavailExclude1.Text & txtUnavailExclude2.Text & txtUnavailExclude3.Text) > 0).ToString) & "</sendCallsToVoiceMailExceptExcludedAddresses><excludedAddress1 xs:nil='" & LCase((Len(txtUnavailExclude1.Text) = 0).ToString) & "' xmlns:xs='http://www.w3.org/2001/XMLSchema-instance'>" & SecurityElement.Escape(Trim(txtUnavailExclude1.Text)) & "</excludedAddress1>" & "<excludedAddress2 xs:nil='" & LCase((Len(txtUnavailExclude2.Text) = 0).ToString) & "' xmlns:xs='http://www.w3.org/2001/XMLSchema-instance'>" & SecurityElement.Escape(Trim(txtUnavailExclude2.Text)) & "</excludedAddress2>" & "<excludedAddress3 xs:nil='" & LCase((Len(txtUnavailExclude3.Text) = 0).ToString) & "' xmlns:xs='http://www.w3.org/2001/XMLSchema-instance'>" & SecurityElement.Escape(Trim(txtUnavailExclude3.Text)) & "</excludedAddress3>" & "<forwardToAddress xs:nil='" & LCase((Len(txtUnavailForward.Text) = 0).ToString) & "' xmlns:xs='http://www.w3.org/2001/XMLSchema-instance'>" & SecurityElement.Escape(Trim(txtUnavailForward.Text)) & "</forwardToAddress></incomingCalls><voiceMailGreeting>" & IIf(radUnavail1.Checked, "No Answer", "Unavailable") & "</voiceMailGreeting></unavailable>", sErrors)
            End If
            ' A password change is attempted only when both the old and new boxes are filled. If
            ' either is empty, this step is skipped silently.
            If Len(txtOldPassword.Text) > 0 And Len(txtNewPassword.Text) > 0 Then
                ' The new password must equal the confirmation box exactly, before any trimming.
                ' On a mismatch no request is sent and the "Invalid password" text is added
                ' instead.
                If txtNewPassword.Text = txtNewPassword2.Text Then
                    ' Index 8 follows the eight feature tabs, so the password page is shown while
                    ' the request runs.
                    Tabs.SelectedIndex = 8
                    System.Windows.Forms.Application.DoEvents()
                    ' Snapshot of the error text. If sErrors is unchanged after the request, no error
                    ' was added, and only then is the success notice appended.
                    Dim sErrorsBefore As String = sErrors
                    ' Both passwords are trimmed and escaped before being sent.
                    XsiRequest("PUT", "profile/password/portal", "<?xml version='1.0' encoding='UTF-8'?><Portal xmlns='http://schema.broadsoft.com/xsi'><oldPassword>" & SecurityElement.Escape(Trim(txtOldPassword.Text)) & "</oldPassword><newPassword>" & SecurityElement.Escape(Trim(txtNewPassword.Text)) & "</newPassword></Portal>", sErrors)
                    If sErrors = sErrorsBefore Then sErrors &= IIf(Len(sErrors) > 0, vbCrLf, "") & QT("Password changed. Please enter the new password in the configuration to continue.", False, "", "")
                Else
                    ' New messages are joined to existing text with a CRLF only when sErrors
                    ' already has content, so the text never starts with a blank line.
                    sErrors &= IIf(Len(sErrors) > 0, vbCrLf, "") & QT("Invalid password", False, "", "")
                End If
            End If
        End If
        ' The success notice also travels through PostEventError, since it shares sErrors with
        ' real errors. When nothing was collected, nothing is posted.
        If Len(sErrors) > 0 Then m_Device.PostEventError(sErrors)
        Close()
    End Sub

    Private Sub Cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        On Error GoTo SaveError
        GoTo SaveStart
SaveError:
        DealError(Err.Description & "  @  frmFeatures.Cancel_Click")
        Resume Next
SaveStart:
        ' Sends no requests. Any edits stay only in the form's controls.
        DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

End Class
