''' <summary>What the telephone system (equipment) tells about the site, for the device plug-ins.</summary>
Public Module Equipment
    Public Domain As String = ""
    Public IP As String = ""
    Public LocationId As String = ""
    Public PublicIP As String = ""
    Public TrunkAccess As String = ""
End Module
