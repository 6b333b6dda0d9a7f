' Turns dialed strings into digit strings ready for the trunk, and carries out telephony commands
' for a SIP device by calling the SDK object m_sdkLib and reporting state changes through
' PostConnection. Several commands are handed to m_DevUc whenever it is set, and commands with no
' local handling answer FAILURE with COMMANDNOTSUPPORTED. Before any SDK call, a connection is
' looked up by id and allowed states through GetConnection, and every result comes back as a
' dbResult holding SUCCESS or FAILURE plus a reason. A transfer spans several calls that share
' m_TransferHeldId, m_TransferConsultId and m_TransferDest: SetupTransfer holds the first call and
' dials the consult call, and TransferComplete or TransferCancel then finishes the sequence. Every
' method traps errors with On Error, logs them through DealError and resumes at the next
' statement.
Imports System.Threading
Imports System.Net.Sockets
Imports Microsoft.Win32.SafeHandles
Imports UCClient
Imports UCClient.dbSession
Imports UCClient.Interfaces
Imports UCClient.Enums
Imports devSip.PortSIP
Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports System.Runtime.CompilerServices

Partial Public Class Device
    Implements IDeviceTelephony, IDeviceMessaging, IDevicePeers, IDeviceContacts, IDeviceVideo, SIPCallbackEvents, IDevice

    ''' <summary>
    ''' Rewrites a destination into the digits to send out, but only for numbers with more digits
    ''' than m_MaxExtLength that do not start with * or #; everything else is returned unchanged.
    ''' Example with trunk access "9", empty standard access, country "1", area code "212", no local
    ''' areas and a dialing rule starting with "7": "(212) 555-0100" becomes "95550100", while
    ''' "(718) 555-0100" becomes "917185550100".
    ''' </summary>
    Public Function ExternalNo(ByVal sDest As String) As String
        ' The jump skips the handler on entry; after DealError, Resume Next carries on after the
        ' failing statement, so the function still returns some form of sDest.
        On Error GoTo ErrHandler
        GoTo Proceed

ErrHandler:
        DealError(Err.Description & "  @  ExternalNo")
        Resume Next
Proceed:
        'only numbers longer than an extension, and not feature codes
        If (Len(DigitsOnly(sDest, False)) > m_MaxExtLength) AndAlso Left(sDest, 1) <> "*" AndAlso Left(sDest, 1) <> "#" Then

            'if special international
            If (Len(m_InternationalAccess) > 0) Then
                If (Left(sDest, Len(m_InternationalAccess)) = m_InternationalAccess) Then
                    ' A leading international access code is rewritten as "+", so both ways of
                    ' writing a foreign number go through the same path.
                    sDest = "+" & Mid(sDest, Len(m_InternationalAccess) + 1)
                End If
            End If
            If (Left(sDest, 1) = "+") Then
                sDest = FixInternational(sDest)
            End If
            ' Once FixInternational has run, any "+" still in front is replaced by the local
            ' international access code, so the digits-only step below keeps the access code.
            If (Left(sDest, 1) = "+") Then
                sDest = m_InternationalAccess & Mid(sDest, 2)
            End If
            ' Cuts the string at the first "x", matched without regard to case, to drop an
            ' extension suffix. The cut keeps the x itself, which DigitsOnly removes afterwards;
            ' the "x" appended inside InStr makes a string without one keep its full length.
            sDest = Left(sDest, InStr(sDest & "x", "x", CompareMethod.Text))
            ' Same cut at the first comma, which drops trailing pause or dial-after digits.
            sDest = Left(sDest, InStr(sDest & ",", ","))

            'get the digits
            sDest = DigitsOnly(sDest, False)

            'strip off country code (local or different)
            If (Left(sDest, Len(m_InternationalAccess & m_CountryCode)) = m_InternationalAccess & m_CountryCode) Then
                ' For a number in the home country, access code plus country code are removed.
                ' With "011" and "1", "01112125550100" becomes "2125550100".
                sDest = Mid(sDest, Len(m_InternationalAccess & m_CountryCode) + 1)
                ' The national number then gets the standard access prefix unless it already
                ' starts with it.
                If (Left(sDest, Len(m_StdAccess)) <> m_StdAccess) Then
                    sDest = m_StdAccess & sDest
                End If
            End If

            '----------------------------------
            'add any access code needed 
            '----------------------------------
            Dim sAcc As String = m_StdAccess
            ' Digits still starting with the international access code are foreign, so that code
            ' becomes the access code and the country-specific rules below are skipped.
            If (Left(sDest, Len(m_InternationalAccess)) = m_InternationalAccess) Then
                sAcc = m_InternationalAccess
            End If
            ' The country rules run only when no access code applies, which means m_StdAccess is
            ' empty and the number is not international.
            If (Len(sAcc) = 0) Then

                'country-specific country code handling 
                If (m_CountryCode = "x") Then
                    'Generic

                    'test for TrunkAccess
                    If (Len(m_TrunkAccess) > 0) Then
                        If (Left(sDest, Len(m_TrunkAccess)) = m_TrunkAccess) Then
                            sDest = Mid(sDest, Len(m_TrunkAccess) + 1)
                        End If
                    End If


                    'add the 1
                    If (Len(sDest) = 10) Then
                        ' A bare 10-digit number gets a leading 1.
                        sDest = "1" & sDest
                    End If

                ElseIf (m_CountryCode = "1") Then
                    'NANPA-US-Canada

                    'test for TrunkAccess
                    If (Len(m_TrunkAccess) > 0) Then
                        If (Left(sDest, Len(m_TrunkAccess)) = m_TrunkAccess) Then
                            'when dialing by 10 digits whose area code matches your trunkaccess
                            'the number gets truncated. This impacts placing calls from ring block line for distinctive ring
                            If (Len(sDest) >= Len(m_TrunkAccess) + 10) Then
                                sDest = Mid(sDest, Len(m_TrunkAccess) + 1)
                            End If
                        End If
                    End If

                    '5.2.38 Standard Access should not affect 10 digit numbers
                    'add 1 and strip standard Access if needed

                    If (Len(sDest) = 10) Then
                        ' sAcc is reused here as a marker: it stays empty when the number is long
                        ' distance and is set when a local rule matched.
                        sAcc = ""

                        'test three cases with LocalAreas
                        If (m_LocalAreas = "*") Then
                            'do nothing
                        ElseIf (Len(m_LocalAreas) > 0) Then

                            ' m_LocalAreas is a comma-separated list of prefixes; empty entries
                            ' are skipped and the first prefix that matches wins.
                            For Each sArea As String In m_LocalAreas.Split(","c)
                                If (Len(sArea) = 0) Then
                                ElseIf (Left(sDest, Len(sArea)) = sArea) Then

                                    'affected by dialing mode
                                    sAcc = "L"
                                    ' Seven-digit dialing mode drops the 3-digit area code.
                                    If (Left(m_DialingRule, 1) = "7") Then
                                        sDest = Mid(sDest, 4)
                                    End If
                                    Exit For
                                End If
                            Next

                            'not found, separately affects different area codes
                            If (Len(sAcc) = 0) Then
                                ' No local prefix matched, so the number is treated as long
                                ' distance and gets a 1.
                                sDest = "1" & sDest
                            End If

                        Else 'LocalAreas is NULL, no LEC integration
                            ' The first character of m_DialingRule governs the home area code, and
                            ' the second character governs overlay codes. The overlay test is a
                            ' substring search, so m_OverlayCode can hold several codes.
                            If (Left(sDest, 3) = m_AreaCode) Then
                                sAcc = Left(m_DialingRule, 1)
                            ElseIf InStr(m_OverlayCode, Left(sDest, 3)) > 0 Then
                                sAcc = Mid(m_DialingRule, 2, 1)
                            End If

                            ' "7" dials seven digits, "D" keeps all ten digits unchanged, and any
                            ' other value, including no match at all, adds a leading 1.
                            Select Case sAcc
                                Case "7"
                                    sDest = Mid(sDest, 4)
                                Case "D"
                                    GoTo EndTenDigit
                                Case Else
                                    sDest = "1" & sDest
                            End Select

                        End If
EndTenDigit:
                    End If

                ElseIf (m_CountryCode = "7") Then
                    'Russia

                    'actually we do not want the TA anymore
                    'test for TrunkAccess
                    If (Len(m_TrunkAccess) > 0) Then
                        If (Left(sDest, Len(m_TrunkAccess)) = m_TrunkAccess) Then
                            sDest = Mid(sDest, Len(m_TrunkAccess) + 1)
                        End If
                    End If

                    'Left area always starts w 88
                    If (Left(sDest, 2) = "88") Then
                        sDest = Mid(sDest, 2)
                    End If

                    'test if local area
                    If (Left(sDest, Len(m_AreaCode)) = m_AreaCode) Then
                        ' A number in the home area keeps only its local part; with area code
                        ' "495", "4951234567" becomes "1234567".
                        sDest = Mid(sDest, Len(m_AreaCode) + 1)
                    End If

                    'add 8 if outside area
                    If (Len(sDest) > 7) Then
                        ' Any number still longer than 7 digits is outside the area and gets the 8
                        ' prefix; with area code "495", "8121234567" becomes "88121234567".
                        sDest = "8" & sDest
                    End If

                End If

                ' The trunk access code is put in front of every result from the country rules.
                sDest = m_TrunkAccess & sDest

                '------------------------------------------
            ElseIf (m_TrunkAccess = Left(sAcc, Len(m_TrunkAccess)) And Len(m_TrunkAccess) > 0) Then
                ' If the access code begins with the trunk access, the trunk is added unless the
                ' number already starts with trunk plus international access.
                If (Left(sDest, Len(m_TrunkAccess & m_InternationalAccess)) <> m_TrunkAccess & m_InternationalAccess) Then
                    sDest = m_TrunkAccess & sDest
                End If
            ElseIf (Left(sDest, Len(m_TrunkAccess)) <> m_TrunkAccess) Then
                ' Otherwise the trunk is added only when it is not already at the front.
                sDest = m_TrunkAccess & sDest
            ElseIf (m_TrunkAccess = "0") And (m_CountryCode = "39") Then
                'Italy Trunk Access is always added
                sDest = m_TrunkAccess & sDest
            End If

            '------------------------------------------


        End If

        Return sDest
    End Function

    ''' <summary>
    ''' Dials a feature code as an ordinary call, unless m_DevUc is set, in which case that object
    ''' handles it.
    ''' </summary>
    Public Function Feature(ByVal sCode As String, ByVal sState As String) As dbResult Implements IDeviceTelephony.Feature

        On Error GoTo ErrHandler
        GoTo Proceed

ErrHandler:

        DealError(Err.Description & " @ devSIP.Feature(" & sCode & ")")
        Resume Next
Proceed:

        If Not (m_DevUc Is Nothing) Then
            Return m_DevUc.Feature(sCode, sState)
        End If

        ' Non-digit characters are removed before dialing; if nothing is left, the result is
        ' NODESTINATION.
        sCode = DigitsOnly(sCode, False)

        If (Len(sCode) = 0) Then
            Return New dbResult("FAILURE", "NODESTINATION")
        End If

        Dim nRV As Integer

        ' A positive return value is the new call's id; zero or a negative value is reported as
        ' UNDERLYING.
        nRV = m_sdkLib.call(sCode, False, False)
        If nRV > 0 Then

            Dim oPackE As New dbPacket
            oPackE.Value("CallId", Nothing) = nRV
            ' The call is posted as DIALING from m_Extension to the code, and the id is returned
            ' as CallId.
            PostConnection(nRV, "DIALING", m_Extension, "", sCode, "")

            Return New dbResult("SUCCESS", oPackE)
        Else

            Return New dbResult("FAILURE", "UNDERLYING")
        End If

    End Function

    ''' <summary>
    ''' Supported only through m_DevUc; without it the result is COMMANDNOTSUPPORTED.
    ''' </summary>
    Public Function AgentLogin(ByVal sAgent As String, ByVal sGroup As String, ByVal sPassword As String) As dbResult Implements IDeviceTelephony.AgentLogin
        On Error GoTo ErrHandler
        GoTo Proceed

