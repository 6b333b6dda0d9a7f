''' <summary>Files the library ships for the plug-ins, e.g. "ContactCache", the empty call-history database.</summary>
Public Module Resources
    Public Function GetFile(sName As String) As Byte()
        Return CType(My.Resources.ResourceManager.GetObject(sName), Byte())
    End Function
End Module
