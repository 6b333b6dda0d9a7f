' Wraps a dbPacket as a connection record and reads its fields through the inherited Value lookup.
' It upper-cases State, maps the one-letter Direction code to a word, and counts the seconds since
' Start.
Imports UCClient

Public Class Connection
    Inherits dbPacket
    Public Sub New()

    End Sub
    Public Sub New(ByVal Packet As dbPacket)
        ' Initialises the base from the XML element that the given packet returns.
        MyBase.New(Packet.XmlElement(""))
    End Sub
#Region "Properties"
    Public ReadOnly Property State As String
        Get
            Return UCase(Value("State"))
        End Get
    End Property
    Public ReadOnly Property Direction As String
        Get
            ' The code is upper-cased first, so "o" and "O" both give Outbound, and any unlisted
            ' code gives Unknown.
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
#End Region
#Region "Derived Methods"
    Public ReadOnly Property DurationTotal As Integer
        Get
            ' Counts whole seconds from Start to the current time, with Now passed as Value's
            ' second argument. A Start 90 seconds ago gives 90, and a future Start gives a
            ' negative count.
            Return CInt(DateDiff(DateInterval.Second, CDate(Value("Start", Now)), Now))
        End Get
    End Property
#End Region
#Region "Type Utilities"
    Private Function ToObject() As Object
        Return Nothing
    End Function
    Private Function ToString() As String
        Return ""
    End Function
    Private Function ToDate() As Date
        Return Nothing
    End Function
    Private Function ToDouble() As Double
        Return Nothing
    End Function
    Private Function ToInteger() As Integer
        Return Nothing
    End Function
#End Region
End Class
