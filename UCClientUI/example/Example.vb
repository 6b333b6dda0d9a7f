''' <summary>
''' Does the host program's part for the UCClientUI controls: loads two telephony accounts through
''' UCClient.Device, starts a session, and shows a form with the dial-device chooser, the speaker and
''' microphone volume controls and the tray menu (also opened from a button, for screens without a
''' tray). What the controls report is listed on the form.
''' </summary>
Module Example
    ''' <summary>
    ''' WithEvents lets m_Tray_DoAction below receive the menu's DoAction through its Handles
    ''' clause. The same object is shown from the button and hidden again after the form closes.
    ''' </summary>
    Private WithEvents m_Tray As New UCClientUI.TrayMenu
    ''' <summary>
    ''' Log inserts at index 0, so the newest report is always at the top of this list.
    ''' </summary>
    Private m_Log As New ListBox With {.Dock = DockStyle.Bottom, .Height = 150}

    Sub Main()
        Application.EnableVisualStyles()
        ' Both accounts name this program's own file as Dll and ExampleLine as Class, so the
        ' telephony accounts come from the class defined below.
        Dim sExe As String = IO.Path.GetFileName(GetType(Example).Assembly.Location)
        Dim xConfig As New dbPacket("Accounts")
        ' Each Account packet is built from a "Name=Value,..." string. ExampleLine.Initialize
        ' takes its Id from the "Id" value, and GetProperty("DisplayName") reads the name back
        ' from its stored config.
        xConfig.Append(New dbPacket("Account", "Dll=" & sExe & ",Class=UCClientUIExample.ExampleLine,Id=desk,DisplayName=Desk phone 201"))
        xConfig.Append(New dbPacket("Account", "Dll=" & sExe & ",Class=UCClientUIExample.ExampleLine,Id=soft,DisplayName=Softphone 301"))
        ' gDevice and gSession are set before any control exists. DialDevice falls back to gDevice
        ' when given Nothing, and TrayMenu asks gSession.HasPolicy for each item with a Policy.
        UCClientUI.gDevice = New UCClient.Device
        UCClientUI.gDevice.Initialize(xConfig)
        ' HasPolicy reads a missing policy as "1", so only Messaging, set to 0, is not held.
        ' Control, Availability and ViewAb, which are absent here, all count as held.
        UCClientUI.gSession = New dbSession(New dbPacket("Policies", "Messaging=0"))

        Dim frm As New Form With {.Text = "UCClientUI example", .Width = 420, .Height = 330}
        ' The combo hides itself unless it lists at least two telephony accounts.
        Dim cmb As New UCClientUI.DialDevice With {.Location = New Point(90, 12), .Width = 200}
        Dim spk As New UCClientUI.ctlVolume With {.Location = New Point(90, 50)}
        Dim mic As New UCClientUI.ctlVolume With {.Location = New Point(220, 50)}
        Dim btn As New Button With {.Text = "Tray menu", .Location = New Point(12, 84), .Width = 100}
        frm.Controls.AddRange({New Label With {.Text = "Dial from:", .Location = New Point(12, 15), .AutoSize = True}, cmb,
                               New Label With {.Text = "Volume:", .Location = New Point(12, 52), .AutoSize = True}, spk, mic, btn, m_Log})
        AddHandler spk.VolumeChanged, AddressOf Log
        AddHandler mic.VolumeChanged, AddressOf Log
        AddHandler spk.ExpandedChanged, Sub(b) Log("SPK expanded", b)
        ' DialDevice's own SelectedIndexChanged handler is wired when it is constructed, so it
        ' runs first and stores the choice on gDevice. This logs the value it has just set.
        AddHandler cmb.SelectedIndexChanged, Sub() Log("DialDeviceId", UCClientUI.gDevice.GetProperty("DialDeviceId"))
        ' Opens the tray's own ContextMenuStrip below the button. Its Opening event refreshes the
        ' recent calls and accounts just as a tray click would.
        AddHandler btn.Click, Sub() m_Tray.TrayIcon.ContextMenuStrip.Show(btn, New Point(0, btn.Height))
        ' The controls are initialised at load, after every handler above is attached, so what
        ' they report during setup also reaches the log.
        AddHandler frm.Load, Sub()
                                 ' Nothing makes the combo use the shared gDevice.
                                 cmb.Initialize(Nothing)
                                 spk.Initialize("SPK", 60)
                                 mic.Initialize("MIC", 0)
                                 ' Items whose Type is Makecall, Recent, DialDevice or Profile get
                                 ' TrayMenu's fixed text, action and picture. Only Item entries
                                 ' use their own Text, Action and Picture. The Messaging item is
                                 ' dropped by its policy. Exit keeps its text untranslated because
                                 ' of Translated=1.
                                 Dim xMenu As New dbPacket
                                 For Each s As String In {"Type=Makecall,Policy=Control", "Type=Recent,Policy=Control", "Type=DialDevice,Policy=Control",
                                                          "Type=Separator", "Type=Profile,Policy=Availability", "Type=Separator",
                                                          "Type=Item,Action=Messages(),Text=Messaging,Picture=Message16,Policy=Messaging",
                                                          "Type=Item,Action=Contacts(),Text=Address Book,Picture=AddressBook16,Policy=ViewAb",
                                                          "Type=Separator", "Type=Item,Action=Quit(),Picture=Exit16,Translated=1,Text=Exit example"}
                                     xMenu.Append(New dbPacket("Item", s))
                                 Next
                                 ' Parent must be set before Initialize, which takes the tray
                                 ' icon's Icon from it and uses it for gfrmDial when none is set
                                 ' yet.
                                 m_Tray.Parent = frm
                                 m_Tray.Initialize("UCClientUI example", xMenu, UCClientUI.gDevice)
                                 ' A "-menu" anywhere on the command line opens the menu as soon
                                 ' as the form loads.
                                 If InStr(Command, "-menu") > 0 Then btn.PerformClick()
                             End Sub
        ' Run blocks until the form closes or Application.Exit is called. After that, the tray
        ' icon is hidden and the accounts unloaded.
        Application.Run(frm)
        m_Tray.HideTrayIcon()
        UCClientUI.gDevice.Unload()
    End Sub

    Private Sub Log(sWhat As String, oValue As Object)
        m_Log.Items.Insert(0, sWhat & ": " & CStr(oValue))
    End Sub

    Private Sub m_Tray_DoAction(sAction As String, xValues As dbPacket) Handles m_Tray.DoAction
        Log("DoAction", sAction)
        ' This takes the verb before the first "(". For "Dial(555)", InStr finds "(" at 5, giving
        ' "DIAL". The appended "(" handles "Click": it is found at 6, giving "CLICK", which
        ' matches no case and is only logged, as are Messages() and Contacts().
        Select Case UCase(Left(sAction, InStr(sAction & "(", "(") - 1))
            Case "MAKECALL" : UCClientUI.gDevice.MakeCall(InputBox("Number to call:", "Make Call"))
            ' For "Dial(555)", length 9, this takes 3 characters from position 6, giving "555"
            ' without "Dial(" or ")".
            Case "DIAL" : UCClientUI.gDevice.MakeCall(Mid(sAction, 6, Len(sAction) - 6))
            ' For "SetProfile(AWAY)", this takes the four characters from position 12, giving
            ' "AWAY". It relies on the four-letter codes TrayMenu builds.
            Case "SETPROFILE" : UCClientUI.SetAvailability(Mid(sAction, 12, 4))
            ' Closing the application makes Application.Run return, so the cleanup after it runs.
            Case "QUIT" : Application.Exit()
        End Select
    End Sub
End Module

''' <summary>A telephony account for the example: it dials nothing, but keeps each number it is asked to call as a call.</summary>
Public Class ExampleLine
    Implements IDeviceTelephony

    ''' <summary>
    ''' Initialize replaces this with Config.Clone. GetProperty and SetProperty read and write it,
    ''' so DisplayName and DialDeviceId live here.
    ''' </summary>
    Private m_Config As New dbPacket
    ''' <summary>
    ''' Calls are kept under "Entities" so GetCalls can return this packet as a dbResult whose
    ''' Entities are the call rows.
    ''' </summary>
    Private ReadOnly m_Calls As New dbPacket("Packet")
    Public Event DeviceEvent(Packet As dbPacket) Implements IDevice.DeviceEvent
    Public Event PendingEvent(Result As dbResult) Implements IDevice.PendingEvent
    Public Property Id As String Implements IDevice.Id
    ''' <summary>
    ''' State never leaves "ONHOOK", so DialDevice adds no "(Initializing)" or "(Out of service)"
    ''' note to these accounts.
    ''' </summary>
    Public Property State As String = "ONHOOK" Implements IDevice.State
    Public Property Disabled As Boolean Implements IDevice.Disabled
    Public ReadOnly Property ConnectionsCount As Integer Implements IDevice.ConnectionsCount
    Public ReadOnly Property ActiveConnectionId As String = "" Implements IDevice.ActiveConnectionId
    Default Public ReadOnly Property ConnectionIndex(sId As String) As Integer Implements IDevice.ConnectionIndex
        Get
            Return 0
        End Get
    End Property

    ''' <summary>
    ''' A single method serves as both Initialize and Configure. Each call replaces the stored
    ''' config and the Id.
    ''' </summary>
    Public Function Initialize(Config As dbPacket) As dbResult Implements IDevice.Initialize, IDevice.Configure
        m_Config = Config.Clone
        Id = Config.Value("Id")
        Return New dbResult("SUCCESS")
    End Function
    Public Function GetProperty(sProperty As String) As Object Implements IComponent.GetProperty
        Return m_Config.Value(sProperty)
    End Function
    Public Sub SetProperty(sProperty As String, value As Object) Implements IComponent.SetProperty
        m_Config.Value(sProperty) = value
    End Sub
    ''' <summary>
    ''' Each number is appended as an outgoing row (Direction=O) with the number under
    ''' CallHistory\CalledTel. TrayMenu.RefreshLists reads that path for any direction other than
    ''' "I".
    ''' </summary>
    Public Function MakeCall(sNumber As String, Optional sCustom As String = "") As dbResult Implements IDevice.MakeCall
        Dim xCall As dbPacket = m_Calls.SubPacket("Entities", True).Append(New dbPacket("ConnectionHistory", "Direction=O"))
        xCall.Value("CallHistory\CalledTel") = sNumber
        Return New dbResult("SUCCESS")
    End Function
    ''' <summary>
    ''' Filter, iMaxRows and iPageNo are not used; every stored call comes back each time.
    ''' </summary>
    Public Function GetCalls(Filter As dbPacket, iMaxRows As Integer, iPageNo As Integer) As dbResult Implements IDeviceTelephony.GetCalls
        Return New dbResult("SUCCESS", m_Calls)
    End Function
    ''' <summary>
    ''' Load and Unload succeed without doing anything.
    ''' </summary>
    Public Function NotSupported0() As dbResult Implements IDevice.Load, IDevice.Unload
        Return New dbResult("SUCCESS")
    End Function
    ''' <summary>
    ''' Every command taking one string fails with COMMANDNOTSUPPORTED. dbResult.ErrorText falls
    ''' back to that code because no text is given.
    ''' </summary>
    Public Function NotSupported1(s1 As String) As dbResult Implements IDevice.Pickup, IDevice.Answer, IDevice.Hangup, IDevice.Hold, IDevice.Unhold, IDevice.RecordStop, IDevice.RecordSuspend, IDevice.RecordResume
        Return New dbResult("FAILURE", "COMMANDNOTSUPPORTED")
    End Function
    ''' <summary>
    ''' This also serves GetContactData and the UCClientUI IList.Delete, which fail the same way.
    ''' </summary>
    Public Function NotSupported2(s1 As String, s2 As String) As dbResult Implements IDevice.Feature, IDevice.AgentLogout, IDevice.AgentChangeState, IDevice.Deflect, IDevice.SendDTMF, IDevice.ConnectionCommand, IDevice.TransferBlind, IDevice.TransferVM, IDevice.SetupTransfer, IDevice.TransferCancel, IDevice.TransferComplete, IDevice.SetupConference, IDevice.ConferenceComplete, IDevice.RecordStart, IDeviceTelephony.GetContactData, UCClientUI.IList.Delete
        Return New dbResult("FAILURE", "COMMANDNOTSUPPORTED")
    End Function
    Public Function NotSupported3(s1 As String, s2 As String, s3 As String) As dbResult Implements IDevice.AgentLogin
        Return New dbResult("FAILURE", "COMMANDNOTSUPPORTED")
    End Function
    Public Function NotSupportedP(s As String, x As dbPacket) As dbResult Implements UCClientUI.IList.Search
        Return New dbResult("FAILURE", "COMMANDNOTSUPPORTED")
    End Function
    Public Function NotSupportedS(s1 As String, s2 As String, x As dbPacket) As dbResult Implements UCClientUI.IEdit.Save
        Return New dbResult("FAILURE", "COMMANDNOTSUPPORTED")
    End Function
    Public Function GetActions(oEntity As dbPacket, sEntityType As String) As dbPacket Implements IDevice.GetActions
        Return New dbPacket("Actions")
    End Function
    ''' <summary>
    ''' Every destination is reported valid, whatever bStyleOnly is.
    ''' </summary>
    Public Function ValidateDestination(sDestination As String, bStyleOnly As Boolean) As ValidationResult Implements IDevice.ValidateDestination
        Return ValidationResult.Valid
    End Function
    ''' <summary>
    ''' Callers get Nothing from all three GetConnection overloads, since this line keeps no
    ''' connections.
    ''' </summary>
    Public Function GetConnection(ConnectionId As String) As Connection Implements IDevice.GetConnection
        Return Nothing
    End Function
    Public Function GetConnection(ByRef ConnectionId As String, ByRef State As String) As Connection Implements IDevice.GetConnection
        Return Nothing
    End Function
    Public Function GetConnection(ByRef iIndex As Integer) As Connection Implements IDevice.GetConnection
        Return Nothing
    End Function
    Public Function GetConnectionId(sState As String) As String Implements IDeviceTelephony.GetConnectionId
        Return ""
    End Function
End Class
