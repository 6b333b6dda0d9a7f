''' <summary>
''' Defines upper-case string codes for device events, grouped by subject: readiness, state, chat,
''' messages, video, connections, contacts, peer requests, meetings, account, dialing, info, error
''' and private. Each is a Const, so its value is compiled into the code that uses it. Error and
''' Private are in brackets because they are Visual Basic keywords. All values are upper case, which
''' fits comparisons made after UCase.
''' </summary>
Public Class DeviceEventType
    Public Const Ready As String = "READY"
    Public Const NotReady As String = "NOTREADY"

    Public Const StateUpdate As String = "STATEUPDATE"

    Public Const ChatNew As String = "CHATNEW"
    Public Const ChatUpdate As String = "CHATUPDATE"

    Public Const MessageUpdate As String = "MESSAGEUPDATE"
    Public Const MessageRemove As String = "MESSAGEREMOVE"

    Public Const VideoStart As String = "VIDEOSTART"
    Public Const VideoStop As String = "VIDEOSTOP"

    Public Const ConnectionUpdate As String = "CONNECTIONUPDATE"
    Public Const ConnectionRemove As String = "CONNECTIONREMOVE"
    Public Const ConnectionComplete As String = "CONNECTIONCOMPLETE"

    Public Const ContactUpdate As String = "CONTACTUPDATE"
    Public Const ContactRemove As String = "CONTACTREMOVE"

    Public Const PeerRequest As String = "PEERREQUEST"
    Public Const PeerAccept As String = "PEERACCEPT"
    Public Const PeerReject As String = "PEERREJECT"
    Public Const PeerUpdate As String = "PEERUPDATE"
    Public Const PeerRemove As String = "PEERREMOVE"

    Public Const MeetingUpdate As String = "MEETINGUPDATE"
    Public Const MeetingRemove As String = "MEETINGREMOVE"

    Public Const AccountUpdate As String = "ACCOUNTUPDATE"

    Public Const DialDevice As String = "DIALDEVICE"

    Public Const Info As String = "INFO"
    Public Const [Error] As String = "ERROR"

    Public Const [Private] As String = "PRIVATE"

End Class