ErrHandler:

        DealError(Err.Description & " @ AgentLogin(" & sAgent & ")")
        Resume Next
Proceed:

        If Not (m_DevUc Is Nothing) Then
            Return m_DevUc.AgentLogin(sAgent, sGroup, sPassword)
        End If

        Return New dbResult("FAILURE", "COMMANDNOTSUPPORTED")

    End Function

    ''' <summary>
    ''' Always answers COMMANDNOTSUPPORTED, whether or not m_DevUc is set.
    ''' </summary>
    Public Function AgentChangeState(ByVal sAgent As String, ByVal sState As String) As dbResult Implements IDeviceTelephony.AgentChangeState
        On Error GoTo ErrHandler
        GoTo Proceed

ErrHandler:

        DealError(Err.Description & " @ AgentChangeState(" & sAgent & ")")
        Resume Next
Proceed:


        Return New dbResult("FAILURE", "COMMANDNOTSUPPORTED")
    End Function

    ''' <summary>
    ''' Supported only through m_DevUc, like AgentLogin.
    ''' </summary>
    Public Function AgentLogout(ByVal sAgent As String, ByVal sGroup As String) As dbResult Implements IDeviceTelephony.AgentLogout
        On Error GoTo ErrHandler
        GoTo Proceed

ErrHandler:

        DealError(Err.Description & " @ AgentLogout(" & sAgent & ")")
        Resume Next
