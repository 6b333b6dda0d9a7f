' Answers and applies named settings for a softphone device, and supplies peer lookups, outgoing
' calls and dial-prefix handling. GetProperty and SetProperty branch on an upper-cased key. Many
' keys go first to m_DevUc when that object exists, and the local fallback is used only when it is
' Nothing. Every public method uses the same error pattern: a jump skips over the handler, and any
' runtime error is logged through DealError before Resume Next carries on at the statement after
' the one that failed. MakeCall registers each new call through PostConnection, so it appears in
' the CONNECTIONS snapshot.
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Management
Imports System.Management.Instrumentation
Imports UCClient
Imports UCClient.dbLib
Imports NAudio.Wave
Imports devSip.PortSIP


Partial Public Class Device
    Implements UCClient.Interfaces.IDeviceTelephony
    Implements UCClient.Interfaces.IDeviceMessaging
    Implements UCClient.Interfaces.IDevicePeers
    Implements UCClient.Interfaces.IDeviceContacts
    Implements UCClient.Interfaces.IDeviceVideo
    Implements devSip.PortSIP.SIPCallbackEvents
    Implements UCClient.Interfaces.IDevice
    Public Function GetProperty(sProperty As String) As Object Implements UCClient.Interfaces.IComponent.GetProperty
        On Error GoTo ErrorHandler
        GoTo PropertyProcessing
ErrorHandler:
        DealError(Err.Description & " @ GetProperty")
        Resume Next
