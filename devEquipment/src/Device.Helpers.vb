' Holds helpers for the partial Device class. A private packet wrapper reduces a connection's
' state, direction and contact to short display strings. ConnectionCommand parses a command string
' such as "Complete(ConnectionId=C2,HeldConnectionId=C1)" and hands it to the matching telephony
' method. GetConnectionValue and SetConnectionValue read and write per-connection values under the
' shared m_ConnectionsLock, so they serialize with each other. Each method traps errors with On
' Error GoTo and reports them through DealError with its own location tag.
Option Strict Off
Option Explicit On
Imports UCBase
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports UCServices.Utils
Imports UCClient
Imports UCClient.Interfaces

Partial Public Class Device
    Implements UCClient.Interfaces.IDeviceAll
    Implements UCClient.Interfaces.IDevice

#Region "Classes"
    <StructLayout(LayoutKind.Sequential)> _
    Structure LINETRANSLATEOUTPUT
        Dim dwTotalSize As Integer
        Dim dwNeededSize As Integer
        Dim dwUsedSize As Integer
        Dim dwDialableStringSize As Integer
        Dim dwDialableStringOffset As Integer
        Dim dwDisplayableStringSize As Integer
        Dim dwDisplayableStringOffset As Integer
        Dim dwCurrentCountry As Integer
        Dim dwDestCountry As Integer
        Dim dwTranslateResults As Integer
        ''' <summary>
        ''' ByValArray with SizeConst 200 marshals the array inline as 200 elements rather than as a
        ''' pointer, which gives the structure a fixed unmanaged size.
        ''' </summary>
        <VBFixedString(200), MarshalAs(UnmanagedType.ByValArray, sizeconst:=200)> Dim mem() As Char
    End Structure

    Private Class clsConnection
        Inherits dbPacket
        Public ReadOnly Property Connection As String
            Get
                Return Value("Connection")
            End Get
        End Property
        Public ReadOnly Property Device As String
            Get
                Return Value("Device")
            End Get
        End Property
        Public ReadOnly Property DeviceState As String
            Get
                ' The comparison ignores case because of UCase. Any state other than HELD,
                ' HELDXFER or RINGING, including an empty one, reports OFFHOOK, and HELDXFER
                ' collapses into HELD.
                Select Case UCase(Value("State"))
                    Case "HELD", "HELDXFER"
                        Return "HELD"
                    Case "RINGING"
                        Return "RINGING"
                    Case Else
                        Return "OFFHOOK"
                End Select
            End Get
        End Property
        Public ReadOnly Property DirectionState As String
            Get
                Return UCase(Value("Direction", ""))
            End Get
        End Property
        Public ReadOnly Property ContactState As String
            Get
                Dim oInfo As dbPacket = Nothing
                ' Only the first letter of the direction is checked, so "INBOUND" selects the
                ' caller contact and "OUTBOUND" the called contact. Any other or empty direction
                ' leaves oInfo as Nothing and returns "".
                Select Case Left(DirectionState, 1)
                    Case "I"
                        oInfo = SubPacket("Call\CallerContact")
                    Case "O"
                        oInfo = SubPacket("Call\CalledContact")
                End Select
                If oInfo Is Nothing Then Return ""
                If Len(oInfo.Value("DisplayName")) > 0 Then Return oInfo.Value("DisplayName")
                ' A non-empty DisplayName wins; otherwise DisplayTel is used, falling back to Tel.
                Return oInfo.Value("DisplayTel", oInfo.Value("Tel"))
            End Get
        End Property
    End Class
#End Region

#Region "Private Variables"
#End Region

#Region "Public Methods"
    Protected Sub AppendLog(ByVal sText As String, Optional ByVal sName As String = "")

        On Error GoTo EH
        Dim oNode As New dbPacket("Row")
        ' The time format keeps tenths of a second, for example 14:03:07.4.
        oNode.Value("Time") = Format(Now(), "HH:mm:ss.f")
        oNode.Value("Data") = sText
        oNode.Value("Device") = sName

        ' Diagnostics are written before the append, so the text is still traced if appending to
        ' m_Log fails.
        DiagnosticsOutput("Log: " & sText)
        m_Log.Append(oNode)

        Exit Sub
