''' <summary>The call list: the calls of the program's device, or those a filter picks.</summary>
Public Class frmCallHistory
    Inherits FormWithHelp1

    Public lvCalls As New ListView
    Private m_Device As UCClient.Device
    Private m_Filter As dbPacket

    Public Sub New()
        ' FormWithHelp1.GetHelpId maps this Name to the call history page.
        Name = "frmCallHistory"
        Text = QT("Call History")
        Size = New Size(480, 400)
        lvCalls.View = View.Details
        lvCalls.FullRowSelect = True
        lvCalls.Dock = DockStyle.Fill
        lvCalls.Columns.Add(QT("Direction"), 90)
        lvCalls.Columns.Add(QT("Name"), 180)
        lvCalls.Columns.Add(QT("Telephone"), 160)
        Controls.Add(lvCalls)
    End Sub

    ''' <summary>
    ''' Lists oDevice's calls with an empty filter.
    ''' </summary>
    Public Sub Initialize(oDevice As UCClient.Device)
        m_Device = oDevice
        m_Filter = New dbFilter
        ShowCalls()
    End Sub

    ''' <summary>
    ''' Lists the calls of the program's device, gDevice, that xFilter picks.
    ''' </summary>
    Public Sub Initialize(xFilter As dbFilter)
        m_Device = gDevice
        m_Filter = xFilter
        ShowCalls()
    End Sub

    Private Sub ShowCalls()
        ' Each Initialize clears and refills the list, so a missing or failed result leaves it
        ' empty.
        lvCalls.Items.Clear()
        Dim xResult As dbResult = m_Device.GetCalls(m_Filter, 100, 1)
        If xResult Is Nothing OrElse Not xResult.Success Then Exit Sub
        For Each xCall As dbPacket In xResult.Entities
            ' Direction I, in either case, reads the Caller fields and anything else the Called
            ' ones: "i" gives CallerContact\Name and CallHistory\CallerTel.
            Dim sWho As String = IIf(UCase(xCall.Value("Direction")) = "I", "Caller", "Called")
            lvCalls.Items.Add(New ListViewItem({New Connection(xCall).Direction, xCall.Value(sWho & "Contact\Name"), xCall.Value("CallHistory\" & sWho & "Tel")}))
        Next
    End Sub

    Private Sub frmCallHistory_Load(sender As Object, e As EventArgs) Handles Me.Load
        RestoreLocation(Me)
    End Sub

    Private Sub frmCallHistory_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        SaveLocation(Me)
    End Sub
End Class
