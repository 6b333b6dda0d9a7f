' Trims null-terminated text and appends timestamped diagnostic lines to a log in the temp folder.
' DiagnosticsOutput tab-joins up to four fields, skipping empty ones, writes them under a shared
' lock, then deletes the log once it passes ten million bytes.
Imports System.IO
Imports System.Security.Principal

Module modNetDialer
	Dim mrDebug As Object = New Object()

	Public Sub DealError(sError As String)
	End Sub


	'-----------------------------------------------------------------------------------------------
    Public Function ZTrim(sText As String) As String
	  On Error GoTo L0
	  GoTo L1
L0:
	  Call DealError(Err.Description & "  @  Common.ZTrim")
	  Resume Next
L1:
	  ' Appending Chr(0) guarantees a match, so text without a null stays whole; for "ab" & Chr(0)
	  ' & "x", InStr gives 3, which keeps "ab".
	  ZTrim = Trim$(Left$(sText, InStr(sText & Chr(0), Chr(0)) - 1))
	End Function

	Friend Sub DiagnosticsOutput(sText1 As String, Optional sText2 As String = "", Optional sText3 As String = "", Optional sText4 As String = "")
        On Error Resume Next
        Dim sw As StreamWriter = Nothing
		Static sFileName As String = My.Computer.FileSystem.SpecialDirectories.Temp & "\ucdiag.log"
		Static rUserIdentity As WindowsIdentity = WindowsIdentity.GetCurrent()

        ' Serializes concurrent callers so their lines don't interleave or collide when opening
        ' the file.
        SyncLock mrDebug
            If Len(sText2) > 0 Then
                sText1 = sText1 & vbTab & sText2
            End If
            If Len(sText3) > 0 Then
                sText1 = sText1 & vbTab & sText3
            End If
            If Len(sText4) > 0 Then
                sText1 = sText1 & vbTab & sText4
            End If
            If sw Is Nothing Then
                sw = New StreamWriter(sFileName, True)
                If sw Is Nothing Then
                    sFileName = My.Computer.FileSystem.SpecialDirectories.Temp & "\ucdiag.log"
                    sw = New StreamWriter(sFileName, True)
                End If
            End If
            If sw Is Nothing Then Exit Sub
            Call sw.WriteLine(Now & "  " & sText1)
            Call sw.Close()
        End SyncLock

		If File.Exists(sFileName) Then
			' Runs outside the lock; a later call recreates the file in append mode.
			If FileLen(sFileName) > 10000000 Then Kill(sFileName)
		End If
	End Sub
End Module
