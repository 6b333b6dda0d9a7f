Imports UCClient
Imports UCClientUi
Imports UCClient.Interfaces

Partial Public Class Device
    Implements Interfaces.IDeviceAll
    Implements Interfaces.IDevice

    ''' <summary>
    ''' Checks licensing for the configured partner and collects the service status the client runs
    ''' on. WebLicenseCheck picks a path by partner name. Some partners pass at once, while others
    ''' query web endpoints and may record the granted tier in m_Config's LicenseRequired, which
    ''' ServiceCheck later sends. ServiceCheck posts user, server and location fields to a licensing
    ''' server and falls back to a hash-checked registry cache when the upload gives nothing.
    ''' WebValidate posts similar fields, LicenseCheck reads or seeds a trial marker, and Unload
    ''' releases monitors and the equipment connection. Each method places its error handler above
    ''' the body, and Resume Next continues at the statement after the one that failed.
    ''' </summary>
    Private Function WebLicenseCheck(ByVal sPartner As String, ByRef sError As String) As Boolean
        On Error GoTo error_handler
' On entry this jump skips the handler. After an error, a variable whose initializer threw stays
' Nothing, so the following Nothing checks return False.
GoTo handler_end
error_handler:
        ' The message is chosen from Err.LastDllError. Codes 10060 and 11004 get fixed texts whose
        ' <1> is left for the caller to fill. Any other error keeps its description in sError and
        ' is also logged.
        Select Case Err.LastDllError
        Case 10060
            sError = "<1> can't connect to the server. Please check your internet connection. If your connection is fine, please contact your maintainer."
        Case 11004
            sError = "<1> has no internet access. Please check your internet connection."
        Case Else
            sError = Err.Description
            DealError(sError & "  @  WebLicenseCheck")
        End Select
        Resume Next
