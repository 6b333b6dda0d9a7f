''' <summary>
''' The user's session: the policies the user holds, the licensed resources granted to the session,
''' and the session's entity tables (dbSet).
''' </summary>
Public Class dbSession

    Private ReadOnly m_Policies As dbPacket
    Private ReadOnly m_Tables As New dbPacket("Session")

    ''' <summary>Policies: a packet of policy=value; a policy it sets false is not held.</summary>
    Public Sub New(Optional ByVal Policies As dbPacket = Nothing)
        m_Policies = If(Policies, New dbPacket("Policies"))
    End Sub

    Public Function HasPolicy(ByVal sPolicy As String) As Boolean
        Return Not Common.IsFalse(m_Policies.Value(sPolicy, "1"))
    End Function

    ''' <summary>
    ''' Licensed resources (e.g. "SOFTPHONE") are granted by the licence service; this program has
    ''' none here, so a request is refused.
    ''' </summary>
    Public Function RequestResource(ByVal sResource As String) As dbResult
        Return New dbResult("FAILURE", "NOPERMISSION", "No licence for " & sResource)
    End Function

    ''' <summary>Sets Values on the entities of sTable that match every value of Filter; adds one when none matches.</summary>
    Public Function dbSet(ByVal sTable As String, ByVal Filter As dbPacket, ByVal Values As dbPacket) As dbResult
        Dim xTable As dbPacket = m_Tables.SubPacket(sTable, True)
        Dim xMatches As New List(Of dbPacket)
        For Each xEntity As dbPacket In xTable
            Dim bMatch As Boolean = True
            For Each xField As dbPacket In Filter
                If CStr(xEntity.Value(xField.XmlElement.Name)) <> xField.InnerText Then bMatch = False
            Next
            If bMatch Then xMatches.Add(xEntity)
        Next
        If xMatches.Count = 0 Then
            Dim xNew As dbPacket = xTable.Append(New dbPacket("Entity"))
            For Each xField As dbPacket In Filter
                xNew.Value(xField.XmlElement.Name) = xField.InnerText
            Next
            xMatches.Add(xNew)
        End If
        Dim xResult As New dbResult("SUCCESS")
        For Each xEntity As dbPacket In xMatches
            For Each xField As dbPacket In Values
                xEntity.Value(xField.XmlElement.Name) = xField.InnerText
            Next
            xResult.SubPacket("Entities", True).Append(xEntity)
        Next
        Return xResult
    End Function

End Class