PropertyProcessing:
        ' The key is the text before the first colon. Adding ":" to the end guarantees a match:
        ' "Log" gives InStr("Log:", ":") = 4 and so Left(…, 3) = "Log", while "Areas:44" gives
        ' "AREAS" and leaves ":44" as an argument.
        Select Case UCase(Left(sProperty, InStr(sProperty & ":", ":") - 1))
            Case "SIPLOG"
                Return gSipLog
            Case "AUDIODEVICES"
                ' Builds an AudioDevices packet with two Device children typed IN and OUT. Each is
                ' filled by AddAudioDevices through the packet returned by Append, with True for
                ' the input side and False for the output side.
                Dim AudioDevices As New dbPacket("AudioDevices")
                Dim AudioDevice As New dbPacket("Device")
                AudioDevice.Value("Type") = "IN"
                AddAudioDevices(AudioDevices.Append(AudioDevice), True)
                AudioDevice = New dbPacket("Device")
                AudioDevice.Value("Type") = "OUT"
                AddAudioDevices(AudioDevices.Append(AudioDevice), False)
                Return AudioDevices
            Case "AUDIOCONFIGURATION"
                ' The audio dialog on this account's audio settings; its packet, or Nothing when cancelled.
                Dim frmAudio As New frmConfigAudio With {.Config = m_AudioConfig, .m_Device = Me}
                If frmAudio.ShowDialog() <> Windows.Forms.DialogResult.OK Then Return Nothing
                ' Stores the accepted packet through SetProperty before returning it, so
                ' m_AudioConfig holds the confirmed settings.
                SetProperty("Audio", frmAudio.Config)
                Return frmAudio.Config
            Case "DEVICESELECT"
                Dim frmSelect As New frmSelectDevice
                ' Strips the key, so "DeviceSelect:a:b" becomes "a:b". The next line then passes
                ' "a" and "b" to SelectDevices. With no second colon, the second argument is
                ' empty.
                sProperty = Mid(sProperty, InStr(sProperty & ":", ":") + 1)
                Return frmSelect.SelectDevices(Left(sProperty, InStr(sProperty & ":", ":") - 1), Mid(sProperty, InStr(sProperty & ":", ":") + 1))
            Case "ACTIONPICTURE"
                Return "Contact16"
            Case "CONFIGURATION"
                ' With no configuration loaded, returns a new empty packet and does not stamp the
                ' Id.
                If m_Config Is Nothing Then Return New dbPacket("Configuration")
                m_Config.Value("Id") = m_Id
                Return m_Config
            Case "CONFIGURATIONCONTROLS"
                Dim Controls As New dbPacket("ConfigurationControls")
                Controls.Value("Page1\Id") = "Configuration1"
                Controls.Value("Page1\Name") = "Configuration"
                Return Controls
            Case "CONFIGURATION1"
                Return New ConfigControl2 With {.m_Device = Me}
            Case "CONFIGURATIONCONTROL"
                ' A non-empty m_PbxSip chooses the second configuration control; otherwise the
                ' basic one is used.
                If Len(m_PbxSip) > 0 Then
                    Return New ConfigControl2 With {.m_Device = Me}
                Else
                    Return New ConfigControl With {.m_Device = Me}
                End If
            Case "SETTINGS"
                Return New dbPacket("Settings")
            Case "LOCALINFORMATION"
                If (m_DevUc IsNot Nothing) Then
                    Return m_DevUc.GetProperty(sProperty)
                End If
                Return New dbPacket("LocalInformation")
            Case "FEATURES"
                If (m_DevUc IsNot Nothing) Then
                    Return m_DevUc.GetProperty(sProperty)
                End If
                Return New dbPacket("Features")
            Case "CAPABILITIES"
                Dim Features As dbPacket
                ' When m_DevUc exists, its packet is the base and only Deflect, Dtmf and
                ' Conference are overridden. Otherwise the flags are set on
                ' m_Capabilities.Clone("Capabilities").
                If (m_DevUc IsNot Nothing) Then
                    Features = CType(m_DevUc.GetProperty(sProperty), dbPacket)
                    Features.Value("Deflect") = IIf(m_CanDeflect, "Yes", "No")
                    Features.Value("Dtmf") = "Yes"
                    Features.Value("Conference") = "No"
                Else
                    Features = m_Capabilities.Clone("Capabilities")
                    Features.Value("BlindTransfer") = "Yes"
                    Features.Value("Pickup") = "No"
                    Features.Value("Forward") = "No"
                    Features.Value("Dnd") = "No"
                    Features.Value("Configuration") = "Yes"
                    Features.Value("Deflect") = IIf(m_CanDeflect, "Yes", "No")
                    Features.Value("LocalInfo") = "Yes"
                    Features.Value("FirstParty") = "Yes"
                    If Not m_Branding2 Is Nothing Then
                        ' FirstParty becomes "No" when the branding supplies a non-empty PbxSip
                        ' text, and stays "Yes" when that text is empty.
                        Features.Value("FirstParty") = IIf(Len(m_Branding2.GetText("PbxSip", "")) = 0, "Yes", "No")
                    End If
                    Features.Value("Extensions") = "Yes"
                    Features.Value("Agents") = "No"
                    Features.Value("Recording") = "Yes"
                    Features.Value("Time") = "No"
                    Features.Value("History") = "Yes"
                    Features.Value("Messages") = "No"
                    Features.Value("CallFeature") = "No"
                    Features.Value("Conference") = "No"
                End If
                ' Video and Volume are set last, so they hold for both branches.
                Features.Value("Video") = "No"
                Features.Value("Volume") = "Yes"
                Return Features
            Case "PEERTYPES"
                If (m_DevUc IsNot Nothing) Then
                    Return m_DevUc.GetProperty(sProperty)
                End If
                Dim types As New dbPacket("PeerTypes")
                types.Value("PeerType1\ShortName") = "Extension"
                types.Value("PeerType1\Name") = "Extension"
                Return types
            Case "SESSION"
                If (m_DevUc IsNot Nothing) Then
                    Return m_DevUc.GetProperty(sProperty)
                End If
                Return Nothing
            Case "LOG"
                Return m_Log
            Case "CONNECTIONS"
                Dim res As New dbPacket("Connections")
                ' Holding m_ConnectionsLock keeps Connections from changing while it is walked.
                ' Entries that are Nothing or have an empty Id are skipped. Each kept one is
                ' passed through Clone and AddCallActions before it is appended.
                SyncLock m_ConnectionsLock
                    For Each Connection As Connection In Connections
                        If Not Connection Is Nothing AndAlso Len(Connection.Id) > 0 Then
                            Dim Child As dbPacket = Connection.Clone("")
                            AddCallActions(Child)
                            res.Append(Child)
                        End If
                    Next
                End SyncLock
                Return res
            Case "SHORTNAME"
                Return "devSIP.Device"
            Case "TYPE"
                Return "Device"
            Case "NAME"
                Return "Softphone"
            Case "ABNAME"
                Return "Contacts"
            Case "DISPLAYNAME"
                If (m_DevUc IsNot Nothing) Then
                    Return m_DevUc.GetProperty(sProperty)
                End If
                ' A non-empty PairedDeviceId gives the translated "Softphone" title. Otherwise the
                ' Name is read from local data, with m_Display as the second argument.
                If (Len(m_Config.Value("PairedDeviceId")) > 0) Then
                    Return QT("Softphone", False, "", "")
                End If
                Return m_LocalData.Value("Name", m_Display)
            Case "ERROR"
                Return m_Error
            Case "DATA"
                If (m_DevUc IsNot Nothing) Then
                    Return m_DevUc.GetProperty(sProperty)
                End If
                ' Writes the current m_State into m_LocalData, so the returned packet reports the
                ' state at the time of the call.
                m_LocalData.Value("State") = m_State
                Return m_LocalData
            Case "COUNTRIES"
                Dim res As New dbPacket("Countries")
                Dim sAreaLibrary As String = gCurrPath
                Dim dbAreaLibrary As New Mono.Data.Sqlite.SqliteConnection
                Dim cmdLibrary As Mono.Data.Sqlite.SqliteCommand
                Dim drLibrary As Mono.Data.Sqlite.SqliteDataReader
                Dim child As dbPacket
                ' Both branches use the same Areas.lib file under gCurrPath, whatever the process
                ' bitness.
                If System.Environment.Is64BitProcess Then
                    dbAreaLibrary.ConnectionString = "Data Source=" & sAreaLibrary & "Areas.lib"
                Else
                    dbAreaLibrary.ConnectionString = "Data Source=" & sAreaLibrary & "Areas.lib"
                End If
                dbAreaLibrary.Open()
                ' Each row becomes a child with Id and a "Code - Name" label. The rows come in
                ' name order.
                cmdLibrary = New Mono.Data.Sqlite.SqliteCommand("SELECT * FROM Country order by name", dbAreaLibrary)
                drLibrary = cmdLibrary.ExecuteReader()
                If (Not (drLibrary Is Nothing)) Then
                    While (drLibrary.Read())
                        child = New dbPacket
                        child.Value("Id") = drLibrary("Id")
                        child.Value("Name") = drLibrary("Code") & " - " & drLibrary("Name")
                        res.Append(child)
                    End While
                    drLibrary.Close()
                Else
                    AppendLog("Areas.lib not available", "")
                End If
                dbAreaLibrary.Close()
                Return res
            Case "AREAS"
                Dim res As New dbPacket("Areas")
                Dim sAreaLibrary As String = gCurrPath
                Dim dbAreaLibrary As New Mono.Data.Sqlite.SqliteConnection
                Dim cmdLibrary As Mono.Data.Sqlite.SqliteCommand
                Dim drLibrary As Mono.Data.Sqlite.SqliteDataReader
                Dim lCountryId As Integer
                Dim child As dbPacket
                ' The country id follows the colon, so "Areas:44" gives 44. Val returns 0 when
                ' that text is not numeric.
                lCountryId = CInt(Val(Mid(sProperty, InStr(sProperty & ":", ":") + 1)))
                If System.Environment.Is64BitProcess Then
                    dbAreaLibrary.ConnectionString = "Data Source=" & sAreaLibrary & "Areas.lib"
                Else
                    dbAreaLibrary.ConnectionString = "Data Source=" & sAreaLibrary & "Areas.lib"
                End If
                dbAreaLibrary.Open()
                ' Lists only geographic areas of that country, ordered by area name, with the same
                ' "Code - Name" labels as COUNTRIES.
                cmdLibrary = New Mono.Data.Sqlite.SqliteCommand("SELECT Area.* FROM Area inner join Country on Area.CountryId=Country.Id where Country.Id=" & lCountryId & " and not NonGeographic order by Area.Name", dbAreaLibrary)
                drLibrary = cmdLibrary.ExecuteReader()
                If (Not (drLibrary Is Nothing)) Then
                    While (drLibrary.Read())
                        child = New dbPacket
                        child.Value("Id") = drLibrary("Id")
                        child.Value("Name") = drLibrary("Code") & " - " & drLibrary("Name")
                        res.Append(child)
                    End While
                    drLibrary.Close()
                Else
                    AppendLog("Areas.lib not available", "")
                End If
                dbAreaLibrary.Close()
                Return res
            ' These video keys produce no value and fall through to the Return Nothing after the
            ' Select.
            Case "LOCALVIDEOCONTROL", "REMOTEVIDEOCONTROL"
            Case "LOCATION"
                Return m_Location.Clone("Location")
            Case Else
                If (m_DevUc IsNot Nothing) Then
                    Return m_DevUc.GetProperty(sProperty)
                End If
                If Not (m_LocalData Is Nothing) Then
                    ' An unknown key is looked up in local data using the whole string, colon
                    ' suffix included. When there is no local data, the result is "".
                    Return m_LocalData.Value(sProperty)
                End If
                Return ""
        End Select
        Return Nothing
    End Function
    Public Sub SetProperty(sProperty As String, value As Object) Implements UCClient.Interfaces.IComponent.SetProperty
        On Error GoTo ErrorHandler
        GoTo PropertyProcessing
