' Gathers helper functions for the telephony device: number cleaning, text translation, display
' names and command dispatch. ConnectionCommand unpacks a text command and hands it to the
' call-control methods. GetConnectionId and GetHeldConnectionId find a connection by its state
' through GetConnection. GetConnectionValue and SetConnectionValue read and write per-connection
' values under m_ConnectionsLock. Each method sends errors to Common.DealError with a label and
' then resumes at the next statement.
Partial Public Class Device

    ''' <summary>
    ''' Keeps digits, "*" and "#". With AllowSpace it also keeps separators and single spaces, so
    ''' "+31 (0)6 12" stays as it is, while without AllowSpace it becomes "310612".
    ''' </summary>
    Protected Function DigitsOnly(ByVal Txt As String, Optional ByVal AllowSpace As Boolean = False) As String
        On Error GoTo L0

        Dim Ret As String
        Ret = ""

        Do While Len(Txt)
            If InStr("0123456789*#", Left$(Txt, 1)) Then
                Ret = Ret & Left$(Txt, 1)
            End If

            ' A separator is kept only when the next non-blank character, looking up to ten ahead,
            ' is a digit. The appended "x" makes an empty remainder count as "not a digit", so a
            ' trailing "+" or ")" is dropped.
            If AllowSpace And InStr(".()+;", Left$(Txt, 1)) _
                And InStr("0123456789", Left(Trim(Mid(Txt, 2, 10)) & "x", 1)) > 0 Then
                ' international should start with "+"
                Ret = Ret & Left$(Txt, 1)
            End If

            ' None consecutive spaces are allowed
            ' Unittest: 0612341234 X
            '           +31 (0)6 123 41 234 OK
            ' Interlocutor number should start on first char
            ' Unittest: USERAME (0612341234) X
            '
            If AllowSpace And Left$(Txt, 1) = " " _
            And Not Right(" " & Ret, 1) = " " Then
                Ret = Ret & " "
            End If


            Txt = Mid$(Txt, 2)
        Loop

        Return Ret
        Exit Function