EH: DealError(Err.Description & "  @  Device.AppendLog")
    End Sub
    Protected Function DigitsOnly(ByVal Txt As String, Optional ByVal AllowSpace As Boolean = False) As String
        On Error GoTo EH
        Dim sRest As String

        DigitsOnly = ""
        sRest = Txt
        ' The string is consumed one character at a time. Without AllowSpace only 0-9, * and #
        ' survive, so "+1 (555) 123-4567" becomes "15551234567".
        While Len(sRest)
            If InStr("0123456789*#", Left(sRest, 1)) Then
                DigitsOnly = DigitsOnly & Left(sRest, 1)
            End If

            ' Characters from ".()+;" are kept only when the next non-blank character within the
            ' following ten is a digit. The appended "x" keeps an empty remainder from matching.
            ' For example, "(" in "(555)" is kept, but a ")" at the very end is dropped.
            If AllowSpace And InStr(".()+;", Left(sRest, 1)) And InStr("0123456789", Left(Trim(Mid(sRest, 2, 10)) & "x", 1)) > 0 Then
                DigitsOnly = DigitsOnly & Left(sRest, 1)
            End If
            ' A space is added only when the output is non-empty and does not already end in a
            ' space. This prevents leading or doubled spaces, so with AllowSpace "+1 (555)
            ' 123-4567" gives "+1 (555) 1234567".
            If AllowSpace And Left(sRest, 1) = " " And (Not Right(" " & DigitsOnly, 1) = " ") Then
                DigitsOnly = DigitsOnly & " "
            End If
            sRest = Mid(sRest, 2)
        End While

        Exit Function
EH: DealError(Err.Description & "  @  Device.DigitsOnly")
    End Function

    Function GetCalls(ByVal Filter As dbPacket, ByVal iMaxRows As Integer, ByVal iPageNo As Integer) As dbResult Implements IDeviceTelephony.GetCalls
        On Error GoTo EH
        ' When m_DevUc is set, the query is delegated to it; otherwise FirstGetCalls answers.
        If Not m_DevUc Is Nothing Then Return m_DevUc.GetCalls(Filter, iMaxRows, iPageNo)
        Return FirstGetCalls(Filter, iMaxRows, iPageNo)
EH: DealError(Err.Description & "  @  GetCalls")
    End Function
#End Region

    Function GetConnectionId(ByVal sState As String) As String Implements IDeviceTelephony.GetConnectionId
        On Error GoTo EH

        ' An empty state returns "" without searching the connections.
        If Len(sState) = 0 Then Return ""

        Dim oConnection As Connection = GetConnection("", sState)
        If oConnection Is Nothing Then Return ""
        Return oConnection.Id

EH: DealError(Err.Description & "  @  GetConnectionId")
    End Function
    Friend Function QT(ByVal sText As String, Optional ByVal bAccelerator As Boolean = False, Optional ByVal sP1 As String = "", Optional ByVal sP2 As String = "") As String
        On Error GoTo EH
        ' Without a translator, the text only gets its <1> and <2> placeholders filled and
        ' "Location:" removed. For example, "Dial <1>" with sP1 "200" gives "Dial 200", and
        ' bAccelerator has no effect.
        If m_Translate Is Nothing Then
            Return Replace(Replace(Replace(sText, "<1>", sP1), "<2>", sP2), "Location:", "")
        End If
        Return m_Translate.Translate(sText, bAccelerator, sP1, sP2)

EH: DealError(Err.Description & "  @  basDevice.QT")
    End Function
    Function GetHeldConnectionId(ByVal sConsultId As String) As String
        On Error GoTo EH

        ' An empty id yields Nothing, while finding no held connection yields "".
        If Len(sConsultId) = 0 Then Return Nothing

        ' A connection held for transfer is preferred over a plainly held one.
        Dim oHeldConnection As Connection = GetConnection("", "HeldXfer")
        If oHeldConnection Is Nothing Then oHeldConnection = GetConnection("", "Held")
        If oHeldConnection Is Nothing Then Return ""
        Return oHeldConnection.Id