ErrorHandler:
        DealError(Err.Description & " @ SetProperty")
        Resume Next
PropertyProcessing:
        ' Unlike GetProperty, the full key is compared, with no colon splitting.
        Select Case UCase(sProperty)
            Case "BRANDING"
                m_Branding = CType(value, UCClient.Interfaces.IBranding)
                Return
            Case "BRANDING2"
                ' A Nothing value falls back to m_Branding, and so does a branding whose Id is
                ' "BRANDNONE".
                m_Branding2 = CType(IIf(value Is Nothing, m_Branding, value), UCClient.Interfaces.IBranding)
                If UCase(m_Branding2.Id) = "BRANDNONE" Then m_Branding2 = m_Branding
                Return
            Case "TRANSLATION"
                m_Translate = CType(value, UCClient.Translation)
                gTranslate = CType(value, UCClient.Translation)
                ' The translation is kept both on the instance and in the shared gTranslate, and
                ' is forwarded to m_DevUc as well.
                If (m_DevUc IsNot Nothing) Then
                    m_DevUc.SetProperty(sProperty, value)
                End If
                Return
            Case "AUDIO"
                m_AudioConfig = CType(value, dbPacket)
                ' A Nothing value is replaced with a new packet, so m_AudioConfig is never left
                ' Nothing by this setter.
                If m_AudioConfig Is Nothing Then m_AudioConfig = New dbPacket
                Return
            Case "MICROPHONEVOLUME"
                ' Converts a 0–100 percentage to the 0–255 scale. For example, 50 gives
                ' CInt(127.5) = 128, because VB rounds halves to even.
                m_sdkLib.setMicVolume(CInt(value * 255 / 100))
                Return
            Case "SPEAKERVOLUME"
                m_sdkLib.setSpeakerVolume(CInt(value * 255 / 100))
                Return
            Case "SESSION"
                Return
        End Select
        ' Only keys that no case above matched reach this point, since each case returns. They are
        ' then forwarded to m_DevUc when it exists.
        If (m_DevUc IsNot Nothing) Then
            m_DevUc.SetProperty(sProperty, value)
        End If
    End Sub
    Public Function GetPeer(sId As String) As UCClient.dbPacket Implements UCClient.Interfaces.IDevicePeers.GetPeer
        On Error GoTo ErrorHandler
        GoTo PropertyProcessing
