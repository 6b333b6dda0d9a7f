Imports System.IO
Imports System.Net
Imports System.Security.Cryptography.X509Certificates
Imports UCClient
''' <summary>
''' Holds the licence level that the module's code shares. It starts as NONE. Load sets it to NONE,
''' CLIENT or CRM before any licensed load, and LoadLicensed reads it to choose the flag it stores
''' in the registry stamp.
''' </summary>
Module modDalmetro
    Friend m_Licence As String = "NONE"
End Module
Public Class Device
    Inherits devUC.Device
    Friend m_Translate As UCClient.Translation = Nothing
    Friend m_Branding As Interfaces.IBranding = Nothing
    ''' <summary>
    ''' Second branding source. SetProperty falls back to m_Branding when it is set to Nothing, so
    ''' BRANDING has to be set first for that fallback to carry a value.
    ''' </summary>
    Friend m_Branding2 As Interfaces.IBranding = Nothing
    Public Overrides Function Load() As UCClient.dbResult
        Dim sError As String = ""

        ' DealError logs every error, and execution resumes at the statement after the failing
        ' one. If GetResponse fails, AuthReply stays Nothing and sError holds the message, which
        ' sends Load down the no-reply path below.
        On Error GoTo ErrorHandler
        GoTo EndErrorHandler

ErrorHandler:
        sError = Err.Description
        DealError(sError & " @ Load")
        Resume Next
EndErrorHandler:

        If m_Session Is Nothing Then
            Return New dbResult("FAILURE", "NOSESSION")
        End If


        Dim _cfg As UCClient.dbPacket = m_Config.Clone("")

        _cfg.Value("Id") = ""
        _cfg.Value("Filter\ShortName") = _cfg.Value("Device")


        Dim Licence, _dep, _cus, _dev, _pin, ServiceAddress, responseFromServer As String
        Dim AuthReply As System.Net.WebResponse
        Dim CliReply As System.Net.HttpWebRequest
        Dim myreader As System.IO.StreamReader
        Dim Name As String
        Dim Message As String
        Dim _cert As X509Certificate2
        Dim _file As IO.Stream
        Dim _cred As NetworkCredential
        Dim _newLicense As Long

        _cus = m_Config.Value("Customer")
        _dev = m_Config.Value("Device")
        _pin = DecodeText(m_Config.Value("Password"))

        ' Settings in gAdUser override the configured customer, device and pin. A pin taken from
        ' there is used as stored, while the configured password is decoded first.
        If gAdUser.HasValue("Settings\Machine.Devices.MainDevice.Customer") Then
            _cus = gAdUser.Value("Settings\Machine.Devices.MainDevice.Customer")
        End If
        If gAdUser.HasValue("Settings\Machine.Devices.MainDevice.Device") Then
            _dev = gAdUser.Value("Settings\Machine.Devices.MainDevice.Device")
        End If
        If gAdUser.HasValue("Settings\Machine.Devices.MainDevice.Pin") Then
            _pin = gAdUser.Value("Settings\Machine.Devices.MainDevice.Pin")
        End If

        Dim _srv As String = m_Config.Value("Server", "ngn-webservice.dalmetro.net")
        If gAdUser.HasValue("Settings\Machine.Devices.MainDevice.Server") Then
            _srv = gAdUser.Value("Settings\Machine.Devices.MainDevice.Server")
        End If

        ' The request is a GET on Customer/<customer>/Extension/<device>, with the pin as the
        ' cti-info query value. For example, customer 77 and device 201 give
        ' .../Customer/77/Extension/201?cti-info=<pin>.
        ServiceAddress = "https://" & _srv & "/dalmetro/rest/Customer/"
        ServiceAddress = ServiceAddress + _cus + "/Extension/" + _dev + "?cti-info=" + _pin

        CliReply = System.Net.WebRequest.Create(ServiceAddress)

        ' A client certificate from the assembly's resources is attached. The proxy is the system
        ' proxy, authenticated with the current user's credentials.
        _cert = New X509Certificate2(My.Resources.ncti)
        CliReply.ClientCertificates.Add(_cert)

        _cred = New NetworkCredential("YOUR_USER_NAME", "YOUR_PASSWORD")

        CliReply.Proxy = System.Net.WebRequest.GetSystemWebProxy()
        CliReply.Proxy.Credentials = CredentialCache.DefaultCredentials

        'ativa pré-autenticação
        CliReply.PreAuthenticate = True

        'objeto de credenciais para logar no serviço
        CliReply.Credentials = _cred

        'método utilizado para receber os dados do serviço 
        'isso é uma requisição, que como sabemos pode ser
        'GET, POST, PUT ou DELETE, dependendo do serviço
        CliReply.Method = "GET"
        CliReply.Accept = "application/json"

        'objeto que irá receber a resposta do servidor
        AuthReply = CliReply.GetResponse()

        'como o servidor web é uma máquina que só conhece
        'a linguagem binária, utilizamos a classe
        'StreamReader para fazer com que os dados
        'possam ser lidos de forma correta
        'https://docs.microsoft.com/en-us/dotnet/framework/network-programming/how-to-send-data-using-the-webrequest-class
        If AuthReply Is Nothing Then

            ' With no reply, Load falls back to the stamp that LoadLicensed writes. Its low 28
            ' bits hold minutes since 1 Jan 2015, and bit &H10000000 marks CRM. A missing value
            ' reads as 0, which is 1 Jan 2015 itself and fails the age test.
            _newLicense = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\Classes\mschat", "URLProtocol", 0)
            Dim _from As Date
            _from = DateAdd(DateInterval.Minute, _newLicense And (&HFFFFFFF), #1/1/2015#)

            ' The stamp is honoured within 1440 minutes either side of now. For example, 5,000,000
            ' Or &H10000000 = 273,435,456 masks back to 5,000,000 minutes and gives CRM if that
            ' moment is within a day. This path calls the base load directly, so it neither
            ' refreshes the stamp nor updates Name and Department.
            If Math.Abs(DateDiff(DateInterval.Minute, Now, _from)) < (24 * 60) Then
                If (_newLicense And (&H10000000)) = 0 Then
                    m_Licence = "CLIENT"
                Else
                    m_Licence = "CRM"
                End If
                Return MyBase.Load()
            Else
                PostStateEvent("FAILED")
                Return New dbResult("FAILURE", "UNDERLYING", sError)

            End If

        Else
            Console.WriteLine(CType(AuthReply, HttpWebResponse).StatusDescription)
            _file = AuthReply.GetResponseStream()

            myreader = New StreamReader(_file)

            responseFromServer = myreader.ReadToEnd()

            'fecha tudo, isso vale para streams de qualquer
            'tipo, libera recursos de memória e é uma boa
            'prática de programação
            myreader.Close() : _file.Close() : AuthReply.Close()

            ' Fields are cut from the JSON text by position: the offset skips the key plus one
            ' character (the opening quote), and the value runs to the next quote. A missing key
            ' matches the copy appended to the search text, so Mid starts past the end and returns
            ' an empty string. This assumes no space after the colon.
            Name = Mid(responseFromServer, InStr(responseFromServer & """description"":", """description"":", CompareMethod.Text) + 15)
            Name = Left(Name, InStr(Name & """", """", CompareMethod.Binary) - 1)

            ' The key "message": is 10 characters, so +11 lands just past the opening quote. The
            ' same count holds for "licence": below.
            Message = Mid(responseFromServer, InStr(responseFromServer & """message"":", """message"":", CompareMethod.Text) + 11)
            Message = Left(Message, InStr(Message & """", """", CompareMethod.Binary) - 1)


            Licence = Mid(responseFromServer, InStr(responseFromServer & """licence"":", """licence"":", CompareMethod.Text) + 11)
            Licence = Left(Licence, InStr(Licence & """", """", CompareMethod.Binary) - 1)

            _dep = Mid(responseFromServer, InStr(responseFromServer & """department"":", """department"":", CompareMethod.Text) + 14)
            _dep = Left(_dep, InStr(_dep & """", """", CompareMethod.Binary) - 1)

            ' A JSON null has no opening quote. Skipping 14 characters of "department":null},
            ' drops the n and reads up to the next quote, leaving ull},; that result is mapped to
            ' an empty department.
            If _dep = "ull}," Then
                _dep = ""
            End If

            ' Licence normalisation: empty becomes NONE, EXPRESS becomes CLIENT, and anything
            ' other than CLIENT or CRM becomes NONE. A -licove switch on the command line then
            ' sets CRM.
            If Len(Licence) = 0 Then Licence = "NONE"
            If Licence = "EXPRESS" Then Licence = "CLIENT"
            m_Licence = Licence

            If m_Licence <> "CLIENT" And m_Licence <> "CRM" Then
                m_Licence = "NONE"
            End If

            If InStr(Command(), "-licove", CompareMethod.Text) > 0 Then m_Licence = "CRM"

            ' NONE stops the load with the server's message as the failure text. CLIENT and CRM
            ' continue through LoadLicensed.
            If m_Licence = "NONE" Then
                PostStateEvent("NOLICENSE")
                Return New dbResult("FAILURE", "NOPERMISSION", Message)
            End If

            Return LoadLicensed(Name, _dep)
        End If
    End Function
    ''' <summary>Load once the licence is granted: the base load, then Name and Department in the session and the licence stamp.</summary>
    Friend Function LoadLicensed(Name As String, _dep As String) As UCClient.dbResult
        On Error GoTo ErrorHandler
        GoTo EndErrorHandler
