Imports Microsoft.Lync.Model

''' <summary>Shows the phone's state as the user's presence in the Lync client.</summary>
Module modLync

    ''' <summary>
    ''' sHook "OFFHOOK" publishes Busy, else sDnd "ON" publishes DoNotDisturb, else Free. The last two
    ''' arguments are passed as Nothing by every caller and are not used.
    ''' </summary>
    Public Sub SetLyncState(sHook As String, sDnd As String, sState3 As String, sState4 As String)
        On Error GoTo ehError

        Dim iAvailability As ContactAvailability = ContactAvailability.Free
        If sHook = "OFFHOOK" Then
            iAvailability = ContactAvailability.Busy
        ElseIf sDnd = "ON" Then
            iAvailability = ContactAvailability.DoNotDisturb
        End If

        Dim xInfo As New Dictionary(Of PublishableContactInformationType, Object)
        xInfo.Add(PublishableContactInformationType.Availability, iAvailability)
        LyncClient.GetClient().Self.BeginPublishContactInformation(xInfo, Nothing, Nothing)
        Exit Sub

ehError:
        DealError(Err.Description & "  @  modLync.SetLyncState")
    End Sub

End Module
