' The configuration dialog that Device.Configure opens: ConfigControl over the module global ConfigTemp.
Friend Class frmConfig
    Inherits System.Windows.Forms.Form

    Private Sub frmConfig_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        On Error GoTo ErrorHandler
        If m_Translate IsNot Nothing Then m_Translate.TranslateComponent(Me)
        ConfigControl1.SetValues(ConfigTemp)
        Exit Sub
ErrorHandler:
        DealError(Err.Description & " @ devEquipment.frmConfig.Load")
        Resume Next
    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnOK.Click
        On Error GoTo ErrorHandler
        ' ConfigTemp is replaced only here; Cancel closes without changing it.
        ConfigTemp = ConfigControl1.GetValues()
        Me.Close()
        Exit Sub
ErrorHandler:
        DealError(Err.Description & " @ devEquipment.frmConfig.OK")
        Resume Next
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub
End Class
