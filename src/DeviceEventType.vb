''' <summary>
''' Names the codes for device events as string constants, covering readiness, state and agent
''' updates, chat, message, video, connection, contact, peer, meeting and account changes, dialling,
''' paired events and info, error and private notices. Every value is its constant's name in upper
''' case, so a code already passed through UCase compares equal with plain =. Error and Private are
''' bracketed because both are Visual Basic keywords, and as Const values they are fixed into
''' referencing code when it compiles.
''' </summary>
Public Class DeviceEventType
    'Device Event Types for Ready/Not Ready events
    Public Const Ready As String = "READY"
    Public Const NotReady As String = "NOTREADY"
    Public Const StateUpdate As String = "STATEUPDATE"
    Public Const AgentStateUpdate As String = "AGENTSTATEUPDATE"
    Public Const AgentGroupUpdate As String = "AGENTGROUPUPDATE"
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
    Public Const OutgoingAsChange As String = "OUTGOINGASCHANGE"
    Public Const PairedEvent As String = "PAIREDEVENT"
    Public Const Info As String = "INFO"
    Public Const [Error] As String = "ERROR"
    Public Const [Private] As String = "PRIVATE"

End Class
