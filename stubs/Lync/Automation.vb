' Stands in for the Lync 2013 SDK (Microsoft.Lync.Model.dll) and the Lync client program behind it,
' which are not to be had here. Only what UCClientUI.LyncDial calls: the client's automation starts
' a conversation with the given participants; each started conversation is kept in
' Automation.Conversations and written to the console, as the Lync window would show it.
Namespace Microsoft.Lync.Model

    Public Class LyncClient
        Private Shared ReadOnly m_Automation As New Extensibility.Automation

        Public Shared Function GetAutomation() As Extensibility.Automation
            Return m_Automation
        End Function
    End Class

End Namespace

Namespace Microsoft.Lync.Model.Extensibility

    <Flags> Public Enum AutomationModalities
        InstantMessage = 1
        Audio = 2
        Video = 4
    End Enum

    Public Enum AutomationModalitySettings
        FirstInstantMessage = 0
    End Enum

    Public Class ConversationWindow
        Public ReadOnly Property Modalities As AutomationModalities
        Public ReadOnly Property Participants As List(Of String)

        Friend Sub New(m As AutomationModalities, p As IEnumerable(Of String))
            Modalities = m
            Participants = New List(Of String)(p)
        End Sub
    End Class

    Public Class Automation
        Public ReadOnly Conversations As New List(Of ConversationWindow)

        Private Class Started
            Implements IAsyncResult
            Public Window As ConversationWindow
            Public Property AsyncState As Object Implements IAsyncResult.AsyncState
            Public ReadOnly Property AsyncWaitHandle As Threading.WaitHandle = New Threading.ManualResetEvent(True) Implements IAsyncResult.AsyncWaitHandle
            Public ReadOnly Property CompletedSynchronously As Boolean = True Implements IAsyncResult.CompletedSynchronously
            Public ReadOnly Property IsCompleted As Boolean = True Implements IAsyncResult.IsCompleted
        End Class

        ''' <summary>
        ''' Unlike the real SDK, where the conversation starts asynchronously, this stub finishes at
        ''' once. It ignores contextData and runs the callback on the caller's thread before
        ''' returning.
        ''' </summary>
        Public Function BeginStartConversation(modalities As AutomationModalities, participantUris As IEnumerable(Of String), contextData As IDictionary(Of AutomationModalitySettings, Object), callback As AsyncCallback, state As Object) As IAsyncResult
            If participantUris Is Nothing OrElse Not participantUris.Any() Then Throw New ArgumentException("No participants")
            Dim r As New Started With {.Window = New ConversationWindow(modalities, participantUris), .AsyncState = state}
            SyncLock Conversations
                Conversations.Add(r.Window)
            End SyncLock
            Console.WriteLine("Lync: " & modalities.ToString() & " conversation with " & String.Join(";", r.Window.Participants))
            If callback IsNot Nothing Then callback(r)
            Return r
        End Function

        Public Function EndStartConversation(asyncResult As IAsyncResult) As ConversationWindow
            Return CType(asyncResult, Started).Window
        End Function
    End Class

End Namespace
