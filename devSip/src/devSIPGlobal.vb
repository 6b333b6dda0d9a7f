' Holds program-wide state: the install path, license flag, translator, user agent, user record
' and an in-memory SIP message log; QT routes text through the translator when one is set, and
' AddSipLog appends timestamped entries.
Option Strict Off
Option Explicit On
Module devSIPGlobal
	''' <summary>
	''' The trailing backslash lets callers append a file name directly.
	''' </summary>
	Public gCurrPath As String = My.Application.Info.DirectoryPath & "\"
	Friend gLicense As Boolean = False
	Friend gTranslate As UCClient.Translation = Nothing
	Friend gUserAgent As String = ""
	
	Friend gSipLog As String
	Friend gAdUser As New UCClient.dbPacket
	Friend m_Translate As UCClient.Translation = Nothing
	Friend Function QT(ByVal sText As String, Optional ByVal bAccelerator As Boolean = False, Optional ByVal sP1 As String = "", Optional ByVal sP2 As String = "") As String
		On Error GoTo errHandler
		If gTranslate Is Nothing Then
			' With no translator, only "<1>" and "<2>" are filled, the "Location:" and "TimeZone:"
			' context prefixes are removed, and bAccelerator is ignored.
			QT = Replace(Replace(Replace(Replace(sText, "<1>", sP1), "<2>", sP2), "Location:", ""), "TimeZone:", "")
		Else
			QT = gTranslate.Translate(sText, bAccelerator, sP1, sP2)
		End If
		Exit Function
errHandler: 
		DealError(Err.Description & "  @  basDevice.QT")
		' If Translate fails, execution resumes after it, so QT returns Nothing.
		Resume Next
	End Function
	
	
	Public Sub AddSipLog(ByVal sDirection As String, ByVal sText As String)
		On Error GoTo errHandler
		
		' Past 10000 characters the whole log is discarded rather than trimmed, so its size stays
		' bounded.
		If Len(gSipLog) > 10000 Then gSipLog = ""
		gSipLog = gSipLog & Now() & vbTab & sDirection & " (" & Now() & ")" & vbCrLf & sText & vbCrLf
		Exit Sub
errHandler: 
		DealError(Err.Description & "  @  basDevice.AddSipLog")
		Resume Next
	End Sub
End Module
