Imports Microsoft.Lync.Model
Imports Microsoft.Lync.Model.Extensibility

''' <summary>
''' The UI library's globals: the host device and session the controls and the tray menu work
''' with, the invoke target for plug-ins, and the small services the programs call.
''' </summary>
Public Module UCClientUi
    Public gDevice As UCClient.Device = Nothing
    Public gSession As UCClient.dbSession = Nothing
    ''' <summary>A form on the UI thread that plug-ins use as their invoke target; the tray menu's parent.</summary>
    Public gfrmDial As Form = Nothing
    Private ReadOnly m_Translation As New UCClient.Translation

    Public Property Device As UCClient.Device
        Get
            Return gDevice
        End Get
        Set(value As UCClient.Device)
            gDevice = value
        End Set
    End Property

    Public Function QT(sText As String, Optional bAccelerator As Boolean = False, Optional sP1 As String = "", Optional sP2 As String = "") As String
        Return m_Translation.Translate(sText, bAccelerator, sP1, sP2)
    End Function

    ''' <summary>The value of sName in an action such as "Message(Destination=201,Type=USER)".</summary>
    Public Function GetParam(sAction As String, sName As String) As String
        Dim sArgs As String = Mid(sAction, InStr(sAction & "(", "(") + 1)
        If Right(sArgs, 1) = ")" Then sArgs = Left(sArgs, Len(sArgs) - 1)
        Return New UCClient.dbPacket("Param", sArgs).Value(sName)
    End Function

    Public Sub SetAvailability(sAvailability As String)
        gDevice.SetProperty("Availability", sAvailability)
    End Sub

    ''' <summary>Starts an audio conversation in Lync with a number ("[" stands for "+", a closing ")" is dropped).</summary>
    Public Sub LyncDial(sNumber As String)
        sNumber = Trim(Replace(sNumber, ")", ""))
        If Left(sNumber, 1) = "[" Then sNumber = "+" & Mid(sNumber, 2)
        If Len(sNumber) = 0 Then Exit Sub
        Dim sUri As String = IIf(InStr(sNumber, "@") > 0, "sip:", "tel:") & sNumber
        LyncClient.GetAutomation().BeginStartConversation(AutomationModalities.Audio, {sUri}, Nothing, Nothing, Nothing)
    End Sub

    ''' <summary>Shows a form in the branded style; bActivate brings it to the front.</summary>
    Public Sub ShowBrandedForm(frm As Form, sStyle As String, bActivate As Boolean)
        If UCase(sStyle) = "SLIDER" AndAlso Not frm.Visible Then
            ' The slider comes in at the bottom right of the working area.
            Dim r As Rectangle = Screen.GetWorkingArea(frm.Location)
            frm.StartPosition = FormStartPosition.Manual
            frm.Location = New Point(r.Right - frm.Width, r.Bottom - frm.Height)
        End If
        frm.Show()
        If bActivate Then frm.Activate()
    End Sub

    Public Function GetResource(sName As String) As Image
        Return TryCast(My.Resources.ResourceManager.GetObject(sName), Image)
    End Function

    ''' <summary>Closes what the library shows before the program ends.</summary>
    Public Sub Quit()
        If gfrmDial IsNot Nothing AndAlso gfrmDial.InvokeRequired Then
            gfrmDial.Invoke(New MethodInvoker(AddressOf Quit))
            Exit Sub
        End If
        For Each frm As Form In New List(Of Form)(Application.OpenForms.Cast(Of Form)())
            If frm IsNot gfrmDial Then frm.Close()
        Next
        gfrmDial = Nothing
    End Sub
End Module
