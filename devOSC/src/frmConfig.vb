''' <summary>
''' Dialog that hosts the configuration control. On load it translates its own text when Translation
''' exists, then fills the control from TempVars. OK replaces TempVars with the control's values and
''' closes the form, while Cancel closes without writing. Each handler logs errors through
''' DealError, tagged with its location, and resumes at the next statement.
''' </summary>
Friend Class frmConfig
    Inherits System.Windows.Forms.Form
    Private Sub frmConfig_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        On Error GoTo ErrorHandler

        If Not Translation Is Nothing Then Translation.TranslateComponent(Me)
        cConfig.SetValues(TempVars)

        Exit Sub
ErrorHandler:
        DealError(Err.Description & " @ devOSC.frmConfig.Form_Load")
        Resume Next
    End Sub

    Private Sub cancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnCancel.Click
        On Error GoTo ErrorHandler

        Me.Close()

        Exit Sub
ErrorHandler:
        DealError(Err.Description & " @ devOSC.frmConfig.Cancel_Click")
        Resume Next
    End Sub

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        On Error GoTo ErrorHandler

        TempVars = cConfig.GetValues()
        Me.Close()

        Exit Sub
ErrorHandler:
        DealError(Err.Description & " @ devOSC.frmConfig.OK_Click")
        Resume Next

    End Sub
End Class
