''' <summary>
''' A call record (connection): a packet with State, Direction and Start values.
''' </summary>
Public Class Connection
    Inherits dbPacket

    Public Sub New()
        MyBase.New("Connection")
    End Sub

    ''' <summary>Over the given packet's element, so changes show in both.</summary>
    Public Sub New(ByVal Packet As dbPacket)
        MyBase.New(Packet.XmlElement(""))
    End Sub

    Public ReadOnly Property State As String
        Get
            Return UCase(Value("State"))
        End Get
    End Property

    ''' <summary>"Inbound", "Outbound" or "Internal" for the codes I, O and N (any case); else "Unknown".</summary>
    Public ReadOnly Property Direction As String
        Get
            Select Case UCase(Value("Direction").ToString)
                Case "I"
                    Return "Inbound"
                Case "O"
                    Return "Outbound"
                Case "N"
                    Return "Internal"
                Case Else
                    Return "Unknown"
            End Select
        End Get
    End Property

    ''' <summary>Whole seconds from Start to now (0 without a Start).</summary>
    Public ReadOnly Property DurationTotal As Integer
        Get
            Return CInt(DateDiff(DateInterval.Second, CDate(Value("Start", Now)), Now))
        End Get
    End Property
End Class
