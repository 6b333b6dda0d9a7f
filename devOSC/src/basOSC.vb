' Holds shared module state and a helper that routes text through an optional translator.
Imports UCClient

Module basOSC

    Public TempVars As New dbPacket

    Public Translation As UCClient.Translation = Nothing
    Public Branding As UCClient.Interfaces.IBranding = Nothing

    Friend Function QT(sText As String, Optional bAccelerator As Boolean = False, Optional sP1 As String = "", Optional sP2 As String = "") As String
        ' Without a translator, text returns unchanged and the other arguments are ignored.
        If Translation Is Nothing Then
            Return sText
        End If
        Return Translation.Translate(sText, bAccelerator, sP1, sP2)
    End Function

End Module