ErrorHandler:
        DealError(Err.Description & " @ GetPeer")
        Resume Next
PropertyProcessing:
        If (m_DevUc IsNot Nothing) Then
            Return m_DevUc.GetPeer(sId)
        End If

        ' Without m_DevUc, a peer is built from the id alone. Id, CurrentTel and ShortName all
        ' equal sId, and Name is "Extension " followed by the id.
        Dim Peer As New dbPacket("Peer")
        Peer.Value("Id") = sId
        Peer.Value("CurrentTel") = sId
        Peer.Value("ShortName") = sId
        Peer.Value("Name") = "Extension " & sId


        Return Peer
    End Function
    Public Function GetPeers(Filter As dbPacket) As UCClient.dbPacket Implements UCClient.Interfaces.IDevicePeers.GetPeers
        On Error GoTo ErrorHandler
        GoTo PropertyProcessing
ErrorHandler:
        DealError(Err.Description & " @ GetPeers")
        Resume Next
PropertyProcessing:
        If (m_DevUc IsNot Nothing) Then
            Return m_DevUc.GetPeers(Filter)
        End If

        Dim res As New dbPacket("Peers")
        ' Without m_DevUc, the list is empty unless the command line contains "-beta" (compared
        ' without regard to case). In that case four fixed sample peers are returned. Filter is
        ' not used on this path.
        If InStr(Command(), "-beta", CompareMethod.Text) > 0 Then
            res.Append(New dbPacket("Peer", "Id=201,CurrentTel=201,Name=Andy"))
            res.Append(New dbPacket("Peer", "Id=202,CurrentTel=202,Name=Ben"))
            res.Append(New dbPacket("Peer", "Id=203,CurrentTel=203,Name=Charlie"))
            res.Append(New dbPacket("Peer", "Id=204,CurrentTel=204,Name=Dave"))
        End If
        Return res
    End Function
    Public Function MakeCall(sOrigNumber As String, Optional sCustom As String = "") As UCClient.dbResult Implements UCClient.Interfaces.IDeviceTelephony.MakeCall
        Dim CallId As Integer
        Dim Tel As String
        On Error GoTo ErrorHandler
        GoTo PropertyProcessing
