''' <summary>
''' Builds dotted version strings from three constants; since Major already holds a dot, GetVersion
''' returns "2.6.12" and GetVersionFull appends the revision, giving "2.6.12.17141".
''' </summary>
Public Module modVersion

    Public Const Major                  As String = "2.6"
    Public Const Minor                  As Integer = 12
    Public Const Revision               As Integer = 17141

    Public Function GetVersion() As String
        GetVersion = Major & "." & Minor
    End Function

    Public Function GetVersionFull() As String
        GetVersionFull = Major & "." & Minor & "." & Revision
    End Function

End Module
