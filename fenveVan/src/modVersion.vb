''' <summary>
''' Builds dotted version strings from the constants, so GetVersion returns "2.6.12" and
''' GetVersionFull returns "2.6.12.17141".
''' </summary>
Public Module modVersion
	Public Const Major As String = "2.6"
	Public Const Minor As Integer = 12
	Public Const Revision As Integer = 17141

	Public Function GetVersion() As String
		return Major & "." & Minor
	End Function

	Public Function GetVersionFull() As String
		return Major & "." & Minor & "." & Revision
	End Function
End Module
