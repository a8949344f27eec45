' Presents a connection record held in a dbPacket through typed properties, each reading or
' writing a named field via the inherited Value accessor. State and Direction upper-case their
' codes, and DurationTotal counts seconds since the Start field.
Option Explicit On

Public Class Connection
    Inherits UCClient.dbPacket

    Public Sub New()
    End Sub

    Public Sub New(Packet As UCClient.dbPacket)
        ' Hands the source packet's XmlElement result to the base constructor, so a generic packet
        ' can be read as a Connection.
        MyBase.New(Packet.XmlElement(""))
    End Sub
    Public ReadOnly Property State() As String
        Get
            Return UCase(Me.Value("State"))
        End Get
    End Property

    Public Property HostId() As String
        Get
            Return Me.Value("HostId")
        End Get
        Set(Value As String)
            Me.Value("HostId") = Value
        End Set
    End Property

    ReadOnly Property Direction() As String
        Get
            ' Codes match case-insensitively, so "i" and "I" both give Inbound, and any other code
            ' or none gives Unknown.
            Select Case UCase(Me.Value("Direction"))
                Case "I" : Return "Inbound"
                Case "O" : Return "Outbound"
                Case "N" : Return "Internal"
                Case Else : Return "Unknown"
            End Select
        End Get
    End Property

    ReadOnly Property DurationTotal() As Integer
        Get
            ' Start must parse with CDate or this throws; both ends are UTC, so a Start 90 seconds
            ' ago gives 90.
            Return DateDiff(DateInterval.Second, CDate(Me.Value("Start", DateTime.Now.ToUniversalTime)), Date.Now.ToUniversalTime)
        End Get
    End Property

End Class