Proceed:

        If Not (m_DevUc Is Nothing) Then
            Return m_DevUc.AgentLogout(sAgent, sGroup)
        End If

        Return New dbResult("FAILURE", "COMMANDNOTSUPPORTED")

    End Function

    ''' <summary>
    ''' Call pickup is available only through m_DevUc.
    ''' </summary>
    Public Function Pickup(ByVal sNumber As String) As dbResult Implements IDeviceTelephony.Pickup
        On Error GoTo ErrHandler
        GoTo Proceed

ErrHandler:

        DealError(Err.Description & " @ Pickup(" & sNumber & ")")
        Resume Next
Proceed:

        If Not (m_DevUc Is Nothing) Then
            Return m_DevUc.Pickup(sNumber)
        End If

        Return New dbResult("FAILURE", "COMMANDNOTSUPPORTED")

    End Function

    ''' <summary>
    ''' Answers a ringing call, after first putting any currently connected call on hold so that
    ''' only one call is talking.
    ''' </summary>
    Public Function Answer(ByVal ConnectionId As String) As dbResult Implements IDeviceTelephony.Answer

        On Error GoTo ErrHandler
        GoTo Proceed

ErrHandler:

        DealError(Err.Description & " @ Answer")
        Resume Next
Proceed:

        If (Len(ConnectionId) = 0) Then
            Return New dbResult("FAILURE", "MISSINGPARAMETER")
        End If

        Dim oRSP As Connection
        Dim nDure As Integer

        ' Looks for a Connected call without giving an id. The hold result is not checked, so a
        ' failed hold does not stop the answer.
        oRSP = GetConnection("", "Connected")

        If (oRSP IsNot Nothing) Then
            If Val(oRSP.Id) > 0 Then

                Dim nRest As Integer
                If (nDure >= 0) Then
                    nRest = m_sdkLib.hold(Val(oRSP.Id))
                End If
            End If
        End If

        ' The id to answer must belong to a call in the Ringing state; otherwise the result is
        ' NOENTITY.
        oRSP = GetConnection(ConnectionId, "Ringing")
        If oRSP Is Nothing Then Return New dbResult("FAILURE", "NOENTITY")

        nDure = Val(ConnectionId)

        If (nDure >= 0) Then
        End If
        Dim nRV As Integer
        nRV = m_sdkLib.answerCall(Val(ConnectionId), True)
        ' Only a return value of 0 counts as success; any other code is passed back in the failure
        ' text.
        If nRV = 0 Then
            Return New dbResult("SUCCESS")
        End If

        Return New dbResult("FAILURE", "UNDERLYING", "Error " & nRV)

    End Function

    ''' <summary>
    ''' Ends a call in any live or held state. CLEARED is posted as soon as the SDK accepts the
    ''' request.
    ''' </summary>
    Public Function Hangup(ByVal ConnectionId As String) As dbResult Implements IDeviceTelephony.Hangup

        On Error GoTo ErrHandler
        GoTo Proceed

ErrHandler:

        DealError(Err.Description & " @ Hangup")
        Resume Next
Proceed:

        If (Len(ConnectionId) = 0) Then
            Return New dbResult("FAILURE", "MISSINGPARAMETER")
        End If

        Dim oRSP As Connection
        ' The state list covers every state from which a call can be ended, including the HeldXfer
        ' state set by SetupTransfer.
        oRSP = GetConnection(ConnectionId, "Ringing,Connected,Dialing,Ringback,Held,HeldXfer")
        If oRSP Is Nothing Then Return New dbResult("FAILURE", "NOENTITY")

        Dim nRV As Integer
        nRV = m_sdkLib.hangUp(Val(ConnectionId))
        If nRV = 0 Then
            PostConnection(ConnectionId, "CLEARED", Nothing, Nothing, Nothing, Nothing)
            Return New dbResult("SUCCESS")
        End If
        Return New dbResult("FAILURE", "UNDERLYING", nRV.ToString)

    End Function

    ''' <summary>
    ''' Holds a connected call and posts HELD when the SDK accepts the request.
    ''' </summary>
    Public Function Hold(ByVal ConnectionId As String) As dbResult Implements IDeviceTelephony.Hold

        On Error GoTo ErrHandler
        GoTo Proceed