handler_end:

        ' A true Alternate setting passes every partner without any request.
        If IsTrue(m_Config.Value("Alternate")) Then Return True

        ' Partner names are compared without case, and any name not listed fails.
        Select Case UCase(sPartner)
        Case "PBX"
            Return True

        Case "WEBSERVICE"
            ' The "-licove" switch on the command line, matched without case, passes without any
            ' request.
            If InStr(Command, "-licove", CompareMethod.Text) > 0 Then Return True

            Dim sUrl As String = m_Config.Value("Ip")
            ' Branding's LicensingUrl overrides the default built from Ip. For Ip "h" and user
            ' "u", the first request goes to "h/request.php?q=SOFTPHONE&s=u".
            sUrl = m_Branding2.GetText("LicensingUrl", sUrl & "/request.php?q=<License>&s=<User>")

            Dim webRequest As Net.HttpWebRequest = Net.WebRequest.Create(Replace(Replace(sUrl, "<License>", "SOFTPHONE"), "<User>", m_Config.Value("User", "")))

            ' Each request goes through the system proxy with the current user's default
            ' credentials.
            webRequest.Proxy = Net.WebRequest.GetSystemWebProxy()
            webRequest.Proxy.Credentials = System.Net.CredentialCache.DefaultCredentials

            Dim webResponse As Net.HttpWebResponse = webRequest.GetResponse()
            If webResponse Is Nothing Then Return False
            Dim responseStream As System.IO.Stream = webResponse.GetResponseStream()
            ' GetEncoding(0) reads the reply in the system's default code page.
            Dim encode As System.Text.Encoding = System.Text.Encoding.GetEncoding(0)
            Dim responseStreamReader As New System.IO.StreamReader(responseStream, encode)
            If responseStreamReader Is Nothing Then Return False

            Dim sData As String = responseStreamReader.ReadToEnd()
            responseStreamReader.Close()
            responseStream.Close()
            webResponse.Close()

            ' The SOFTPHONE reply only sets m_SoftphoneLicense, and the check goes on whatever it
            ' returns.
            If sData = "OK" Then m_SoftphoneLicense = True

            ' Tiers are then tried in the order OPERATOR, DB, CLIENT, and the first qualifying
            ' exact "OK" ends the check.
            webRequest = Net.WebRequest.Create(Replace(Replace(sUrl, "<License>", "OPERATOR"), "<User>", m_Config.Value("User", "")))

            webRequest.Proxy = Net.WebRequest.GetSystemWebProxy()
            webRequest.Proxy.Credentials = System.Net.CredentialCache.DefaultCredentials

            webResponse = webRequest.GetResponse()
            If webResponse Is Nothing Then Return False
            responseStream = webResponse.GetResponseStream()
            encode = System.Text.Encoding.GetEncoding(0)
            responseStreamReader = New System.IO.StreamReader(responseStream, encode)
            If responseStreamReader Is Nothing Then Return False

            sData = responseStreamReader.ReadToEnd()
            responseStreamReader.Close()
            responseStream.Close()
            webResponse.Close()

            ' OPERATOR counts only when the configuration already asks for OPERATOR. Otherwise the
            ' DB tier is still tried.
            If sData = "OK" And m_Config.Value("LicenseRequired") = "OPERATOR" Then Return True

            webRequest = Net.WebRequest.Create(Replace(Replace(sUrl, "<License>", "DB"), "<User>", m_Config.Value("User", "")))

            webRequest.Proxy = Net.WebRequest.GetSystemWebProxy()
            webRequest.Proxy.Credentials = System.Net.CredentialCache.DefaultCredentials

            webResponse = webRequest.GetResponse()
            If webResponse Is Nothing Then Return False
            responseStream = webResponse.GetResponseStream()
            encode = System.Text.Encoding.GetEncoding(0)
            responseStreamReader = New System.IO.StreamReader(responseStream, encode)
            If responseStreamReader Is Nothing Then Return False

            sData = responseStreamReader.ReadToEnd()
            responseStreamReader.Close()
            responseStream.Close()
            webResponse.Close()

            ' A DB grant is stored as LicenseRequired "CRM", the value ServiceCheck later reports.
            If sData = "OK" Then
                m_Config.Value("LicenseRequired") = "CRM"
                Return True
            End If

            webRequest = Net.WebRequest.Create(Replace(Replace(sUrl, "<License>", "CLIENT"), "<User>", m_Config.Value("User", "")))

            webRequest.Proxy = Net.WebRequest.GetSystemWebProxy()
            webRequest.Proxy.Credentials = System.Net.CredentialCache.DefaultCredentials

            webResponse = webRequest.GetResponse()
            If webResponse Is Nothing Then Return False
            responseStream = webResponse.GetResponseStream()
            encode = System.Text.Encoding.GetEncoding(0)
            responseStreamReader = New System.IO.StreamReader(responseStream, encode)
            If responseStreamReader Is Nothing Then Return False

            sData = responseStreamReader.ReadToEnd()
            responseStreamReader.Close()
            responseStream.Close()
            webResponse.Close()

            If sData = "OK" Then
                m_Config.Value("LicenseRequired") = "CLIENT"
                Return True
            End If

            ' No tier answered exactly "OK".
            Return False

        Case "BROADCLOUD"
            If InStr(Command, "-licove", CompareMethod.Text) > 0 Then Return True

            Dim sUrl As String = m_Config.Value("Ip")

            ' This partner asks a single status endpoint under the Ip base and passes only on the
            ' exact reply "ENABLED".
            Dim webRequest As Net.HttpWebRequest = Net.WebRequest.Create(sUrl & "/AppiaRest/resources/v2.0/crmconnect/status")
            webRequest.Credentials = New System.Net.NetworkCredential(CStr(m_Config.Value("User", "")), CStr(m_Config.Value("Password", "")))
            ' The header carries "user:password" in Base64 on the first request. For example,
            ' "ab:cd" is sent as "Basic YWI6Y2Q=".
            webRequest.Headers("Authorization") = "Basic " + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(m_Config.Value("User", "") & ":" & m_Config.Value("Password", "")))

            webRequest.Proxy = Net.WebRequest.GetSystemWebProxy()
            webRequest.Proxy.Credentials = System.Net.CredentialCache.DefaultCredentials

            Dim webResponse As Net.HttpWebResponse = webRequest.GetResponse()
            If webResponse Is Nothing Then Return False
            Dim responseStream As System.IO.Stream = webResponse.GetResponseStream()
            Dim encode As System.Text.Encoding = System.Text.Encoding.GetEncoding(0)
            Dim responseStreamReader As New System.IO.StreamReader(responseStream, encode)
            If responseStreamReader Is Nothing Then Return False

            Dim sData As String = responseStreamReader.ReadToEnd()
            responseStreamReader.Close()
            responseStream.Close()
            webResponse.Close()

            Return (sData = "ENABLED")

        Case "HIPCOM"
            If InStr(Command, "-licove", CompareMethod.Text) > 0 Then Return True

            ' The user and a fixed app name are posted as form fields, and the reply bytes are
            ' read as ASCII.
            Dim myClient As New System.Net.WebClient
            Dim myData As New System.Collections.Specialized.NameValueCollection
            myClient.Headers("User-Agent") = "Connect"
            myData.Add("u", m_Config.Value("User"))
            myData.Add("appname", "CRMCONNECT")
            ' With Lab set, the branding key becomes "Lab-AuthUrl". Both keys fall back to the
            ' same built-in address.
            Dim sAuthUrl As String = m_Branding2.GetText(IIf(IsTrue(m_Config.Value("Lab")), "Lab-", "") & "AuthUrl", "https://ccusage.example/ccbase_auth.php")
            Dim r As Byte() = myClient.UploadValues(sAuthUrl, myData)
            If r Is Nothing Then Return False
            Dim sData As String = System.Text.Encoding.ASCII.GetString(r)
            ' SUCCESSFUL grants the CRM tier. FAIL_NOT_LICENSED also fills sError, and any other
            ' reply fails without a message.
            If sData = "SUCCESSFUL" Then
                m_Config.Value("LicenseRequired") = "CRM"
                Return True
            ElseIf sData = "FAIL_NOT_LICENSED" Then
                sError = "Your '<1>' license is not valid. Please check your username and try again or contact your maintainer."
                Return False
            Else
                Return False
            End If

        ' These partners pass without any request.
        Case "IHS"
            Return True

        Case "SERVICE"
            Return True
        Case "SERVICEPACK"
            Return True
        Case "ROUTIT"
            Return True
        Case "ONEXS"
            Return True
        Case "PAGER"
            Return True
        Case "BYPASS"
            Return True

        Case Else
            Return False
        End Select

    End Function

    ''' <summary>
    ''' Returns FAILURE/TIMEOUT when there is neither a reply nor a verified cache. It returns
    ''' FAILURE/NOPERMISSION when the reply lists an error, and SUCCESS otherwise, carrying the
    ''' packet in both of the latter cases.
    ''' </summary>
    Friend Function ServiceCheck() As UCClient.dbResult
        Dim sError As String = ""

        On Error GoTo handler_error
GoTo handler_end
handler_error:
        ' The codes match WebLicenseCheck's, and 11001 gets the same text as 11004. sError keeps
        ' the message so that a later TIMEOUT result can carry it.
        Select Case Err.LastDllError
        Case 10060
            sError = "<1> can't connect to the server. Please check your internet connection. If your connection is fine, please contact your maintainer."
        Case 11004
            sError = "<1> has no internet access. Please check your internet connection."
        Case 11001
            sError = "<1> has no internet access. Please check your internet connection."
        Case Else
            sError = Err.Description
            DealError(sError & "  @  ServiceCheck")
        End Select
        Resume Next
handler_end:

        Dim myClient As New System.Net.WebClient
        Dim myData As New System.Collections.Specialized.NameValueCollection
        ' UserId is sent only when a user is set. License is sent when either the user or
        ' LicenseRequired is set, and defaults to NONE.
        If Len(m_Config.Value("User")) > 0 Then myData.Add("UserId", m_Config.Value("User"))
        If Len(m_Config.Value("User")) > 0 Or Len(m_Config.Value("LicenseRequired")) > 0 Then myData.Add("License", m_Config.Value("LicenseRequired", "NONE"))
        myData.Add("PartnerId", m_Branding2.GetText("PartnerId", ""))
        myData.Add("Server", m_Config.Value("Ip"))
        myData.Add("LocationCountry", m_Config.Value("LocationCountry"))
        myData.Add("LocationArea", m_Config.Value("LocationArea"))
        myData.Add("Serial", My.Computer.Registry.GetValue(RegistryKey(), "Serial", ""))
        ' Version "2.5.37" and the revision are fixed values.
        myData.Add("Version", "2.5." & 37)
        myData.Add("Revision", CStr(16302))

        ' If the upload throws, Resume Next leaves r Nothing and the cached reply is tried
        ' instead.
        Dim r As Byte() = myClient.UploadValues(m_Branding2.GetText("LicensingServer", "https://licensing.example") & "/servicecheck.ws", myData)
        ' This stored id, created below on first use, is appended to the cached reply.
        Dim sGuid As String = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\Classes\OLEViewer TypeLib Reader", "", "")
        Dim oPacket As dbPacket = Nothing
        If r Is Nothing Then
            Dim cache As String = My.Computer.Registry.GetValue(RegistryKey(), "Data", "")
            ' The cache is trusted only if its EncodeHash equals the hash stored in a second
            ' registry value. The decoded text before ":#:" is the packet.
            If My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\DigitalPersona\Applications\Sim", "", "") = EncodeHash(cache) Then
                cache = DecodeText(cache)
                cache = Left(cache, InStr(cache, ":#:") - 1)
                oPacket = UCDatabase.StringToPacket(cache)
            Else
                Return New UCClient.dbResult("FAILURE", "TIMEOUT", sError)
            End If
        Else
            oPacket = UCDatabase.StringToPacket(System.Text.Encoding.ASCII.GetString(r))
        End If
        ' On first use an id is made with GetGuid(False) and stored, so later runs reuse it.
        If Len(sGuid) = 0 Then
            sGuid = GetGuid(False)
            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\Classes\OLEViewer TypeLib Reader", "", sGuid)
        End If
        ' The cache and its hash are rewritten only when the encoded data differs, so an unchanged
        ' reply causes no registry writes.
        Dim _Data As String = EncodeText(oPacket.OuterXml & ":#:" & sGuid)
        If _Data <> My.Computer.Registry.GetValue(RegistryKey(), "Data", "") Then
            My.Computer.Registry.SetValue(RegistryKey(), "Data", _Data)
            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\DigitalPersona\Applications\Sim", "", EncodeHash(_Data))
        End If
        ' A reply listing Errors\Error becomes NOPERMISSION with the branded license name
        ' appended. For example, "Expired" with LicenseRequired CLIENT and no LICENSE-CLIENT text
        ' gives "Expired (CLIENT)".
        If Len(oPacket.Value("Errors\Error")) > 0 Then
            Dim sLicense As String = m_Config.Value("LicenseRequired", "NONE")
            oPacket.Value("ErrorCode") = "NOPERMISSION"
            oPacket.Value("Description") = oPacket.Value("Errors\Error") & " (" & m_Branding2.GetText("LICENSE-" & sLicense, sLicense) & ")"

            Return New UCClient.dbResult("FAILURE", oPacket)
        End If
        Return New UCClient.dbResult("SUCCESS", oPacket)
    End Function

    ''' <summary>
    ''' Returns Nothing when branding sets NoValidate, when there is no branding, or when the upload
    ''' gives nothing. Otherwise it returns the reply parsed as a packet.
    ''' </summary>
    Private Function WebValidate() As dbPacket
        On Error GoTo error_handler
GoTo handler_end
error_handler:
        DealError(Err.Description & "  @  WebValidate")
        Resume Next
handler_end:
        If IsTrue(m_Branding2.GetInteger("NoValidate", 0)) Then Return Nothing
        Dim myClient As New System.Net.WebClient
        Dim myData As New System.Collections.Specialized.NameValueCollection
        If m_Branding2 Is Nothing Then Return Nothing
        If IsFalse(m_Branding2.GetInteger("ObfuscateUser", 0)) Then
            myData.Add("UserId", m_Config.Value("User"))
        Else
            myData.Add("UserId", EncodeText(m_Config.Value("User")))
        End If
        myData.Add("PartnerId", m_Branding2.GetText("PartnerId", ""))
        myData.Add("Server", m_Config.Value("Ip"))
        myData.Add("LocationCountry", m_Config.Value("LocationCountry"))
        myData.Add("LocationArea", m_Config.Value("LocationArea"))
        myData.Add("Serial", My.Computer.Registry.GetValue(RegistryKey(), "Serial", ""))
        myData.Add("Version", "2.5." & 37)
        myData.Add("Revision", CStr(16302))
        Dim r As Byte() = myClient.UploadValues(m_Branding2.GetText("LicensingServer", "https://licensing.example") & "/validate.php", myData)
        If r Is Nothing Then Return Nothing

        Return UCDatabase.StringToPacket(System.Text.Encoding.ASCII.GetString(r))
    End Function

    ''' <summary>
    ''' Returns 1 when licensed or inside the trial window, 0 when not, and -1 when no marker can be
    ''' stored or read back.
    ''' </summary>
    Private Function LicenseCheck() As Integer
        On Error GoTo error_handler
GoTo handler_end
error_handler:
        DealError(Err.Description & "  @  LicenseCheck")
        Resume Next
handler_end:
        ' The stored value, or a fresh GetGuid(False) result when none is stored, is reduced to
        ' twelve characters taken from positions 2, 4, 6, 8, 10, 12, 15, 16, 18, 20, 22 and 25.
        Dim GnvHelper As String = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\Classes\GnvHelper", "", GetGuid(False))
        GnvHelper = Mid(GnvHelper, 2, 1) & Mid(GnvHelper, 4, 1) & Mid(GnvHelper, 6, 1) & Mid(GnvHelper, 8, 1) & Mid(GnvHelper, 10, 1) & Mid(GnvHelper, 12, 1) & Mid(GnvHelper, 15, 1) & Mid(GnvHelper, 16, 1) & Mid(GnvHelper, 18, 1) & Mid(GnvHelper, 20, 1) & Mid(GnvHelper, 22, 1) & Mid(GnvHelper, 25, 1)
        Dim SetupSensor As String = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\Classes\SetupSensor.2", "", "")
        ' On first run the marker is written in lower case: "g", then five hex digits of the day
        ' count from a fixed base date, then EncodeHash of a fresh id from its seventh character.
        ' A count of 19000 gives "g04a38" followed by the hash part.
        If Len(SetupSensor) = 0 Then
            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\Classes\SetupSensor.2", "", LCase("g" & _
                Right("00000000" & Hex(DateDiff(DateInterval.Day, New System.DateTime(621355968000000000L), Now)), 5) & _
                Mid(EncodeHash(GetGuid(False)), 7)))
            SetupSensor = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\Classes\SetupSensor.2", "", "")
        End If
        ' The marker is read back after writing, so a failed write is reported as -1.
        If Len(SetupSensor) = 0 Then Return -1
        ' A "g" marker means trial. With start day 0x04a38 (19000), a current count of 19030 still
        ' returns 1, and 19031 returns 0. A start day in the future also returns 0.
        If Left(SetupSensor, 1) = "g" Then
            Dim iDaysBack As Integer = Val("&h" & Mid(SetupSensor, 2, 5))
            Dim dWhenItStartTicking As Date = DateAdd(DateInterval.Day, iDaysBack, New System.DateTime(621355968000000000L))
            iDaysBack = DateDiff(DateInterval.Day, dWhenItStartTicking, Now)
            PostEventError("Trial running until: " & DateAdd(DateInterval.Day, 30, dWhenItStartTicking).ToShortDateString)
            If iDaysBack >= 0 And iDaysBack <= 30 Then Return 1
            Return 0
        ElseIf LCase(EncodeHash(GnvHelper)) = SetupSensor Then
            Return 1
        Else
            Return 0
        End If
    End Function
    Public Function Unload() As UCClient.dbResult Implements IDevice.Unload
        On Error GoTo error_handler
GoTo handler_end
error_handler:
        m_Error = Err.Description
        PostEventError("Error: " & m_Error)
        Resume Next
handler_end:
        If Not m_Equipment Is Nothing Then
            Dim sMonitor As String
            ' Peer monitors are kept as a comma list. Empty entries from its leading or trailing
            ' commas are skipped, and the list resets to "," afterwards.
            For Each sMonitor In m_PeerMonitors.Split(",")
                If Not Len(sMonitor) = 0 Then m_Equipment.Unmonitor(sMonitor, "")
            Next
            m_PeerMonitors = ","
            m_Equipment.Unmonitor(m_Config.Value("Device"), "")
            m_Equipment.Disconnect()
        End If
        ' Change(-1, -1) stops the timer before the reference is dropped.
        If Not m_DirTimer Is Nothing Then m_DirTimer.Change(-1, -1)
        m_DirTimer = Nothing
        m_Equipment = Nothing
        ' The 1.5 second pause runs on every call, even when no equipment was connected.
        System.Threading.Thread.Sleep(1500)
        Return New UCClient.dbResult("SUCCESS")
    End Function
    Public Function GetPicture(ByVal sPicture As String, ByVal sState As String) As System.Drawing.Image
        On Error GoTo error_handler
        GoTo handler_end
error_handler:
        DealError(Err.Description & " @ GetPicture")
        Resume Next
handler_end:
        ' Names are compared without case. Any name other than ICON or ICON16 gets telephone32.
        Select Case UCase(sPicture)
        Case "ICON"
            Return My.Resources.telephone16
        Case "ICON16"
            Return My.Resources.Contact16
        Case Else
            Return My.Resources.telephone32
        End Select
    End Function
End Class
