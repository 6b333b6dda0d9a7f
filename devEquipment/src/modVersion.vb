''' <summary>
''' Joins the three constants into a dotted version string, for example 2.5.37.16302.
''' </summary>
Public Module modVersion
    Public Const Major = "2.5"
    Public Const Minor = 37
    Public Const Revision = 16302 'YYDDD
    Public Function GetVersion() As String
        Return Major & "." & Minor & "." & Revision
    End Function
End Module