ErrHandler:

        DealError(Err.Description & " @ Hold")
        Resume Next
Proceed:

        If (Len(ConnectionId) = 0) Then
            Return New dbResult("FAILURE", "MISSINGPARAMETER")
        End If

        Dim oRSP As Connection
        oRSP = GetConnection(ConnectionId, "Connected")
        If oRSP Is Nothing Then Return New dbResult("FAILURE", "NOENTITY")

        Dim nRV As Integer
        nRV = m_sdkLib.hold(ConnectionId)
        ' The SDK code -60044 is treated the same as 0.
        If nRV = 0 Or nRV = -60044 Then
            PostConnection(ConnectionId, "HELD", Nothing, Nothing, Nothing, Nothing)
            Return New dbResult("SUCCESS")
        End If
        Return New dbResult("FAILURE", "UNDERLYING", nRV.ToString)

    End Function

    ''' <summary>
    ''' Resumes a held call, after first holding whichever call is connected, so that resuming swaps
    ''' the active call.
    ''' </summary>
    Public Function Unhold(ByVal ConnectionId As String) As dbResult Implements IDeviceTelephony.Unhold

        On Error GoTo ErrHandler
        GoTo Proceed

ErrHandler:

        DealError(Err.Description & " @ Unhold")
        Resume Next
