''' <summary>
''' Names the device event types as string constants, each value being the upper-case form of its
''' member name. Code can then compare event strings against these named members instead of
''' repeating literals.
''' </summary>
Public Class DeviceEventType
    Public Const Ready = "READY",
    NotReady = "NOTREADY",
    StateUpdate = "STATEUPDATE",
    MessageUpdate = "MESSAGEUPDATE",
    MessageRemove = "MESSAGEREMOVE",
    ConnectionUpdate = "CONNECTIONUPDATE",
    ConnectionRemove = "CONNECTIONREMOVE",
    ConnectionComplete = "CONNECTIONCOMPLETE",
    ContactUpdate = "CONTACTUPDATE",
    ContactRemove = "CONTACTREMOVE",
    PeerRequest = "PEERREQUEST",
    PeerAccept = "PEERACCEPT",
    PeerReject = "PEERREJECT",
    PeerUpdate = "PEERUPDATE",
    PeerRemove = "PEERREMOVE",
    MeetingUpdate = "MEETINGUPDATE",
    MeetingRemove = "MEETINGREMOVE",
    AccountUpdate = "ACCOUNTUPDATE",
    Info = "INFO",
    [Error] = "ERROR",
    [Private] = "PRIVATE"
End Class
