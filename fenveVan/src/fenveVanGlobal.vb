''' <summary>What the plug-in's parts share: the host's translator, its AD user, the program folder.</summary>
Module fenveVanGlobal
    Public gCurrPath As String = My.Application.Info.DirectoryPath & "\"
    Friend m_Translate As UCClient.Translation = Nothing
    Friend gAdUser As New UCClient.dbPacket

    ''' <summary>Translates sText (filling "&lt;1&gt;" and "&lt;2&gt;"); with no translator, the "Location:" prefix goes.</summary>
    Friend Function QT(sText As String, Optional bAccelerator As Boolean = False, Optional sP1 As String = "", Optional sP2 As String = "") As String
        If m_Translate Is Nothing Then Return Replace(Replace(Replace(sText, "<1>", sP1), "<2>", sP2), "Location:", "")
        Return m_Translate.Translate(sText, bAccelerator, sP1, sP2)
    End Function
End Module