Proceed:

        If (Len(ConnectionId) = 0) Then
            Return New dbResult("FAILURE", "MISSINGPARAMETER")
        End If

        Dim oRSP As Connection = GetConnection("", "Connected")
        If (oRSP IsNot Nothing) Then
            Hold(oRSP.Id)
        End If

        Dim nRV As Integer = m_sdkLib.unHold(ConnectionId)
        ' Codes 0 and -60050 count as resumed.
        If nRV = 0 Or nRV = -60050 Then
            PostConnection(ConnectionId, "CONNECTED", Nothing, Nothing, Nothing, Nothing)
            Return New dbResult("SUCCESS")
        ElseIf nRV = -60024 Then
            PostConnection(ConnectionId, "CLEARED", Nothing, Nothing, Nothing, Nothing)
            Return New dbResult("SUCCESS")
        End If

        Return New dbResult("FAILURE", "UNDERLYING", nRV.ToString)

    End Function

    ''' <summary>
    ''' Has three modes. With m_DoubleBlind, the consult call is set up and the original call is
    ''' then referred to sDest directly. With m_ManagedBlind alone, the consult call is set up and
    ''' TransferComplete is queued to run later. With neither flag, the connected call is held and
    ''' referred at once. When both flags are set, m_DoubleBlind takes precedence.
    ''' </summary>
    Public Function TransferBlind(ByVal ConnectionId As String, ByVal sDest As String) As dbResult Implements IDeviceTelephony.TransferBlind

        On Error GoTo ErrHandler
        GoTo Proceed

ErrHandler:

        DealError(Err.Description & " @ TransferBlind(" & sDest & ")")
        Resume Next