L0:
        Common.DealError(Err.Description & "  @  Device.DigitsOnly")
        Resume Next
    End Function

    ''' <summary>
    ''' When m_DevUc is set, the query goes entirely to it; otherwise FirstGetCalls answers it.
    ''' </summary>
    Public Function GetCalls(ByVal Filter As UCClient.dbPacket, ByVal iMaxRows As Integer, ByVal iPageNo As Integer) As UCClient.dbResult Implements UCClient.Interfaces.IDeviceTelephony.GetCalls
        On Error GoTo L0

        If m_DevUc IsNot Nothing Then
            Return m_DevUc.GetCalls(Filter, iMaxRows, iPageNo)
        End If

        Return FirstGetCalls(Filter, iMaxRows, iPageNo)
        Exit Function
L0:
        Common.DealError(Err.Description & "  @  GetCalls")
        Resume Next
    End Function

    Public Function GetConnectionId(sState As String) As String Implements UCClient.Interfaces.IDeviceTelephony.GetConnectionId
        ' ------------------------------------------------------------
        ' Get id of the connection with the given state
        ' ------------------------------------------------------------
        On Error GoTo L0
        ' An empty state returns "" at once and never reaches GetConnection.
        If Len(sState) = 0 Then Return ""
        Dim c As Connection = GetConnection("", sState)

        If (c Is Nothing) Then
            Return ""
        Else
            Return c.Id
        End If
        Exit Function
L0:
        Common.DealError(Err.Description & "  @  GetConnectionId")
        Resume Next
    End Function

#Region "Translate"

    Friend Function QT(ByVal sText As String, Optional ByVal bAccelerator As Boolean = False, _
        Optional ByVal sP1 As String = "", Optional ByVal sP2 As String = "") As String
        On Error GoTo L0

        ' Without a translator, only the <1> and <2> placeholders are filled and "Location:" is
        ' removed, e.g. QT("Call <1>", , "201") gives "Call 201".
        If m_Translate Is Nothing Then
            Return Replace(Replace(Replace(sText, "<1>", sP1), "<2>", sP2), "Location:", "")
        End If
        Return m_Translate.Translate(sText, bAccelerator, sP1, sP2)
        Exit Function
L0:
        Common.DealError(Err.Description & "  @  basDevice.QT")
        Resume Next
    End Function
#End Region


    Public Function GetHeldConnectionId(ByVal sConsultId As String) As String
        On Error GoTo L0

        ' Returns Nothing here, unlike the "" returned when no held connection exists.
        If Len(sConsultId) = 0 Then Return Nothing

        ' A connection held for transfer is preferred over a plainly held one.
        Dim c As Connection = GetConnection("", "HeldXfer")
        If c Is Nothing Then
            c = GetConnection("", "Held")
        End If

        If c Is Nothing Then
            Return ""
        Else
            Return c.Id
        End If
        Exit Function
L0:
        Common.DealError(Err.Description & "  @  devDalmetro.GetHeldConnectionId")
        Resume Next
    End Function
    Public Function ConnectionCommand(ByVal sCommand As String, sDestination As String) As UCClient.dbResult Implements UCClient.Interfaces.IDevice.ConnectionCommand
        ' Commando: Must contain ConnectionId=06...
        On Error GoTo L0

        ' Only an empty command fails. Every other command returns PENDING, whether recognized or
        ' not, and the outcome arrives later from the called method.
        If Len(sCommand) = 0 Then
            Return New UCClient.dbResult("FAILURE", "MISSINGPARAMETER")
        Else
            Dim sParameters As String
            ' Trace "Complete(ConnectionId=12,HeldConnectionId=34)": this gives
            ' "12,HeldConnectionId=34)", the ")" cut gives "12,HeldConnectionId=34", sHeld becomes
            ' "34" and sParameters "12". The appended markers make a missing key or bracket yield
            ' an empty text instead of an error.
            sParameters = Mid(sCommand, _
                InStr(sCommand & "ConnectionId=", "ConnectionId=", CompareMethod.Text) + 13)
            sParameters = Left(sParameters, _
                InStr(sParameters & ")", ")") - 1)
            ' Text before "(" is the command name, or the whole text when there is no bracket.
            sCommand = Left(sCommand, InStr(sCommand & "(", "(") - 1)

            Dim sHeld As String = Mid(sParameters, _
                InStr(sParameters & "HeldConnectionId=", "HeldConnectionId=", CompareMethod.Text) + 17)
            sParameters = Left(sParameters, InStr(sParameters & ",", ",") - 1)

            ' Matching ignores case through UCase. Commands that act on an existing call get the
            ' connection id, and COMPLETE, CANCEL and CONFERENCE also get the held id.
            Select Case UCase(sCommand)
                Case "MAKECALL"
                    MakeCall(Trim(sDestination), "")
                Case "CONSULT"
                    SetupTransfer(sParameters, Trim(sDestination))
                Case "DEFLECT"
                    Deflect(sParameters, Trim(sDestination))
                Case "TRANSFER"
                    TransferBlind(sParameters, Trim(sDestination))
                Case "PICKUP"
                    Pickup(Trim(sDestination))
                Case "ANSWER"
                    Answer(sParameters)
                Case "HANGUP"
                    Hangup(sParameters)
                Case "HOLD"
                    Hold(sParameters)
                Case "UNHOLD"
                    Unhold(sParameters)
                Case "COMPLETE"
                    TransferComplete(sHeld, sParameters)
                Case "CANCEL"
                    TransferCancel(sHeld, sParameters)
                Case "CONFERENCE"
                    ConferenceComplete(sHeld, sParameters)
                Case "SENDDIGITS"
                    SendDTMF(sParameters, Trim(sDestination))
            End Select
        End If
        Return New UCClient.dbResult("PENDING")
        Exit Function
L0:
        Common.DealError(Err.Description & "  @  basDevice.ConnectionCommand")
        Resume Next
    End Function

    Friend Function ApplicationName() As String
        On Error GoTo L0

        ' The value assigned to the function name is what Exit Function returns when no branding
        ' object is set. With branding, it is passed as the second argument of GetText.
        ApplicationName = Common.gAppDisplayName
        If m_Branding2 IsNot Nothing Then _
            Return m_Branding2.GetText("ApplicationDisplayName", ApplicationName)

        Exit Function
L0:
        Common.DealError(Err.Description & " @ Device.ApplicationName")
        Resume Next
    End Function

    Private Function GetDisplayName(ByVal Contact As UCClient.dbPacket) As String
        On Error GoTo L0

        ' Each nested Value call passes the next key's value as the second argument, so
        ' ContactName is tried first, then Contact, then Name, and for the company CompanyName,
        ' then Company.
        Dim sName As String = Contact.Value("ContactName", Contact.Value("Contact", Contact.Value("Name")))
        Dim sCompany As String = Contact.Value("CompanyName", Contact.Value("Company"))

        ' Gives "Name, Company" when both are present, otherwise whichever one exists, which may
        ' be empty.
        If Len(sName) > 0 And Len(sCompany) > 0 Then
            Return sName + ", " + sCompany

        ElseIf Len(sName) > 0 Then
            Return sName
        Else
            Return sCompany
        End If
        Exit Function
L0:
        Common.DealError(Err.Description & "  @  Device.GetDisplayName")
        Resume Next
    End Function
#Region "Extension functions"
    Public Function GetConnectionValue(ConnId As String, sValueName As String) As String
        On Error GoTo L0

        ' The lock covers the scan of Connections, and Return inside SyncLock still releases it.
        ' Empty entries are skipped, and when no id matches the function returns Nothing.
        SyncLock m_ConnectionsLock
            For Each Connection As Connection In Connections
                If Connection Is Nothing Then Continue For
                If Connection.Id = ConnId Then
                    Return Connection.Value(sValueName)
                End If
            Next
        End SyncLock
        Exit Function
L0:
        Common.DealError(Err.Description & " @ GetConnectionValue")
        Resume Next
    End Function

    Public Sub SetConnectionValue(ConnId As String, sValueName As String, sValue As String)
        On Error GoTo L0

        ' Only the first connection with a matching id is changed. An unknown id leaves everything
        ' unchanged.
        SyncLock m_ConnectionsLock
            For Each Connection As Connection In Connections
                If Connection Is Nothing Then Continue For
                If Connection.Id = ConnId Then
                    Connection.Value(sValueName) = sValue
                    Exit Sub
                End If
            Next
        End SyncLock
        Exit Sub
L0:
        Common.DealError(Err.Description & " @ SetConnectionValue")
        Resume Next
    End Sub

#End Region

End Class
