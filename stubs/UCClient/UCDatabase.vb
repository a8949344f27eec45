' Stand-in for the client program that loads the plug-in: turns XML text into a packet.
Public Class UCDatabase

  ''' <summary>
  ''' Text that is not XML gives an empty packet.
  ''' </summary>
  Public Shared Function StringToPacket(sXml As String) As dbPacket
    Dim xDoc As New Xml.XmlDocument
    Try
      xDoc.LoadXml(sXml)
    Catch ex As Xml.XmlException
      Return New dbPacket
    End Try
    Return New dbPacket(xDoc.DocumentElement)
  End Function

End Class