Proceed:

        If (Len(ConnectionId) = 0) Then
            Return New dbResult("FAILURE", "MISSINGPARAMETER")
        End If

        If (Len(sDest) = 0) Then
            Return New dbResult("FAILURE", "NODESTINATION")
        End If

        Dim oRSP As Connection
        Dim nRV As Integer

        If m_ManagedBlind Or m_DoubleBlind Then

            'set up the consultation call first
            Dim oPack As dbResult
            ' SetupTransfer holds the original call and dials sDest; if it fails, its failure
            ' result is returned unchanged.
            oPack = SetupTransfer(ConnectionId, sDest)

            If oPack.Success Then

                If m_DoubleBlind Then

                    'refer it
                    nRV = m_sdkLib.hold(Val(ConnectionId))
                    ' The hold result is overwritten, so only the refer decides whether the method
                    ' succeeds.
                    nRV = m_sdkLib.refer(Val(ConnectionId), sDest)

                Else

                    Dim cb As New WaitCallback(AddressOf DelayedTransfer)
                    ' Passes the original id and the consult CallId from the SetupTransfer result.
                    ' nRV stays 0 on this path, so SUCCESS is returned before the transfer has
                    ' actually completed.
                    ThreadPool.QueueUserWorkItem(cb, New Object() {ConnectionId, oPack.Value("CallId", Nothing)})

                End If

            Else
                Return oPack
            End If

        Else

            'not toggling, just put held at other end and refer
            oRSP = GetConnection(ConnectionId, "Connected")
            If oRSP Is Nothing Then Return New dbResult("FAILURE", "NOENTITY")

            ' Holds the call before referring it, and again only the refer result is checked.
            nRV = m_sdkLib.hold(Val(ConnectionId))
            nRV = m_sdkLib.refer(Val(ConnectionId), sDest)

        End If

        If nRV = 0 Then

            Return New dbResult("SUCCESS")

        End If

        Return New dbResult("FAILURE", "UNDERLYING", nRV.ToString)

    End Function


    ''' <summary>
    ''' Runs on a thread-pool thread with state as a two-element array of original id and consult
    ''' id. The one-second wait gives the consult call time to progress, because TransferComplete
    ''' picks its method from the consult call's state.
    ''' </summary>
    Private Sub DelayedTransfer(ByVal state As Object)
        On Error GoTo ErrHandler
        GoTo Proceed

ErrHandler:

        DealError(Err.Description & " @ DelayedTransfer")
        Resume Next
Proceed:

        Thread.Sleep(1000)
        ' Appending "" turns a Nothing element into an empty string; TransferComplete then rejects
        ' it as MISSINGPARAMETER.
        TransferComplete(state(0) & "", state(1) & "")

    End Sub

    ''' <summary>
    ''' Redirects a ringing call to another number. When m_DevUc is set and m_CanDeflect is false,
    ''' the request goes to m_DevUc with "*" as the connection id.
    ''' </summary>
    Public Function Deflect(ByVal ConnectionId As String, ByVal Number As String) As dbResult Implements IDeviceTelephony.Deflect

        On Error GoTo ErrHandler
        GoTo Proceed

ErrHandler:

        DealError(Err.Description & " @ Deflect(" & Number & ")")
        Resume Next
Proceed:

        If Not (m_DevUc Is Nothing) And Not (m_CanDeflect) Then
            Return m_DevUc.Deflect("*", Number)
        End If

        If (Len(ConnectionId) = 0) Then
            Return New dbResult("FAILURE", "MISSINGPARAMETER")
        End If

        If (Len(Number) = 0) Then
            Return New dbResult("FAILURE", "NODESTINATION")
        End If

        Dim oRSP As Connection
        Dim nRV As Integer

        oRSP = GetConnection(ConnectionId, "Ringing")
        If oRSP Is Nothing Then Return New dbResult("FAILURE", "NOENTITY")

        'close the ring CONNECTION 
        nRV = m_sdkLib.forwardCall(Val(ConnectionId), Number)
        PostConnection(ConnectionId, "CLEARED", Nothing, Nothing, Nothing, Nothing)

        If nRV = 0 Then
            Return New dbResult("SUCCESS")
        End If

        Return New dbResult("FAILURE", "UNDERLYING", nRV.ToString)

    End Function

    ''' <summary>
    ''' First step of a consultation transfer: holds the connected call and dials the consult
    ''' destination. The result from MakeCall, including its CallId, is returned to the caller.
    ''' </summary>
    Public Function SetupTransfer(ByVal ConnectionId As String, ByVal sDest As String) As dbResult Implements IDeviceTelephony.SetUpTransfer

        On Error GoTo ErrHandler
        GoTo Proceed

ErrHandler:

        DealError(Err.Description & " @ SetupTransfer(" & sDest & ")")
        Resume Next
Proceed:

        If (Len(ConnectionId) = 0) Then
            Return New dbResult("FAILURE", "MISSINGPARAMETER")
        End If

        If (Len(sDest) = 0) Then
            Return New dbResult("FAILURE", "NODESTINATION")
        End If

        Dim oRSP As Connection
        Dim nRV As Integer

        'find the connection
        oRSP = GetConnection(ConnectionId, "Connected")
        If oRSP Is Nothing Then Return New dbResult("FAILURE", "NOENTITY")

        'take it out of talking state
        m_TransferHeldId = ConnectionId
        nRV = m_sdkLib.hold(ConnectionId)

        If nRV = 0 Or nRV = -60044 Then
            ' HELDXFER, rather than HELD, marks the call as waiting for a transfer. The consult
            ' call is dialed even when the hold fails.
            PostConnection(ConnectionId, "HELDXFER", Nothing, Nothing, Nothing, Nothing)
        End If

        Return MakeCall(sDest, "")

    End Function

    Public Function SetupConference(ByVal ConnectionId As String, ByVal sDest As String) As dbResult Implements IDeviceTelephony.SetupConference

        On Error GoTo ErrHandler
        GoTo Proceed

ErrHandler:

        DealError(Err.Description & " @ SetupConference(" & sDest & ")")
        Resume Next
Proceed:

        ' Conference setup is the same as transfer setup: the call is held and a consult call is
        ' dialed.
        Return SetupTransfer(ConnectionId, sDest)

    End Function

    ''' <summary>
    ''' Ends the consult call and resumes the held call. Its three inputs are an explicit consult
    ''' id, the same id given twice, or no consult id at all, in which case the id saved by
    ''' TransferComplete in m_TransferConsultId is used.
    ''' </summary>
    Public Function TransferCancel(ByVal ConnectionId As String, ByVal ConsultId As String) As dbResult Implements IDeviceTelephony.TransferCancel

        On Error GoTo ErrHandler
        GoTo Proceed

