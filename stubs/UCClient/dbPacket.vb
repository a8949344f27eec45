' Stand-in for the client program that loads the plug-in: its data packet, an XML element whose
' child elements are the values and sub packets, addressed by paths such as "Call\CallerContact\Tel".
Imports System.Xml

Public Class dbPacket
  Private m_Element As Xml.XmlElement

  Public Sub New()
    Me.New("Packet")
  End Sub

  Public Sub New(sName As String)
    Dim xDoc As New XmlDocument
    m_Element = xDoc.AppendChild(xDoc.CreateElement(sName))
  End Sub

  ''' <summary>
  ''' Wraps the element itself, so changes show in the document that holds it.
  ''' </summary>
  Public Sub New(xElement As Xml.XmlElement)
    m_Element = xElement
  End Sub

  ''' <summary>
  ''' The element at a path ("" is this packet's own), matched case-insensitively.
  ''' </summary>
  Public Function XmlElement(sPath As String) As Xml.XmlElement
    Return Element(sPath, False)
  End Function

  ''' <summary>
  ''' The element at a path; with bCreate the missing elements are added.
  ''' </summary>
  Private Function Element(sPath As String, bCreate As Boolean) As Xml.XmlElement
    Dim xNode As Xml.XmlElement = m_Element
    For Each sName As String In Split(sPath, "\")
      If Len(sName) = 0 Then Continue For
      Dim xChild As Xml.XmlElement = Nothing
      For Each xNext As XmlNode In xNode.ChildNodes
        If TypeOf xNext Is Xml.XmlElement AndAlso String.Equals(xNext.Name, sName, StringComparison.OrdinalIgnoreCase) Then
          xChild = xNext
          Exit For
        End If
      Next
      If xChild Is Nothing Then
        If Not bCreate Then Return Nothing
        xChild = xNode.AppendChild(xNode.OwnerDocument.CreateElement(sName))
      End If
      xNode = xChild
    Next
    Return xNode
  End Function

  ''' <summary>
  ''' A missing value gives oDefault, or "" when that is Nothing. Dates are stored so that CDate
  ''' reads them back.
  ''' </summary>
  Public Property Value(sPath As String, Optional oDefault As Object = Nothing) As Object
    Get
      Dim xNode As Xml.XmlElement = XmlElement(sPath)
      If xNode IsNot Nothing Then Return xNode.InnerText
      If oDefault Is Nothing Then Return ""
      Return oDefault
    End Get
    Set(oValue As Object)
      If TypeOf oValue Is Date Then oValue = CDate(oValue).ToString("yyyy-MM-ddTHH:mm:ss.fff")
      Element(sPath, True).InnerText = CStr(oValue)
    End Set
  End Property

  ''' <summary>
  ''' Gets a live view of the packet at the path, Nothing when it is missing; sets a copy of the
  ''' given packet there under the path's name.
  ''' </summary>
  Public Property SubPacket(sPath As String, Optional bCreate As Boolean = False) As dbPacket
    Get
      Dim xNode As Xml.XmlElement = Element(sPath, bCreate)
      If xNode Is Nothing Then Return Nothing
      Return New dbPacket(xNode)
    End Get
    Set(Packet As dbPacket)
      Dim xNode As Xml.XmlElement = Element(sPath, True)
      xNode.InnerXml = Packet.XmlElement("").InnerXml
    End Set
  End Property

  Public ReadOnly Property SubPackets As List(Of dbPacket)
    Get
      SubPackets = New List(Of dbPacket)
      For Each xNode As XmlNode In m_Element.ChildNodes
        If TypeOf xNode Is Xml.XmlElement Then SubPackets.Add(New dbPacket(CType(xNode, Xml.XmlElement)))
      Next
    End Get
  End Property

  Public Function HasValue(sPath As String) As Boolean
    Return Len(Value(sPath)) > 0
  End Function

  Public Function HasSubPacket(sPath As String) As Boolean
    Return XmlElement(sPath) IsNot Nothing
  End Function

  Public Sub Remove(sPath As String)
    Dim xNode As Xml.XmlElement = XmlElement(sPath)
    If xNode IsNot Nothing AndAlso xNode IsNot m_Element Then xNode.ParentNode.RemoveChild(xNode)
  End Sub

  Public Sub Append(Packet As dbPacket)
    m_Element.AppendChild(m_Element.OwnerDocument.ImportNode(Packet.XmlElement(""), True))
  End Sub

  ''' <summary>
  ''' Copies every value of Packet into this one, sub packets path by path; without bOverwrite
  ''' the values already here are kept.
  ''' </summary>
  Public Sub Merge(Packet As dbPacket, Optional bOverwrite As Boolean = True)
    For Each xSub As dbPacket In Packet.SubPackets
      If xSub.XmlElement("").SelectSingleNode("*") IsNot Nothing Then
        SubPacket(xSub.Name, True).Merge(xSub, bOverwrite)
      ElseIf bOverwrite OrElse Not HasSubPacket(xSub.Name) Then
        Value(xSub.Name) = xSub.Value("")
      End If
    Next
  End Sub

  Public Function Clone() As dbPacket
    Dim xDoc As New XmlDocument
    Return New dbPacket(CType(xDoc.AppendChild(xDoc.ImportNode(m_Element, True)), Xml.XmlElement))
  End Function

  Public ReadOnly Property OuterXml As String
    Get
      Return m_Element.OuterXml
    End Get
  End Property

  ''' <summary>
  ''' A packet is valid once it holds a value.
  ''' </summary>
  Public ReadOnly Property Valid As Boolean
    Get
      Return Count > 0
    End Get
  End Property

  Public ReadOnly Property Id As String
    Get
      Return Value("Id")
    End Get
  End Property

  Public ReadOnly Property Name As String
    Get
      Return m_Element.Name
    End Get
  End Property

  Public ReadOnly Property Count As Integer
    Get
      Return SubPackets.Count
    End Get
  End Property

  ''' <summary>
  ''' The value that ToString shows, as list boxes do; the packet's name when it is not set.
  ''' </summary>
  Public Property ToStringName As String = ""

  Public Overrides Function ToString() As String
    If Len(ToStringName) = 0 Then Return Name
    Return Value(ToStringName)
  End Function

End Class
