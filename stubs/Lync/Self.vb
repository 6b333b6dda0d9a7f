' Stands in for the Lync 2013 SDK's signed-in user (LyncClient.Self) and the Lync client behind it, which
' are not to be had here. Only what the Integrator's modLync calls: publishing the user's availability,
' which the client then shows as the user's presence (read back with Self.Contact.GetContactInformation).
Namespace Microsoft.Lync.Model

    Public Enum ContactAvailability
        None = -1
        Free = 3500
        Busy = 6500
        DoNotDisturb = 9500
    End Enum

    Public Enum ContactInformationType
        Availability = 0
    End Enum

    Public Enum PublishableContactInformationType
        Availability = 0
    End Enum

    Partial Public Class LyncClient
        Private Shared ReadOnly m_Client As New LyncClient

        Public ReadOnly Property Self As New Self

        Public Shared Function GetClient() As LyncClient
            Return m_Client
        End Function
    End Class

    Public Class Contact
        Friend ReadOnly Published As New Dictionary(Of ContactInformationType, Object) From {{ContactInformationType.Availability, ContactAvailability.Free}}

        Public Function GetContactInformation(type As ContactInformationType) As Object
            SyncLock Published
                Return Published(type)
            End SyncLock
        End Function
    End Class

    Public Class Self
        Public ReadOnly Property Contact As New Contact

        Public Function BeginPublishContactInformation(values As IDictionary(Of PublishableContactInformationType, Object), callback As AsyncCallback, state As Object) As IAsyncResult
            SyncLock Contact.Published
                For Each v In values
                    Contact.Published(CType(v.Key, ContactInformationType)) = v.Value
                Next
            End SyncLock
            Console.WriteLine("Lync: presence " & String.Join(";", values.Select(Function(v) v.Key.ToString() & "=" & v.Value.ToString())))
            Dim r As IAsyncResult = Threading.Tasks.Task.FromResult(state)
            If callback IsNot Nothing Then callback(r)
            Return r
        End Function

        Public Sub EndPublishContactInformation(asyncResult As IAsyncResult)
        End Sub
    End Class

End Namespace