ErrHandler:

        DealError(Err.Description & " @ TransferCancel")
        Resume Next
Proceed:

        If (Len(ConsultId) > 0) Then

            'test for simultaneous so I handle them off the held call
            If ConsultId = ConnectionId Then
                ConsultId = ""
                Dim oConsult As Connection
                oConsult = GetConnection(ConsultId, "Connected,Dialing,Ringback")
                If (oConsult IsNot Nothing) Then
                    If (oConsult.Id <> ConnectionId) Then
                        Hangup(oConsult.Id)
                    End If
                End If
            Else
                Hangup(ConsultId)
            End If

        ElseIf (Len(m_TransferConsultId) > 0) Then

            'if I set it up from server then we do not get the Consult ConnectionId
            Hangup(m_TransferConsultId)
            ' Cleared so that a later cancel does not hang up the same call again.
            m_TransferConsultId = ""

        End If

        If (Len(ConnectionId) = 0) Then
            ' Falls back to the call held by SetupTransfer.
            ConnectionId = m_TransferHeldId
        End If

        ' Unhold also holds any call that is still connected before resuming this one.
        Return Unhold(ConnectionId)

    End Function

    ''' <summary>
    ''' Joins the held call to the consult call. The method used depends on how far the consult call
    ''' has progressed, and sDest is taken from the consult connection's called-contact number.
    ''' </summary>
    Public Function TransferComplete(ByVal ConnectionId As String, ByVal ConsultId As String) As dbResult Implements IDeviceTelephony.TransferComplete

        On Error GoTo ErrHandler
        GoTo Proceed

