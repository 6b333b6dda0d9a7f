Public Module modVersion
    Public Const Major As String = "2.5"
    Public Const Minor As Integer = 37
    Public Const Revision As Integer = 16302

    ' ------------------------------------------------------------------
    ' When adding a new function, raise MINOR (middle number)
    '
    Public Function GetVersion() As String
        Return Major + "." + CStr(Minor) + "." + CStr(Revision)
    End Function
End Module
