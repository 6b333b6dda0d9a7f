Imports System.Reflection
Imports UCClient.Interfaces

''' <summary>The plug-in loader and the device accounts that the host device (UCClient.Device) has loaded.</summary>
Public Module AccountManagementGlobal

    ''' <summary>The loaded accounts, in load order; the first is the default dial account.</summary>
    Friend ReadOnly gAccounts As New List(Of IDevice)

    ''' <summary>Loads sDll from the program folder (or a full path) and creates its class sClass; Nothing on failure.</summary>
    Public Function CreateDevice(ByVal sDll As String, ByVal sClass As String) As IDeviceAll
        Dim oDevice As Object = CreateNetObjectFrom(sDll, sClass)
        If oDevice IsNot Nothing AndAlso Not TypeOf oDevice Is IDeviceAll Then
            Common.DealError(sClass & " is no IDeviceAll  @  AccountManagementGlobal.CreateDevice")
        End If
        Return TryCast(oDevice, IDeviceAll)
    End Function

    ''' <summary>Loads sDll (see CreateDevice) and creates its class sClass (a device, an equipment driver); Nothing on failure.</summary>
    Public Function CreateNetObjectFrom(ByVal sDll As String, ByVal sClass As String) As Object
        Try
            Dim sPath As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, sDll)
            ' A host that runs the program's libraries from elsewhere (a test runner): beside UCClient.dll.
            If Not IO.File.Exists(sPath) Then sPath = IO.Path.Combine(IO.Path.GetDirectoryName(GetType(AccountManagement).Assembly.Location), sDll)
            Return Activator.CreateInstance(Assembly.LoadFrom(sPath).GetType(sClass, True, True))
        Catch ex As Exception
            Common.DealError(ex.GetBaseException.Message & "  @  AccountManagementGlobal.CreateNetObjectFrom(" & sDll & ", " & sClass & ")")
            Return Nothing
        End Try
    End Function

    ''' <summary>The loaded account with this Id; Nothing when there is none.</summary>
    Public Function GetDevice(ByVal sId As String) As IDevice
        If Len(sId) = 0 Then Return Nothing
        For Each oAccount As IDevice In gAccounts.ToArray
            If oAccount.Id = sId Then Return oAccount
        Next
        Return Nothing
    End Function

End Module

''' <summary>The loaded accounts that implement the named interface (e.g. "IDeviceContacts"), for For Each.</summary>
Public Class AccountManagement
    Implements IEnumerable

    Private ReadOnly m_Accounts As New List(Of IDevice)

    Public Sub New(ByVal sInterface As String)
        For Each oAccount As IDevice In gAccounts.ToArray
            If oAccount.GetType.GetInterface("UCClient.Interfaces." & sInterface, True) IsNot Nothing Then m_Accounts.Add(oAccount)
        Next
    End Sub

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return m_Accounts.GetEnumerator()
    End Function

End Class
