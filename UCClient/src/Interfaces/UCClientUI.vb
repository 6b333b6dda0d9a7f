' Declared here, not in UCClientUI, because UCClient.Interfaces.IDevice inherits them.
Namespace Global.UCClientUI

    ''' <summary>Lists entities of a type (contacts, messages) and deletes them.</summary>
    Public Interface IList
        Function Search(sType As String, Filter As UCClient.dbPacket) As UCClient.dbResult
        Function Delete(sType As String, sEntityId As String) As UCClient.dbResult
    End Interface

    ''' <summary>Saves an entity of a type.</summary>
    Public Interface IEdit
        Function Save(sType As String, sEntityId As String, xValues As UCClient.dbPacket) As UCClient.dbResult
    End Interface

End Namespace
