' Stand-in for Microsoft Outlook, a host program that is not to be had here. It keeps its stores,
' folders, items and Global Address List in one XML file, named by the OUTLOOK_STUB_DATA environment
' variable (default outlook-stub.xml in the temp folder), that every process creating it shares:
'   <Outlook>
'     <Store Name="Personal"><Folder Name="Contacts" Default="10" Type="2"><Item EntryID="c1"
'       MessageClass="IPM.Contact"><FullName>Ann Lee</FullName></Item></Folder></Store>
'     <AddressList Name="Global Address List"><AddressEntry ID="g1" Name="Bob" Address="bob@x"/></AddressList>
'   </Outlook>
' Default is the folder's number for GetDefaultFolder, Type its default item type (1 appointments,
' 2 contacts). Display and Details print one line naming the item and its fields; Save and Send
' write the file.
Imports System.Runtime.InteropServices

Module Storage
  Public Function DataFile() As String
    DataFile = Environ("OUTLOOK_STUB_DATA")
    If Len(DataFile) = 0 Then DataFile = IO.Path.Combine(IO.Path.GetTempPath(), "outlook-stub.xml")
  End Function
End Module

<ProgId("Outlook.Application")>
Public Class Application
  Public Function GetNamespace(sType As String) As [NameSpace]
    ' This stub ignores the namespace type and always returns a new namespace, while Outlook
    ' accepts only "MAPI".
    Return New [NameSpace]
  End Function
End Class

Public Class [NameSpace]

  ''' <summary>
  ''' The store file as it is now, so that what another process saved shows.
  ''' </summary>
  Private Function Data() As XmlDocument
    Data = New XmlDocument
    If IO.File.Exists(DataFile()) Then Data.Load(DataFile()) Else Data.LoadXml("<Outlook/>")
  End Function

  ''' <summary>
  ''' Every profile sees the same stores.
  ''' </summary>
  Public Sub Logon(Optional Profile As Object = Nothing, Optional Password As Object = Nothing, Optional ShowDialog As Object = Nothing, Optional NewSession As Object = Nothing)
  End Sub

  Public Function GetDefaultFolder(iFolder As Integer) As Folder
    Dim xFolder As XmlElement = Data().SelectSingleNode("//Folder[@Default='" & iFolder & "']")
    If xFolder Is Nothing Then Return Nothing
    Return New Folder(xFolder)
  End Function

  Public Function GetItemFromID(sEntryId As String) As Item
    For Each xItem As XmlElement In Data().SelectNodes("//Item")
      If xItem.GetAttribute("EntryID") = sEntryId Then Return New Item(xItem)
    Next
    ' An EntryID that matches no item gives Nothing in this stub, unlike Outlook, which raises an
    ' error.
    Return Nothing
  End Function

  Public ReadOnly Property AddressLists(sName As String) As AddressList
    Get
      For Each xList As XmlElement In Data().SelectNodes("/Outlook/AddressList")
        If xList.GetAttribute("Name") = sName Then Return New AddressList(xList)
      Next
      ' A name that matches no address list gives an empty list in this stub, unlike Outlook's
      ' AddressLists, which raises an error for a name it does not hold.
      Return New AddressList(Data().CreateElement("AddressList"))
    End Get
  End Property

  Public ReadOnly Property Stores As List(Of Store)
    Get
      Stores = New List(Of Store)
      For Each xStore As XmlElement In Data().SelectNodes("/Outlook/Store")
        Stores.Add(New Store(xStore))
      Next
    End Get
  End Property
End Class

Public Class Store
  Private m_Element As XmlElement
  Friend Sub New(xElement As XmlElement)
    m_Element = xElement
  End Sub
  Public ReadOnly Property DisplayName As String
    Get
      Return m_Element.GetAttribute("Name")
    End Get
  End Property
  ''' <summary>
  ''' The store itself stands as its root folder.
  ''' </summary>
  Public Function GetRootFolder() As Folder
    Return New Folder(m_Element)
  End Function
End Class

Public Class Folder
  Private m_Element As XmlElement
  Friend Sub New(xElement As XmlElement)
    m_Element = xElement
  End Sub
  Public ReadOnly Property Name As String
    Get
      Return m_Element.GetAttribute("Name")
    End Get
  End Property
  Public ReadOnly Property DefaultItemType As Integer
    Get
      Return Val(m_Element.GetAttribute("Type"))
    End Get
  End Property
  Public ReadOnly Property Folders As List(Of Folder)
    Get
      Folders = New List(Of Folder)
      For Each xFolder As XmlElement In m_Element.SelectNodes("Folder")
        Folders.Add(New Folder(xFolder))
      Next
    End Get
  End Property
  Public ReadOnly Property Items As Items
    Get
      Return New Items(m_Element)
    End Get
  End Property
End Class

Public Class Items
  Implements IEnumerable
  Private m_Folder As XmlElement
  Friend Sub New(xFolder As XmlElement)
    m_Folder = xFolder
  End Sub
  ''' <summary>
  ''' A new item of the class, which joins the folder when it is saved.
  ''' </summary>
  Public Function Add(sMessageClass As String) As Item
    Dim xItem As XmlElement = m_Folder.OwnerDocument.CreateElement("Item")
    xItem.SetAttribute("MessageClass", sMessageClass)
    Return New Item(xItem, m_Folder)
  End Function
  Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
    Dim List As New List(Of Item)
    For Each xItem As XmlElement In m_Folder.SelectNodes("Item")
      List.Add(New Item(xItem))
    Next
    Return List.GetEnumerator()
  End Function
End Class

Public Class Item
  Private m_Element As XmlElement
  Private m_Folder As XmlElement

  Friend Sub New(xElement As XmlElement, Optional xFolder As XmlElement = Nothing)
    m_Element = xElement
    m_Folder = xFolder
  End Sub

  Private Property Field(sName As String) As String
    Get
      Dim xNode As XmlNode = m_Element.SelectSingleNode(sName)
      If xNode Is Nothing Then Return ""
      Return xNode.InnerText
    End Get
    Set(sValue As String)
      If m_Element.SelectSingleNode(sName) Is Nothing Then m_Element.AppendChild(m_Element.OwnerDocument.CreateElement(sName))
      m_Element.SelectSingleNode(sName).InnerText = sValue
    End Set
  End Property

  Private Property DateField(sName As String) As Date
    Get
      If Len(Field(sName)) = 0 Then Return Date.MinValue
      Return Date.Parse(Field(sName), Globalization.CultureInfo.InvariantCulture)
    End Get
    Set(dValue As Date)
      Field(sName) = dValue.ToString("s")
    End Set
  End Property

  Public ReadOnly Property EntryID As String
    Get
      Return m_Element.GetAttribute("EntryID")
    End Get
  End Property
  Public Property Subject As String
    Get
      Return Field("Subject")
    End Get
    Set(Value As String)
      Field("Subject") = Value
    End Set
  End Property
  Public Property Body As String
    Get
      Return Field("Body")
    End Get
    Set(Value As String)
      Field("Body") = Value
    End Set
  End Property
  Public Property Location As String
    Get
      Return Field("Location")
    End Get
    Set(Value As String)
      Field("Location") = Value
    End Set
  End Property
  Public Property [Type] As String
    Get
      Return Field("Type")
    End Get
    Set(Value As String)
      Field("Type") = Value
    End Set
  End Property
  Public Property [To] As String
    Get
      Return Field("To")
    End Get
    Set(Value As String)
      Field("To") = Value
    End Set
  End Property
  Public Property Name As String
    Get
      Return Field("Name")
    End Get
    Set(Value As String)
      Field("Name") = Value
    End Set
  End Property
  Public Property Duration As Integer
    Get
      Return Val(Field("Duration"))
    End Get
    Set(Value As Integer)
      Field("Duration") = Value
    End Set
  End Property
  Public Property Start As Date
    Get
      Return DateField("Start")
    End Get
    Set(Value As Date)
      DateField("Start") = Value
    End Set
  End Property
  Public Property [End] As Date
    Get
      Return DateField("End")
    End Get
    Set(Value As Date)
      DateField("End") = Value
    End Set
  End Property
  Public ReadOnly Property BusyStatus As Integer
    Get
      Return Val(Field("BusyStatus"))
    End Get
  End Property
  Public ReadOnly Property DueDate As Date
    Get
      Return DateField("DueDate")
    End Get
  End Property
  Public ReadOnly Property ReceivedTime As Date
    Get
      Return DateField("ReceivedTime")
    End Get
  End Property
  Public ReadOnly Property FullName As String
    Get
      Return Field("FullName")
    End Get
  End Property
  Public ReadOnly Property CompanyName As String
    Get
      Return Field("CompanyName")
    End Get
  End Property
  Public ReadOnly Property Email1Address As String
    Get
      Return Field("Email1Address")
    End Get
  End Property
  Public ReadOnly Property BusinessTelephoneNumber As String
    Get
      Return Field("BusinessTelephoneNumber")
    End Get
  End Property
  Public ReadOnly Property SenderName As String
    Get
      Return Field("SenderName")
    End Get
  End Property
  Public ReadOnly Property SenderEmailAddress As String
    Get
      Return Field("SenderEmailAddress")
    End Get
  End Property

  Public ReadOnly Property Recipients As Recipients
    Get
      Return New Recipients(Me)
    End Get
  End Property

  ''' <summary>
  ''' The items this one is linked to, kept by their EntryIDs.
  ''' </summary>
  Public ReadOnly Property Links As Links
    Get
      Return New Links(Me)
    End Get
  End Property

  ''' <summary>
  ''' Recipients and links are each one field, a list separated by ";".
  ''' </summary>
  Friend Sub AddTo(sList As String, sValue As String)
    Field(sList) = Field(sList) & IIf(Len(Field(sList)) > 0, ";", "") & sValue
  End Sub

  ''' <summary>
  ''' A picture is an attachment named ContactPicture.jpg, its bytes in base64.
  ''' </summary>
  Public ReadOnly Property HasPicture As Boolean
    Get
      Return m_Element.SelectSingleNode("Attachment[@FileName='ContactPicture.jpg']") IsNot Nothing
    End Get
  End Property

  Public ReadOnly Property Attachments As List(Of Attachment)
    Get
      Attachments = New List(Of Attachment)
      For Each xAttachment As XmlElement In m_Element.SelectNodes("Attachment")
        Attachments.Add(New Attachment(xAttachment))
      Next
    End Get
  End Property

  Public Sub Display()
    Dim sLine As String = "Display " & m_Element.GetAttribute("MessageClass")
    For Each xField As XmlNode In m_Element.SelectNodes("*")
      sLine &= " " & xField.Name & "=" & xField.InnerText
    Next
    Console.WriteLine(sLine)
  End Sub

  ''' <summary>
  ''' A new item joins its folder with a new EntryID; the whole store is then written.
  ''' </summary>
  Public Sub Save()
    If m_Folder IsNot Nothing Then
      m_Element.SetAttribute("EntryID", Guid.NewGuid().ToString("N"))
      m_Folder.AppendChild(m_Element)
      m_Folder = Nothing
    End If
    m_Element.OwnerDocument.Save(DataFile())
  End Sub

  Public Sub Send()
    ' This stub sends nothing: it only stamps a Sent time and saves the item into the folder it
    ' was added to, whereas Outlook sends the message.
    Field("Sent") = Now.ToString("s")
    Save()
  End Sub
End Class

Public Class Recipients
  Private m_Item As Item
  Friend Sub New(oItem As Item)
    m_Item = oItem
  End Sub
  ''' <summary>
  ''' This stub's Add returns nothing, while Outlook's Recipients.Add returns the new Recipient
  ''' object.
  ''' </summary>
  Public Sub Add(sAddress As String)
    m_Item.AddTo("Recipients", sAddress)
  End Sub
End Class

Public Class Links
  Private m_Item As Item
  Friend Sub New(oItem As Item)
    m_Item = oItem
  End Sub
  ''' <summary>
  ''' This stub's Add returns nothing and keeps only the linked item's EntryID, while Outlook's
  ''' Links.Add returns the new Link object.
  ''' </summary>
  Public Sub Add(oItem As Item)
    m_Item.AddTo("Links", oItem.EntryID)
  End Sub
End Class

Public Class Attachment
  Private m_Element As XmlElement
  Friend Sub New(xElement As XmlElement)
    m_Element = xElement
  End Sub
  Public ReadOnly Property FileName As String
    Get
      Return m_Element.GetAttribute("FileName")
    End Get
  End Property
  Public Sub SaveAsFile(sPath As String)
    IO.File.WriteAllBytes(sPath, Convert.FromBase64String(m_Element.InnerText))
  End Sub
End Class

Public Class AddressList
  Private m_Element As XmlElement
  Friend Sub New(xElement As XmlElement)
    m_Element = xElement
  End Sub
  Public ReadOnly Property AddressEntries As List(Of AddressEntry)
    Get
      AddressEntries = New List(Of AddressEntry)
      For Each xEntry As XmlElement In m_Element.SelectNodes("AddressEntry")
        AddressEntries.Add(New AddressEntry(xEntry))
      Next
    End Get
  End Property
End Class

Public Class AddressEntry
  Private m_Element As XmlElement
  Friend Sub New(xElement As XmlElement)
    m_Element = xElement
  End Sub
  Public ReadOnly Property ID As String
    Get
      Return m_Element.GetAttribute("ID")
    End Get
  End Property
  Public ReadOnly Property Name As String
    Get
      Return m_Element.GetAttribute("Name")
    End Get
  End Property
  Public ReadOnly Property Address As String
    Get
      Return m_Element.GetAttribute("Address")
    End Get
  End Property
  Public Sub Details(Optional hWnd As Object = Nothing)
    Console.WriteLine("Details " & Name & " Address=" & Address)
  End Sub
End Class
