Imports System.IO
Imports System.Windows.Forms

''' <summary>Helpers shared by the client, the programs and the device plug-ins.</summary>
Public Module Common
    Private mrDebug As Object = New Object()

    ''' <summary>The name the programs show for themselves (set by the program at start).</summary>
    Public gAppDisplayName As String = ""
    ''' <summary>The user's settings, and the settings as the program uses them (user over defaults).</summary>
    Public xUserSettings As dbPacket = New dbPacket("Settings")
    Public xCombinedSettings As dbPacket = New dbPacket("Settings")

    ''' <summary>Reports an error: written to the diagnostics log.</summary>
    Public Sub DealError(ByVal sError As String)
        Debug.Print(sError)
        DiagnosticsOutput("Error", sError)
    End Sub

    ''' <summary>Appends a line (tab-separated non-empty parts) to ucdiag.log in the temp folder.</summary>
    Public Sub DiagnosticsOutput(ByVal sText1 As String, Optional ByVal sText2 As String = "", Optional ByVal sText3 As String = "", Optional ByVal sText4 As String = "")
        On Error Resume Next
        Dim sFileName As String = Path.Combine(Path.GetTempPath(), "ucdiag.log")
        If Len(sText2) > 0 Then sText1 = sText1 & vbTab & sText2
        If Len(sText3) > 0 Then sText1 = sText1 & vbTab & sText3
        If Len(sText4) > 0 Then sText1 = sText1 & vbTab & sText4
        SyncLock mrDebug
            Using sw As New StreamWriter(sFileName, True)
                sw.WriteLine(Now & "  " & sText1)
            End Using
            ' Past 10,000,000 bytes the log is deleted and the next call starts a new file.
            If FileLen(sFileName) > 10000000 Then Kill(sFileName)
        End SyncLock
    End Sub

    Public Function IsTrue(ByVal v As Object) As Boolean
        If v Is Nothing OrElse IsDBNull(v) Then Return False
        If TypeOf v Is Boolean Then Return CBool(v)
        Dim s As String = UCase(Trim(CStr(v)))
        If IsNumeric(s) Then Return Val(s) <> 0
        Return s = "TRUE" OrElse s = "YES" OrElse s = "Y" OrElse s = "ON"
    End Function

    Public Function IsFalse(ByVal v As Object) As Boolean
        If v Is Nothing OrElse IsDBNull(v) Then Return False
        If TypeOf v Is Boolean Then Return Not CBool(v)
        Dim s As String = UCase(Trim(CStr(v)))
        If IsNumeric(s) Then Return Val(s) = 0
        Return s = "FALSE" OrElse s = "NO" OrElse s = "N" OrElse s = "OFF"
    End Function

    ''' <summary>True when a file or folder of that name exists.</summary>
    Public Function Exist(ByVal sPath As String) As Boolean
        If Len(sPath) = 0 Then Return False
        Return File.Exists(sPath) OrElse Directory.Exists(sPath)
    End Function

    Public Function GetGuid(Optional ByVal bBraces As Boolean = False) As String
        Return UCase(Guid.NewGuid().ToString(If(bBraces, "B", "D")))
    End Function

    ''' <summary>A one-way hash of the text (SHA-256, hex).</summary>
    Public Function EncodeHash(ByVal sText As String) As String
        Using h As System.Security.Cryptography.SHA256 = System.Security.Cryptography.SHA256.Create()
            Return BitConverter.ToString(h.ComputeHash(System.Text.Encoding.UTF8.GetBytes(sText & ""))).Replace("-", "")
        End Using
    End Function

    ''' <summary>Reversible encoding for stored passwords: UTF-8 bytes mixed with their position, in Base64.</summary>
    Public Function EncodeText(ByVal sText As String) As String
        If Len(sText) = 0 Then Return ""
        Dim b() As Byte = System.Text.Encoding.UTF8.GetBytes(sText)
        For i As Integer = 0 To b.Length - 1
            b(i) = b(i) Xor CByte((i * 29 + 101) And 255)
        Next
        Return Convert.ToBase64String(b)
    End Function

    ''' <summary>Reverses EncodeText; text that EncodeText did not make comes back as it is.</summary>
    Public Function DecodeText(ByVal sText As String) As String
        If Len(sText) = 0 Then Return ""
        Dim b() As Byte
        Try
            b = Convert.FromBase64String(sText)
        Catch ex As FormatException
            Return sText
        End Try
        For i As Integer = 0 To b.Length - 1
            b(i) = b(i) Xor CByte((i * 29 + 101) And 255)
        Next
        Return System.Text.Encoding.UTF8.GetString(b)
    End Function

    ''' <summary>Proper case: every word capitalised, or with bEachWord False only the first letter.</summary>
    Public Function Proper(ByVal sText As String, Optional ByVal bEachWord As Boolean = True) As String
        If Len(sText) = 0 Then Return ""
        If bEachWord Then Return StrConv(sText, VbStrConv.ProperCase)
        Return UCase(Left(sText, 1)) & Mid(sText, 2)
    End Function

    ''' <summary>Selects the item of a combo whose Id is sId; none (-1) when no item has it.</summary>
    Public Sub SetComboId(ByVal cmb As Object, ByVal sId As String)
        For i As Integer = 0 To cmb.Items.Count - 1
            Dim o As Object = cmb.Items(i), sItemId As String = Nothing
            Try : sItemId = CStr(o.Id) : Catch : End Try
            If sItemId IsNot Nothing AndAlso sItemId = sId Then
                cmb.SelectedIndex = i
                Exit Sub
            End If
        Next
        cmb.SelectedIndex = -1
    End Sub

    ''' <summary>Selects the item of a combo shown as sText (ignoring case); none (-1) when no item is.</summary>
    Public Sub SetComboText(ByVal cmb As Object, ByVal sText As String)
        For i As Integer = 0 To cmb.Items.Count - 1
            If String.Compare(cmb.Items(i).ToString(), sText, True) = 0 Then
                cmb.SelectedIndex = i
                Exit Sub
            End If
        Next
        cmb.SelectedIndex = -1
    End Sub

    ''' <summary>The words (letters and digits) of the text, one space (or with bComma a comma) between them.</summary>
    Public Function WordsOnly(ByVal sText As String, Optional ByVal bComma As Boolean = False) As String
        Dim sb As New System.Text.StringBuilder
        Dim sSep As String = If(bComma, ",", " ")
        For Each c As Char In sText & ""
            If Char.IsLetterOrDigit(c) Then
                sb.Append(c)
            ElseIf sb.Length > 0 AndAlso sb(sb.Length - 1) <> sSep Then
                sb.Append(sSep)
            End If
        Next
        Return sb.ToString().TrimEnd(sSep)
    End Function

    ''' <summary>The text up to its first null character, trimmed.</summary>
    Public Function ZTrim(ByVal sText As String) As String
        Return Trim$(Left$(sText, InStr(sText & Chr(0), Chr(0)) - 1))
    End Function

    ''' <summary>
    ''' The digits, * and # of a number. With AllowSpace, single spaces and the separators . ( ) + ;
    ''' are kept where a digit follows.
    ''' </summary>
    Public Function DigitsOnly(ByVal Txt As String, Optional ByVal AllowSpace As Boolean = False) As String
        Dim Ret As String = ""
        Do While Len(Txt)
            If InStr("0123456789*#", Left$(Txt, 1)) Then
                Ret = Ret & Left$(Txt, 1)
            End If
            If AllowSpace And InStr(".()+;", Left$(Txt, 1)) _
                And InStr("0123456789", Left(Trim(Mid(Txt, 2, 10)) & "x", 1)) > 0 Then
                Ret = Ret & Left$(Txt, 1)
            End If
            If AllowSpace And Left$(Txt, 1) = " " _
            And Not Right(" " & Ret, 1) = " " Then
                Ret = Ret & " "
            End If
            Txt = Mid$(Txt, 2)
        Loop
        Return Ret
    End Function
End Module
