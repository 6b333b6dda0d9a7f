Public Module UCDatabase
    ''' <summary>The packet written as sText (its OuterXml); an invalid packet when the text is not XML.</summary>
    Public Function StringToPacket(ByVal sText As String) As dbPacket
        Dim xDoc As New XmlDocument
        Try
            xDoc.LoadXml(sText)
        Catch ex As XmlException
            Return New dbPacket(CType(Nothing, XmlElement))
        End Try
        Return New dbPacket(xDoc.DocumentElement)
    End Function
End Module
