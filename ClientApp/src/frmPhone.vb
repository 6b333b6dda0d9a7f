''' <summary>The phone window: the calls of the loaded accounts (Calls). Closing it hides it.</summary>
Public Class frmPhone
    Inherits FormWithHelp1

    ''' <summary>Set when the phone was maximized as it was hidden, so that it comes back maximized.</summary>
    Public m_Maximized As Boolean
    Public Calls As New ctlCalls

    Public Sub New()
        Name = "frmPhone"
        Text = QT("Phone")
        Size = New Size(320, 420)
        Calls.Dock = DockStyle.Fill
        Controls.Add(Calls)
    End Sub

    Private Sub frmPhone_Load(sender As Object, e As EventArgs) Handles Me.Load
        RestoreLocation(Me)
    End Sub

    Private Sub frmPhone_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        SaveLocation(Me)
        If e.CloseReason = CloseReason.UserClosing Then
            m_Maximized = WindowState = FormWindowState.Maximized
            e.Cancel = True
            Hide()
        End If
    End Sub
End Class

''' <summary>The connections of the loaded accounts, refreshed on each device event.</summary>
Public Class ctlCalls
    Inherits ListView

    Private WithEvents m_Device As UCClient.Device

    Public Sub New()
        View = View.Details
        FullRowSelect = True
        Columns.Add(QT("Call"), 90)
        Columns.Add(QT("Direction"), 90)
        Columns.Add(QT("State"), 100)
    End Sub

    ''' <summary>A command on a connection, e.g. "Contact(ConnectionId=5,Destination=201)", for the account of the connection.</summary>
    Public Function ConnectionCommand(sAction As String) As dbResult
        Return gDevice.ConnectionCommand(sAction, UCClientUI.UCClientUi.GetParam(sAction, "Destination"))
    End Function

    Protected Overrides Sub OnHandleCreated(e As EventArgs)
        MyBase.OnHandleCreated(e)
        m_Device = gDevice
        ShowCalls()
    End Sub

    Private Sub m_Device_DeviceEvent(Packet As dbPacket) Handles m_Device.DeviceEvent
        If IsHandleCreated Then BeginInvoke(New MethodInvoker(AddressOf ShowCalls))
    End Sub

    Public Sub ShowCalls()
        Items.Clear()
        For i As Integer = 1 To gDevice.ConnectionsCount
            Dim xConnection As Connection = gDevice.GetConnection(i)
            If xConnection IsNot Nothing Then Items.Add(New ListViewItem({xConnection.Id, xConnection.Direction, xConnection.State}))
        Next
    End Sub
End Class