ErrHandler:

        DealError(Err.Description & " @ TransferComplete")
        Resume Next
Proceed:

        If (Len(ConnectionId) = 0) Then
            Return New dbResult("FAILURE", "MISSINGPARAMETER")
        End If

        If (Len(ConsultId) = 0) Then
            Return New dbResult("FAILURE", "MISSINGPARAMETER")
        End If

        Dim nRV As Integer

        'find the held conversation
        Dim oRSP As Connection
        ' The original call must be in Held or HeldXfer.
        oRSP = GetConnection(ConnectionId, "Held,HeldXfer")
        If oRSP Is Nothing Then Return New dbResult("FAILURE", "NOENTITY")

        'find the consultive conversation ( after identification) 
        Dim oConsult As Connection
        oConsult = GetConnection(ConsultId, "Connected,Dialing,Ringback")
        If oConsult Is Nothing Then Return New dbResult("FAILURE", "NOENTITY")

        Dim sDest As String

        'need to get this especially for Dialing and Ringback
        sDest = oConsult.Value("Call\CalledContact\Tel", Nothing)

        'we can complete if it is in certain states, otherwise we set them up
        Select Case oConsult.Value("State", Nothing) 'proceeding 1xx - possibly picked up. connected.
            Case "CONNECTED"
                ' Once the consult call is answered, an attended refer hands the original call
                ' over to it.
                nRV = m_sdkLib.attendedRefer(Val(ConnectionId), Val(ConsultId), sDest)

            Case "DIALING", "RINGBACK"

                ' In double-blind mode with a known destination, the consult call is dropped and
                ' the original call is referred straight to that number.
                If (m_DoubleBlind) AndAlso Len(sDest) > 0 Then

                    'refer it if we know who is on the other end
                    Hangup(ConsultId)
                    nRV = m_sdkLib.refer(Val(ConnectionId), sDest)
                Else

                    'in the ManagedBlind method, the complete is sent before the real numbers is known, we will set it 
                    'up and watch for identification
                    m_TransferDest = sDest
                    ' Otherwise no SDK call is made and nRV stays 0, so SUCCESS is returned. The
                    ' destination and consult id stay in m_TransferDest and m_TransferConsultId,
                    ' and TransferCancel relies on the latter.
                    m_TransferConsultId = ConsultId

                    'cause them to drop out of the 3-party view and disappear
                    PostConnection(ConsultId, "CLEARED", Nothing, Nothing, Nothing, Nothing)

                    'convince the views that the transfer is already done
                    PostConnection(ConnectionId, "TRANSFERING", Nothing, Nothing, Nothing, Nothing)

                End If

            Case Else 'HELD,HELDCONF,HANGUP,
                ' Any other consult state also gets an attended refer.
                nRV = m_sdkLib.attendedRefer(Val(ConnectionId), Val(ConsultId), sDest)

        End Select

        If nRV = 0 Then
            Return New dbResult("SUCCESS")
        End If

        Return New dbResult("FAILURE", "UNDERLYING", nRV.ToString)
    End Function

    ''' <summary>
    ''' Conferencing is not supported, so this always answers COMMANDNOTSUPPORTED.
    ''' </summary>
    Public Function ConferenceComplete(ByVal ConnectionId As String, ByVal ConsultId As String) As dbResult Implements IDeviceTelephony.ConferenceComplete
        On Error GoTo ErrHandler
        GoTo Proceed

ErrHandler:

        DealError(Err.Description & " @ ConferenceComplete")
        Resume Next
Proceed:

        Return New dbResult("FAILURE", "COMMANDNOTSUPPORTED")

    End Function

    ''' <summary>
    ''' Messaging is not supported on this device, so this always answers COMMANDNOTSUPPORTED.
    ''' </summary>
    Public Function SendMessage(ByVal Destination As String, ByVal Packet As dbPacket) As dbResult Implements IDeviceMessaging.SendMessage

        On Error GoTo ErrHandler
        GoTo Proceed

ErrHandler:

        DealError(Err.Description & " @ SendMessage")
        Resume Next
Proceed:

        Return New dbResult("FAILURE", "COMMANDNOTSUPPORTED")

    End Function

End Class
