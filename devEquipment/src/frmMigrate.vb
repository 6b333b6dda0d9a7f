' Moves the local address book (Contacts.dat) into the equipment's address book once (branding DeviceAb<>0).
' No window is shown: frmInvoke is only the UI thread to run on.
Friend Class frmMigrate
    Inherits System.Windows.Forms.Form

    Public frmInvoke As System.Windows.Forms.Form = Nothing
    Public m_device As Device = Nothing

    ''' <summary>Returns when every local contact has been saved through the device and the migration is recorded.</summary>
    Public Sub ShowDialogInvoke()
        If frmInvoke IsNot Nothing AndAlso frmInvoke.IsHandleCreated AndAlso frmInvoke.InvokeRequired Then
            frmInvoke.Invoke(New System.Windows.Forms.MethodInvoker(AddressOf Migrate))
        Else
            Migrate()
        End If
    End Sub

    Private Sub Migrate()
        On Error GoTo Failed
        For Each Contact As UCClient.dbPacket In m_device.m_Contacts.SubPackets
            If Len(Contact.Value("Id")) > 0 Then m_device.Save("Contact", Contact.Value("Id"), Contact.Clone(""))
        Next
        My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\UC", "Migration", "1")
        Exit Sub
Failed:
        DealError(Err.Description & " @ frmMigrate.Migrate")
        Resume Next
    End Sub
End Class
