' Stand-in for the client program that loads the plug-in: a command's answer, a packet that holds
' its status under "Result" (and "Reason") beside the data.
Public Class dbResult
  Public Packet As dbPacket

  Public Sub New()
    Me.New("SUCCESS")
  End Sub

  ''' <summary>
  ''' sResult is a bare status such as "SUCCESS", or the XML of a result packet.
  ''' </summary>
  Public Sub New(sResult As String, Optional sReason As String = "")
    If Left(LTrim(sResult), 1) = "<" Then
      Packet = UCDatabase.StringToPacket(sResult)
    Else
      Packet = New dbPacket("Result")
      Packet.Value("Result") = sResult
    End If
    If Len(sReason) > 0 Then Packet.Value("Reason") = sReason
  End Sub

  Public Sub New(sResult As String, Packet As dbPacket)
    Me.Packet = Packet.Clone
    Me.Packet.Value("Result") = sResult
  End Sub

  Public Sub New(Packet As dbPacket)
    Me.Packet = Packet
    If Not Packet.HasValue("Result") Then Packet.Value("Result") = "SUCCESS"
  End Sub

  Public ReadOnly Property Value(sPath As String, Optional oDefault As Object = Nothing) As Object
    Get
      Return Packet.Value(sPath, oDefault)
    End Get
  End Property

End Class