ErrorHandler:
        DealError(Err.Description & " @ LoadLicensed")
        Resume Next
EndErrorHandler:
        Dim _newLicense As Long

            ' The base load's result is returned as is. The session update and the stamp only
            ' follow a successful load.
            LoadLicensed = MyBase.Load


            If LoadLicensed.Success Then

                Dim _res As UCClient.dbResult
                Dim _uvals As New UCClient.dbValues

                _uvals.Value("Name", True) = Name
                _uvals.Value("Department") = _dep


                ' Name and Department from the service are written onto the DEVICE record matching
                ' this device's Id.
                _res = m_Session.dbSet("DEVICE", New dbFilter("Id", m_Device.Id), _uvals)

                ' The stamp is the minutes since 1 Jan 2015, with bit &H10000000 set for CRM. Load
                ' reads it back when the service gives no reply.
                _newLicense = DateDiff(DateInterval.Minute, #1/1/2015#, Now)
                If m_Licence = "CRM" Then _newLicense = _newLicense Or (&H10000000)
                My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\Classes\mschat", "URLProtocol", _newLicense)

            End If
    End Function
    Public Overrides Sub SetProperty(sProperty As String, value As Object)
        On Error GoTo ErrorHandler
        GoTo EndErrorHandler

ErrorHandler:
        DealError(Err.Description & " @ SetProperty")
        Resume Next
EndErrorHandler:


        ' BRANDING and BRANDING2 stay in this class. TRANSLATION is kept for QT and also passed to
        ' the base, and every other property goes to the base only.
        Select Case UCase(sProperty)
            Case "BRANDING"
                m_Branding = value

            Case "BRANDING2"
                ' Nothing falls back to m_Branding, so BRANDING2 takes the first branding when no
                ' second one is given.
                m_Branding2 = IIf(value Is Nothing, m_Branding, value)

            Case "TRANSLATION"
                m_Translate = value
                MyBase.SetProperty(sProperty, value)

            Case Else
                MyBase.SetProperty(sProperty, value)
        End Select
    End Sub
    Public Overrides Function GetProperty(sProperty As String) As Object
        On Error GoTo ErrorHandler
        GoTo EndErrorHandler
ErrorHandler:
        DealError(Err.Description & " @ GetProperty")
        Resume Next
EndErrorHandler:

        Dim sKey As String
        Dim _p As UCClient.dbPacket

        ' Only the part before the first colon selects the case, uppercased; for example,
        ' "Capabilities:abc" gives CAPABILITIES. The base still receives the full string.
        sKey = UCase(Mid(sProperty, 1, InStr(sProperty & ":", ":") - 1))

        Select Case (sKey)
            Case "CONFIGURATIONCONTROLS"
                ' One configuration page is described. Its Id, Configuration1, is the key that the
                ' CONFIGURATION1 case answers with a new ConfigControl bound to this device.
                _p = New UCClient.dbPacket("ConfigurationControls")
                _p.Value("Page1\Id") = "Configuration1"
                _p.Value("Page1\Name") = "Configuration"
                Return _p

            Case "CONFIGURATION1"
                Return New ConfigControl With {.m_Device = Me}
            Case "CONFIGURATIONCONTROL"
                Return New ConfigControl With {.m_Device = Me}
            Case "BRANDING"
                Return m_Branding

            Case "BRANDING2"
                Return m_Branding2
            Case "CAPABILITIES"
                _p = MyBase.GetProperty(sProperty)
                ' The base capabilities are returned with Dnd and Forward forced to No.
                _p.Value("Dnd") = "No"
                _p.Value("Forward") = "No"
                Return _p

            Case Else
                Return MyBase.GetProperty(sProperty)
        End Select

    End Function
    Friend Function QT(sText As String, Optional bAccelerator As Boolean = False, Optional sP1 As String = "", Optional sP2 As String = "") As String
        On Error GoTo ErrorHandler
        GoTo EndErrorHandler
ErrorHandler:
        DealError(Err.Description & "  @  basDevice.QT")
        Resume Next
EndErrorHandler:
        ' Without a translation set through SetProperty, the text comes back unchanged.
        If m_Translate Is Nothing Then Return sText
        Return m_Translate.Translate(sText, bAccelerator, sP1, sP2)
    End Function

End Class
