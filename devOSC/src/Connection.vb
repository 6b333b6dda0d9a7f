' Wraps a dbPacket's XML as a connection record and exposes its fields in normalized forms.
Imports UCClient

Public Class Connection
    Inherits dbPacket

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal Packet As dbPacket)
        MyBase.New(Packet.XmlElement)
    End Sub

    ''' <summary>
    ''' Upper-cased, so callers can compare without regard to case.
    ''' </summary>
    Public ReadOnly Property State() As String
        Get
            Return UCase(Value("State"))
        End Get
    End Property

    ''' <summary>
    ''' Maps the one-letter code in any case, for example "o" to Outbound. Any other value gives
    ''' Unknown.
    ''' </summary>
    Public ReadOnly Property Direction() As String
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

    Public ReadOnly Property DurationTotal() As Integer
        Get
            ' Seconds from Start to now. A missing Start falls back to Now, which gives 0.
            Return DateDiff(DateInterval.Second, Value("Start", Now), Now)
        End Get
    End Property

    Private Function ToObject() As Object

    End Function

    Private Function ToString() As String
        Return ""
    End Function
    Private Function ToDate() As Date

    End Function

    Private Function ToDouble() As Double

    End Function

    Private Function ToInteger() As Integer

    End Function
End Class