EH: DealError(Err.Description & "  @  devDalmetro.GetHeldConnectionId")
    End Function
    Function ConnectionCommand(ByVal sCommand As String, ByVal sDestination As String) As dbResult Implements IDevice.ConnectionCommand
        On Error GoTo EH

        If Len(sCommand) = 0 Then Return New dbResult("FAILURE", "MISSINGPARAMETER")

        Dim sOfferingConnection As String
        ' Text comparison makes the key case-insensitive. Appending the key guarantees a match, so
        ' a missing key lands past the end and yields "". In the example above, the key is found
        ' at 10, and Mid from 23 gives "C2,HeldConnectionId=C1)".
        sOfferingConnection = Mid(sCommand, InStr(sCommand & "ConnectionId=", "ConnectionId=", CompareMethod.Text) + 13)
        ' Cutting at ")" gives "C2,HeldConnectionId=C1", and the appended ")" covers input without
        ' a closing bracket.
        sOfferingConnection = Left(sOfferingConnection, InStr(sOfferingConnection & ")", ")") - 1)
        ' The command name is everything before "(", or the whole string when there is none, as in
        ' "Hangup".
        sCommand = Left(sCommand, InStr(sCommand & "(", "(") - 1)
        ' "HeldConnectionId=" is found at 4, and Mid from 21 gives "C1", or "" when the key is
        ' absent.
        Dim sHeldConnection As String = Mid(sOfferingConnection, InStr(sOfferingConnection & "HeldConnectionId=", "HeldConnectionId=", CompareMethod.Text) + 17)
        ' The offering id is cut at the first comma, giving "C2".
        sOfferingConnection = Left(sOfferingConnection, InStr(sOfferingConnection & ",", ",") - 1)

        Select Case UCase(sCommand)
            Case "MAKECALL"
                MakeCall(Trim(sDestination))
            Case "CONSULT"
                SetupTransfer(sOfferingConnection, Trim(sDestination))
            Case "DEFLECT"
                Deflect(sOfferingConnection, Trim(sDestination))
            Case "TRANSFER"
                TransferBlind(sOfferingConnection, Trim(sDestination))
            Case "PICKUP"
                Pickup(Trim(sDestination))
            Case "ANSWER"
                Answer(sOfferingConnection)
            Case "HANGUP"
                Hangup(sOfferingConnection)
            Case "HOLD"
                Hold(sOfferingConnection)
            Case "UNHOLD"
                Unhold(sOfferingConnection)
            Case "COMPLETE"
                TransferComplete(sHeldConnection, sOfferingConnection)
            Case "CANCEL"
                TransferCancel(sHeldConnection, sOfferingConnection)
            Case "CONFERENCE"
                ConferenceComplete(sHeldConnection, sOfferingConnection)
            Case "SENDDIGITS"
                SendDTMF(sOfferingConnection, Trim(sDestination))
        End Select
        ' PENDING is returned for every command, including unrecognized ones, without waiting for
        ' the dispatched operation's outcome.
        Return New dbResult("PENDING")
EH: DealError(Err.Description & "  @  basDevice.ConnectionCommand")
    End Function

    Friend Function ApplicationName() As String
        On Error GoTo EH
        ApplicationName = gAppDisplayName
        ' Branding text overrides gAppDisplayName, and the global name is passed as the fallback.
        If Not m_Branding2 Is Nothing Then ApplicationName = m_Branding2.GetText("ApplicationDisplayName", ApplicationName)
        Exit Function
EH:     DealError(Err.Description & " @ Device.ApplicationName")
    End Function

    Private Function GetDisplayName(ByVal Contact As dbPacket) As String
        On Error GoTo EH
        ' The name is taken from ContactName, then Contact, then Name. It is joined to the company
        ' as "Name, Company", or either is returned alone; both empty give "".
        Dim sName As String = Contact.Value("ContactName", Contact.Value("Contact", Contact.Value("Name")))
        Dim sCompanyName As String = Contact.Value("CompanyName", Contact.Value("Company"))
        If Len(sName) > 0 And Len(sCompanyName) > 0 Then
            GetDisplayName = sName & ", " & sCompanyName
        ElseIf Len(sName) > 0 Then
            GetDisplayName = sName
        Else
            GetDisplayName = sCompanyName
        End If
        Exit Function
EH: DealError(Err.Description & "  @  Device.GetDisplayName")
    End Function

    Public Function GetConnectionValue(ByVal ConnId As String, ByVal sValueName As String) As String Implements IDeviceAll.GetConnectionValue
        On Error GoTo EH
        Dim oConnection As Connection

        ' Connections must not be Nothing here. The lock is shared with
        ' SetConnectionValue, and Return inside it releases the lock.
        SyncLock m_ConnectionsLock
            For Each oConnection In Connections
                If Not oConnection Is Nothing AndAlso oConnection.Id = ConnId Then
                    Return oConnection.Value(sValueName)
                End If
            Next
        End SyncLock

        ' An id that matches no connection returns Nothing.
        Exit Function
EH:     DealError(Err.Description & " @ GetConnectionValue")
    End Function

    Public Sub SetConnectionValue(ByVal ConnId As String, ByVal sValueName As String, ByVal sValue As String) Implements IDeviceAll.SetConnectionValue
        On Error GoTo EH
        Dim oConnection As Connection

        SyncLock m_ConnectionsLock
            For Each oConnection In Connections
                ' Only the first connection with a matching id is updated; an unknown id changes
                ' nothing.
                If Not oConnection Is Nothing AndAlso oConnection.Id = ConnId Then
                    oConnection.Value(sValueName) = sValue
                    Exit Sub
                End If
            Next
        End SyncLock

        Exit Sub
EH:     DealError(Err.Description & " @ SetConnectionValue")
    End Sub

End Class