ErrorHandler:
        DealError(Err.Description & " @ devSIP.MakeCall(" & sOrigNumber & ")")
        Resume Next
PropertyProcessing:
        ' ExternalNo produces the number to dial. An empty result fails with NODESTINATION before
        ' the SDK is called.
        Tel = ExternalNo(sOrigNumber)
        If Len(Tel) = 0 Then
            Return New dbResult("FAILURE", "NODESTINATION")
        Else
            ' The SDK call returns the call id. Only a positive id counts as success. If this line
            ' raises an error, CallId keeps its default of 0 after Resume Next and the method
            ' reports UNDERLYING.
            CallId = m_sdkLib.call(Tel, True, False)
        End If
        If CallId > 0 Then
            Dim myCallInfo As New dbPacket
            myCallInfo.Value("CallId") = CallId
            ' Records the call as DIALING from m_Extension to Tel, keyed by the call id, so it
            ' appears among the connections before any further events arrive.
            PostConnection(CStr(CallId), "DIALING", m_Extension, "", Tel, "")
            Return New dbResult("SUCCESS", myCallInfo)
        Else
            Return New dbResult("FAILURE", "UNDERLYING")
        End If

    End Function

    Private Function OutboundTel(sNumber As String) As String
        On Error GoTo ErrorHandler
        GoTo PropertyProcessing
ErrorHandler:
        DealError(Err.Description & " @ devSIP.OutboundTel(" & sNumber & ")")
        Resume Next
PropertyProcessing:
        ' Only numbers longer than m_MaxExtLength get the trunk prefix, so internal extensions are
        ' left as they are. Take m_MaxExtLength 4, a trunk code "9" and a country access code "0":
        ' then "01234567" becomes "901234567". When the trunk code equals the country access code,
        ' the prefix is always added. Otherwise it is skipped when the number already starts with
        ' it, so "901234567" is returned unchanged.
        If Len(sNumber) > m_MaxExtLength Then
            If m_TrunkAccess = m_Location.Value("Country\StdAccess") Then
                sNumber = m_TrunkAccess & sNumber
            Else
                If Left(sNumber, Len(m_TrunkAccess)) <> m_TrunkAccess Then
                    sNumber = m_TrunkAccess & sNumber
                End If
            End If
        End If
        Return sNumber
    End Function
End Class
