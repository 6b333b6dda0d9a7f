''' <summary>A packet of values to save ("Values").</summary>
Public Class dbValues
    Inherits dbPacket

    Public Sub New()
        MyBase.New("Values")
    End Sub

    Public Sub New(ByVal x As XmlElement)
        MyBase.New(x)
    End Sub

    Public Shared Widening Operator CType(ByVal x As XmlElement) As dbValues
        Return New dbValues(x)
    End Operator
End Class

''' <summary>A search filter ("Filter"): named values to match.</summary>
Public Class dbFilter
    Inherits dbPacket

    Public Sub New()
        MyBase.New("Filter")
    End Sub

    ''' <summary>Over the given packet's element (not a copy); an invalid packet gives an empty, invalid filter.</summary>
    Public Sub New(ByVal Packet As dbPacket)
        MyBase.New(If(Packet Is Nothing, Nothing, Packet.XmlElement("")))
    End Sub

    Public Sub New(ByVal sName As String, ByVal vValue As Object)
        MyBase.New("Filter")
        Value(sName) = vValue
    End Sub
End Class
