''' <summary>Shows the phone's state on the USB busy lamp (BusyLightDriver).</summary>
Module modBusyLight

    Private m_Light As BusyLightDriver.BusyLight = Nothing

    ''' <summary>
    ''' sHook "OFFHOOK" is red, else sDnd "ON" magenta, else sVM "ON" (voicemail waiting) blinks blue,
    ''' else green. The lamp is looked for again while it is not connected. The second and third
    ''' arguments are passed as Nothing by every caller and are not used.
    ''' </summary>
    Public Sub SetBusyLight(sHook As String, sState2 As String, sState3 As String, sDnd As String, sVM As String)
        On Error GoTo ehError

        If m_Light Is Nothing Then m_Light = New BusyLightDriver.BusyLight
        If Not m_Light.IsConnected() Then m_Light.Connect()

        If sHook = "OFFHOOK" Then
            m_Light.SetColor(Color.Red)
        ElseIf sDnd = "ON" Then
            m_Light.SetColor(Color.Magenta)
        ElseIf sVM = "ON" Then
            m_Light.Pulse(500, Color.Blue, Nothing)
        Else
            m_Light.SetColor(Color.Lime)
        End If
        Exit Sub

ehError:
        DealError(Err.Description & "  @  modBusyLight.SetBusyLight")
    End Sub

End Module
