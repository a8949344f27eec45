''' <summary>
''' The Outlook device's data side. Each answer is a string that the plug-in hands to dbResult: a
''' bare status, or the XML of a result packet holding its status and one sub packet a row.
''' </summary>
Public Class DeviceSrv
  Inherits MarshalByRefObject

  Private m_Config As New dbPacket("Configuration")
  Private m_Session As Object = Nothing
  Private m_State As String = "INITIALIZING"
  Private m_Log As New dbPacket("Log")
  Private m_Cache As New Queue(Of dbPacket)

  ''' <summary>
  ''' The object lives as long as the helper, however long the plug-in leaves it unused.
  ''' </summary>
  Public Overrides Function InitializeLifetimeService() As Object
    Return Nothing
  End Function

  Public Function IsReady() As Boolean
    Return True
  End Function

  Public Function Initialize(sConfig As String) As String
    m_Config = UCDatabase.StringToPacket(sConfig)
    AppendLog("Initializing")
    Return "SUCCESS"
  End Function

  Public Function Load() As String
    Try
      m_Session = OpenSession(m_Config.Value("Profile"))
    Catch ex As Exception
      m_State = "ERROR"
      AppendLog("Error: " & ex.Message)
      Return New dbResult("FAILURE", ex.Message).Packet.OuterXml
    End Try
    m_State = "READY"
    AppendLog("Loaded")
    Return "SUCCESS"
  End Function

  Public Function Unload() As String
    m_Session = Nothing
    m_State = "UNLOADED"
    AppendLog("Unloaded")
    Return "SUCCESS"
  End Function

  Public Function GetProperty(sProperty As String) As String
    Select Case UCase(sProperty)
      Case "STATE"
        Return m_State
      Case "LOG"
        Return m_Log.OuterXml
    End Select
    Return ""
  End Function

  Private Sub AppendLog(sText As String)
    Dim Rec As New dbPacket("Row")
    Rec.Value("Time") = Format(Now, "HH:mm:ss.f")
    Rec.Value("Data") = sText
    Rec.Value("Device") = "devOutlookSrv"
    m_Log.Append(Rec)
  End Sub

  ''' <summary>
  ''' The folder a setting names: "" or "(Default)" gives Outlook's default folder iDefault, "None"
  ''' gives Nothing, and a name the first folder so called in the configured store (in any store
  ''' when none is configured).
  ''' </summary>
  Private Function GetFolder(sSetting As String, iDefault As Integer) As Object
    Dim sName As String = m_Config.Value(sSetting)
    If Len(sName) = 0 OrElse UCase(sName) = "(DEFAULT)" Then Return m_Session.GetDefaultFolder(iDefault)
    For Each oStore As Object In m_Session.Stores
      If Len(m_Config.Value("Store")) > 0 AndAlso oStore.DisplayName <> m_Config.Value("Store") Then Continue For
      For Each oFolder As Object In AllFolders(oStore.GetRootFolder())
        If oFolder.Name = sName Then Return oFolder
      Next
    Next
    Return Nothing
  End Function

  ''' <summary>
  ''' The contacts of the contacts folder, then the Global Address List's entries with ids
  ''' prefixed "GAL:".
  ''' </summary>
  Private Function Contacts() As List(Of dbPacket)
    Contacts = New List(Of dbPacket)
    Dim oFolder As Object = GetFolder("ContactsFolder", 10)
    If oFolder IsNot Nothing Then
      For Each oItem As Object In oFolder.Items
        Dim xContact As New dbPacket("Contact")
        xContact.Value("Id") = oItem.EntryID
        xContact.Value("ContactName") = oItem.FullName
        xContact.Value("CompanyName") = oItem.CompanyName
        xContact.Value("Email") = oItem.Email1Address
        xContact.Value("Tel") = oItem.BusinessTelephoneNumber
        Contacts.Add(xContact)
      Next
    End If
    For Each oEntry As Object In m_Session.AddressLists("Global Address List").AddressEntries
      Dim xContact As New dbPacket("Contact")
      xContact.Value("Id") = "GAL:" & oEntry.ID
      xContact.Value("ContactName") = oEntry.Name
      xContact.Value("Email") = oEntry.Address
      Contacts.Add(xContact)
    Next
  End Function

  ''' <summary>
  ''' Contacts in which every value of the filter is found in one of their values, ignoring case;
  ''' an empty filter finds them all.
  ''' </summary>
  Public Function Search(sType As String, sFilter As String) As String
    Dim xResult As dbPacket = New dbResult().Packet
    Dim xFilter As dbPacket = UCDatabase.StringToPacket(sFilter)
    For Each xContact As dbPacket In Contacts()
      Dim bMatch As Boolean = True
      For Each xText As dbPacket In xFilter.SubPackets
        bMatch = bMatch AndAlso xContact.SubPackets.Exists(Function(x) InStr(x.Value(""), xText.Value(""), CompareMethod.Text) > 0)
      Next
      If bMatch Then xResult.Append(xContact)
    Next
    Return xResult.OuterXml
  End Function

  Public Function GetContactData(sType As String, sContactId As String) As String
    Dim xResult As dbPacket = New dbResult().Packet
    Dim xContact As dbPacket = Contacts().Find(Function(x) x.Id = sContactId)
    If xContact Is Nothing Then Return New dbResult("FAILURE", "NOTFOUND").Packet.OuterXml
    xResult.Merge(xContact)
    Return xResult.OuterXml
  End Function

  ''' <summary>
  ''' The items of the folder a setting names that Include takes, ordered by the date Key gives, at
  ''' most iMaxRows of them (0 for all).
  ''' </summary>
  Private Function Items(sSetting As String, iDefault As Integer, Include As Func(Of Object, Boolean), Key As Func(Of Object, Date), Optional iMaxRows As Integer = 0) As List(Of Object)
    Items = New List(Of Object)
    Dim oFolder As Object = GetFolder(sSetting, iDefault)
    If oFolder Is Nothing Then Return Items
    For Each oItem As Object In oFolder.Items
      If Include(oItem) Then Items.Add(oItem)
    Next
    Items.Sort(Function(a, b) Date.Compare(Key(a), Key(b)))
    If iMaxRows > 0 AndAlso Items.Count > iMaxRows Then Items.RemoveRange(iMaxRows, Items.Count - iMaxRows)
  End Function

  ''' <summary>
  ''' Appointments of the calendar folder that overlap the range, earliest first; the first one's
  ''' Subject, Location and Profile also stand at the top.
  ''' </summary>
  Public Function GetAppointments(dFrom As DateTime, dTo As DateTime, iMaxRows As Integer) As String
    Dim xResult As dbPacket = New dbResult().Packet
    For Each oItem As Object In Items("AppointmentsFolder", 9, Function(o) o.Start < dTo AndAlso o.End > dFrom, Function(o) o.Start, iMaxRows)
      Dim xRow As New dbPacket("Appointment")
      xRow.Value("Id") = oItem.EntryID
      xRow.Value("Subject") = oItem.Subject
      xRow.Value("Location") = oItem.Location
      xRow.Value("Start") = oItem.Start
      xRow.Value("End") = oItem.End
      ' Outlook's busy states free, tentative, busy, out of office and working elsewhere.
      xRow.Value("Profile") = Choose(oItem.BusyStatus + 1, "AVAILABLE", "TENTATIVE", "BUSY", "AWAY", "AVAILABLE")
      If xResult.Count = 1 Then
        xResult.Value("Subject") = xRow.Value("Subject")
        xResult.Value("Location") = xRow.Value("Location")
        xResult.Value("Profile") = xRow.Value("Profile")
      End If
      xResult.Append(xRow)
    Next
    Return xResult.OuterXml
  End Function

  ''' <summary>
  ''' Tasks of the tasks folder due within the range, soonest first.
  ''' </summary>
  Public Function GetTasks(dFrom As DateTime, dTo As DateTime, iMaxRows As Integer) As String
    Dim xResult As dbPacket = New dbResult().Packet
    For Each oItem As Object In Items("TasksFolder", 13, Function(o) o.DueDate >= dFrom AndAlso o.DueDate <= dTo, Function(o) o.DueDate, iMaxRows)
      Dim xRow As New dbPacket("Task")
      xRow.Value("Id") = oItem.EntryID
      xRow.Value("Subject") = oItem.Subject
      xRow.Value("DueDate") = oItem.DueDate
      xResult.Append(xRow)
    Next
    Return xResult.OuterXml
  End Function

  ''' <summary>
  ''' The inbox's messages, newest first; a thread is the messages from one sender, and its id is
  ''' the sender's address. An empty ThreadId in the filter takes every thread.
  ''' </summary>
  Private Function Messages(xFilter As dbPacket) As List(Of dbPacket)
    Messages = New List(Of dbPacket)
    Dim sThreadId As String = xFilter.Value("ThreadId")
    For Each oItem As Object In Items("MessagesFolder", 6, Function(o) Len(sThreadId) = 0 OrElse o.SenderEmailAddress = sThreadId, Function(o) o.ReceivedTime)
      Dim xRow As New dbPacket("Message")
      xRow.Value("Id") = oItem.EntryID
      xRow.Value("ThreadId") = oItem.SenderEmailAddress
      xRow.Value("From") = oItem.SenderName
      xRow.Value("Subject") = oItem.Subject
      xRow.Value("Text") = oItem.Body
      xRow.Value("Time") = oItem.ReceivedTime
      Messages.Insert(0, xRow)
    Next
  End Function

  ''' <summary>
  ''' Page iPageNo (from 1) of the rows, iMaxRows a page.
  ''' </summary>
  Private Function Page(Rows As List(Of dbPacket), iMaxRows As Integer, iPageNo As Integer) As String
    Dim xResult As dbPacket = New dbResult().Packet
    For i As Integer = (iPageNo - 1) * iMaxRows To Math.Min(Rows.Count, iPageNo * iMaxRows) - 1
      xResult.Append(Rows(i))
    Next
    Return xResult.OuterXml
  End Function

  ''' <summary>
  ''' One row a thread: its newest message, named Thread, with the thread's id as Id.
  ''' </summary>
  Public Function GetThreads(sFilter As String, iMaxRows As Integer, iPageNo As Integer) As String
    Dim Threads As New List(Of dbPacket)
    For Each xRow As dbPacket In Messages(UCDatabase.StringToPacket(sFilter))
      If Threads.Exists(Function(x) x.Id = xRow.Value("ThreadId")) Then Continue For
      Dim xThread As New dbPacket("Thread")
      xThread.Merge(xRow)
      xThread.Value("Id") = xRow.Value("ThreadId")
      Threads.Add(xThread)
    Next
    Return Page(Threads, iMaxRows, iPageNo)
  End Function

  Public Function GetMessages(sFilter As String, iMaxRows As Integer, iPageNo As Integer) As String
    Return Page(Messages(UCDatabase.StringToPacket(sFilter)), iMaxRows, iPageNo)
  End Function

  ''' <summary>
  ''' Sends the packet's Subject and Text as an email to the destination.
  ''' </summary>
  Public Function SendMessage(sDestination As String, sPacket As String) As String
    Dim xPacket As dbPacket = UCDatabase.StringToPacket(sPacket)
    Dim oItem As Object = m_Session.GetDefaultFolder(16).Items.Add("IPM.Note")
    oItem.To = sDestination
    oItem.Subject = xPacket.Value("Subject")
    oItem.Body = xPacket.Value("Text")
    oItem.Send()
    Return "SUCCESS"
  End Function

  ''' <summary>
  ''' The plug-in's actions, run here: the new item is opened, a phone activity added with
  ''' ADDPHONEACTIVITY is saved, and any other action shows the contact.
  ''' </summary>
  Public Function DoAction(sAction As String, sContactId As String, Optional sValues As String = "<Values/>") As String
    Dim xValues As dbPacket = UCDatabase.StringToPacket(sValues)
    Dim oItem As Object
    Select Case UCase(sAction)
      Case "CREATEAPPOINTMENT"
        oItem = m_Session.GetDefaultFolder(9).Items.Add("IPM.Appointment")
        oItem.Start = CDate(xValues.Value("Date", Now))
        oItem.End = oItem.Start
        oItem.Recipients.Add(xValues.Value("Data\Device" & m_Config.Value("Id") & "\Email"))
      Case "CREATEEMAIL"
        oItem = m_Session.GetDefaultFolder(16).Items.Add("IPM.Mail")
        oItem.To = xValues.Value("Data\Device" & m_Config.Value("Id") & "\Email")
      Case "CREATECONTACT"
        oItem = m_Session.GetDefaultFolder(10).Items.Add("IPM.Contact")
        oItem.Name = xValues.Value("DisplayName")
      Case "ADDPHONEACTIVITY", "CREATEPHONEACTIVITY"
        oItem = m_Session.GetDefaultFolder(11).Items.Add("IPM.Activity")
        oItem.Type = "Phone Call"
        oItem.Subject = xValues.Value("Subject", "Phone call")
        oItem.Body = xValues.Value("Description", "Phone call")
        ' Start comes in UTC; the activity is linked to its contact.
        oItem.Start = CDate(xValues.Value("Start", Now)).ToLocalTime
        Dim oContact As Object = Nothing
        If Left(sContactId, 4) <> "GAL:" Then oContact = m_Session.GetItemFromID(sContactId)
        If oContact IsNot Nothing Then oItem.Links.Add(oContact)
        If UCase(sAction) = "ADDPHONEACTIVITY" Then
          oItem.Duration = Math.Max(1, Int(xValues.Value("DurationTotal", 0) / 60 + 0.5))
          oItem.Save()
          Return "SUCCESS"
        End If
      Case Else
        If Left(sContactId, 4) = "GAL:" Then
          For Each oEntry As Object In m_Session.AddressLists("Global Address List").AddressEntries
            If "GAL:" & oEntry.ID = sContactId Then oEntry.Details(0)
          Next
          Return "SUCCESS"
        End If
        oItem = m_Session.GetItemFromID(sContactId)
        If oItem Is Nothing Then Return New dbResult("FAILURE", "NOTFOUND").Packet.OuterXml
    End Select
    oItem.Display()
    Return "SUCCESS"
  End Function

  ''' <summary>
  ''' A contact's picture saved to a temporary file, whose path is returned; "" when it has none.
  ''' </summary>
  Public Function GetPicture(sPicture As String, sState As String) As String
    Dim oItem As Object = Nothing
    If Left(sPicture, 4) <> "GAL:" Then oItem = m_Session.GetItemFromID(sPicture)
    If oItem Is Nothing OrElse Not oItem.HasPicture Then Return ""
    For Each oAttachment As Object In oItem.Attachments
      If oAttachment.FileName = "ContactPicture.jpg" Then
        Dim sFile As String = IO.Path.GetTempFileName()
        oAttachment.SaveAsFile(sFile)
        Return sFile
      End If
    Next
    Return ""
  End Function

  ''' <summary>
  ''' Takes a snapshot of the contacts, whatever sType, that CacheRecord hands out one at a time.
  ''' </summary>
  Public Function CacheStart(sType As String) As String
    m_Cache = New Queue(Of dbPacket)(Contacts())
    Return "SUCCESS"
  End Function

  ''' <summary>
  ''' The next record of the snapshot as a result packet, or "EOF" once it has run out.
  ''' </summary>
  Public Function CacheRecord() As String
    If m_Cache.Count = 0 Then Return "EOF"
    Dim xResult As dbPacket = New dbResult().Packet
    xResult.Append(m_Cache.Dequeue())
    Return xResult.OuterXml
  End Function

  Public Function CacheStop() As String
    m_Cache.Clear()
    Return "SUCCESS"
  End Function

End Class
