''' <summary>
''' The data jobs, through Device as the client calls it, answered by the helper from the Outlook
''' stand-in's store.
''' </summary>
Public Class DeviceTests

  <Fact>
  Public Sub StartsTheHelperLoadsAndUnloads()
    ' After NewDevice the device is READY and at least one helper process is running.
    Dim oDevice = NewDevice()
    Assert.Equal("READY", oDevice.State)
    Assert.NotEmpty(Helpers())
    Assert.Equal("SUCCESS", oDevice.Unload().Value("Result"))
  End Sub

  <Fact>
  Public Sub ReconnectsToANewHelperWithTheStoredConfiguration()
    ' The stored configuration picks the Team folder. The search after the restart returns that
    ' folder's contact, which shows the new helper was given the stored configuration rather than
    ' the defaults.
    Dim oDevice = NewDevice("<Configuration><Id>t1</Id><ContactsFolder>Team</ContactsFolder></Configuration>")
    For Each iPid In Helpers()
      Process.GetProcessById(iPid).Kill()
    Next
    ' State is read 500 ms after the helpers are killed, so reconnecting has to be done within
    ' that time.
    Threading.Thread.Sleep(500)
    Assert.Equal("READY", oDevice.State)
    Assert.Equal("Dora Team", oDevice.Search("Contacts", New dbPacket("Filter")).Value("Contact\ContactName"))
  End Sub

  <Fact>
  Public Sub SearchFindsContactsByTheFilterText()
    ' The filter text "LEE" in capitals still finds c1, so the match ignores case.
    Dim Found = Rows(NewDevice().Search("Contacts", Packet("<Filter><Text>LEE</Text></Filter>")), "Contact")
    Assert.Single(Found)
    Assert.Equal("c1", Found(0).Id)
    Assert.Equal("Acme", Found(0).Value("CompanyName"))
  End Sub

  <Fact>
  Public Sub EmptyFilterFindsEveryContactAndTheGlobalAddressList()
    Dim Found = Rows(NewDevice().Search("Contacts", New dbPacket("Filter")), "Contact")
    ' An empty filter returns every contact in the store, followed by the address list entry with
    ' its "GAL:" prefix, in that order.
    Assert.Equal({"c1", "c2", "GAL:g1"}, Found.Select(Function(x) x.Id).ToArray())
  End Sub

  <Fact>
  Public Sub GetContactDataGivesOneContactAndFailsForAnUnknownId()
    Dim oDevice = NewDevice()
    Assert.Equal("carl@brill.test", oDevice.GetContactData("Contacts", "c2").Value("Email"))
    Assert.Equal("Bob Gray", oDevice.GetContactData("Contacts", "GAL:g1").Value("ContactName"))
    ' An unknown id gives a FAILURE result rather than an exception.
    Assert.Equal("FAILURE", oDevice.GetContactData("Contacts", "nobody").Value("Result"))
  End Sub

  <Fact>
  Public Sub GetAppointmentsGivesTheDaysMeetingsAndTheAbsenceText()
    ' The day holds a1 and a2. AbsenceText joins the subject with the location in brackets. A
    ' limit of 1 row returns only one appointment.
    Dim Result = NewDevice().GetAppointments(#12/15/2026#, #12/16/2026#, 10)
    Assert.Equal({"a1", "a2"}, Rows(Result, "Appointment").Select(Function(x) x.Id).ToArray())
    Assert.Equal("Review (Room 4)", Result.Value("AbsenceText"))
    Assert.Single(Rows(NewDevice().GetAppointments(#12/15/2026#, #12/16/2026#, 1), "Appointment"))
  End Sub

  <Fact>
  Public Sub AMeetingWithoutSubjectThatIsNotAvailableIsCalledMeeting()
    ' Starting the range at 1 PM leaves the meeting that has no subject. Because it is not
    ' available, Profile becomes AWAY and the text falls back to "Meeting".
    Dim Result = NewDevice().GetAppointments(#12/15/2026 1:00:00 PM#, #12/16/2026#, 10)
    Assert.Equal("AWAY", Result.Value("Profile"))
    Assert.Equal("Meeting", Result.Value("AbsenceText"))
  End Sub

  <Fact>
  Public Sub AppointmentsFolderNoneGivesNoAppointments()
    ' "None" turns appointments off. The answer is still SUCCESS, with no rows and an empty
    ' AbsenceText.
    Dim Result = NewDevice("<Configuration><AppointmentsFolder>None</AppointmentsFolder></Configuration>").GetAppointments(#12/1/2026#, #12/31/2026#, 10)
    Assert.Equal("SUCCESS", Result.Value("Result"))
    Assert.Empty(Rows(Result, "Appointment"))
    Assert.Equal("", Result.Value("AbsenceText"))
  End Sub

  <Fact>
  Public Sub GetTasksGivesTheTasksDueInTheRange()
    Dim Found = Rows(NewDevice().GetTasks(#12/1/2026#, #12/31/2026#, 10), "Task")
    Assert.Single(Found)
    Assert.Equal("File report", Found(0).Value("Subject"))
  End Sub

  <Fact>
  Public Sub GetThreadsGivesOneThreadASenderNewestFirst()
    ' A Nothing filter is accepted. Threads are keyed by the sender's address and come newest
    ' first, and the subject comes from that sender's newest message.
    Dim Found = Rows(NewDevice().GetThreads(Nothing, 10), "Thread")
    Assert.Equal({"ann@acme.test", "carl@brill.test"}, Found.Select(Function(x) x.Id).ToArray())
    Assert.Equal("Again", Found(0).Value("Subject"))
  End Sub

  <Fact>
  Public Sub GetMessagesPagesAThreadsMessages()
    Dim oDevice = NewDevice()
    Dim Filter = Packet("<Filter><ThreadId>ann@acme.test</ThreadId></Filter>")
    ' Pages are numbered from 1. With one row per page, page 2 gives the second newest message,
    ' and page 3 is past the end and gives no rows.
    Assert.Equal({"m2", "m1"}, Rows(oDevice.GetMessages(Filter, 10), "Message").Select(Function(x) x.Id).ToArray())
    Assert.Equal({"m1"}, Rows(oDevice.GetMessages(Filter, 1, 2), "Message").Select(Function(x) x.Id).ToArray())
    Assert.Empty(Rows(oDevice.GetMessages(Filter, 1, 3), "Message"))
  End Sub

  <Fact>
  Public Sub SendMessageSendsAnEmail()
    Assert.Equal("SUCCESS", NewDevice().SendMessage("carl@brill.test", Packet("<Packet><Subject>Lunch</Subject><Text>At one?</Text></Packet>")).Value("Result"))
    ' The store file is read back to find the item addressed to the recipient. Its Body holds the
    ' packet's Text, and it carries a Sent element.
    Dim Sent = Packet(IO.File.ReadAllText(StoreFile)).XmlElement("").SelectSingleNode("//Item[To='carl@brill.test']")
    Assert.Equal("At one?", Sent("Body").InnerText)
    Assert.NotNull(Sent("Sent"))
  End Sub

  <Fact>
  Public Sub ValidateDestinationRejectsAnEmailAddressOnlyWhenSendEmailIsOn()
    ' Without SendEmail, a bare address passes. With SendEmail set to Yes, a bare address is
    ' rejected even when padded with spaces, while text with a name before the address and a phone
    ' number both pass.
    Assert.Equal(Interfaces.ValidationResult.SUCCESS, NewDevice().ValidateDestination("ann@acme.test", False))
    Dim oDevice = NewDevice("<Configuration><SendEmail>Yes</SendEmail></Configuration>")
    Assert.Equal(Interfaces.ValidationResult.INVALIDEMAIL, oDevice.ValidateDestination(" ann@acme.test ", False))
    Assert.Equal(Interfaces.ValidationResult.SUCCESS, oDevice.ValidateDestination("Ann ann@acme.test", False))
    Assert.Equal(Interfaces.ValidationResult.SUCCESS, oDevice.ValidateDestination("5550101", False))
  End Sub

  <Fact>
  Public Sub GetPictureGivesTheIconAndAContactsPicture()
    Dim Picture As New IO.MemoryStream
    Dim Image As New Drawing.Bitmap(3, 2)
    Image.Save(Picture, Drawing.Imaging.ImageFormat.Png)
    ' The store is changed so that c1's address element is replaced by a ContactPicture.jpg
    ' attachment holding a 3 by 2 PNG, base64-encoded.
    Dim oDevice = NewDevice(sStore:=Replace(Store, "<Email1Address>ann@acme.test</Email1Address>", "<Attachment FileName='ContactPicture.jpg'>" & Convert.ToBase64String(Picture.ToArray()) & "</Attachment>"))
    ' "ICON" gives a 16 pixel wide icon, and c1 gives its 3 pixel wide attachment. c2, which has
    ' no picture, gives Nothing when an empty second argument is passed.
    Assert.Equal(16, oDevice.GetPicture("ICON").Width)
    Assert.Equal(3, oDevice.GetPicture("c1").Width)
    Assert.Null(oDevice.GetPicture("c2", ""))
  End Sub

  <Fact>
  Public Sub GetPropertyAnswersTheClientsQuestions()
    Dim oDevice = NewDevice()
    ' GetProperty's answer depends on the name asked for: a packet, a settings control, an image
    ' or a string.
    Assert.Equal("t1", oDevice.GetProperty("Configuration").Value("Id"))
    Assert.Equal("Configuration1", oDevice.GetProperty("ConfigurationControls").Value("Page1\Id"))
    Assert.IsType(Of devOutlook.ConfigControl2)(oDevice.GetProperty("Configuration1"))
    Assert.Equal("Yes", oDevice.GetProperty("Capabilities").Value("Messages"))
    Assert.Equal(32, oDevice.GetProperty("Icon32").Width)
    Assert.Equal("Microsoft Outlook", oDevice.GetProperty("Name"))
    Assert.Equal("Device", oDevice.GetProperty("Type"))
    Assert.Contains("Loaded", oDevice.GetProperty("Log").OuterXml)
  End Sub

  <Fact>
  Public Sub ADeviceWithoutAnIdGetsOne()
    Dim oDevice = NewDevice("<Configuration><Name>Mine</Name></Configuration>")
    ' A configuration without an Id gets a new Id of 36 characters, while its Name is kept.
    Assert.Equal(36, Len(oDevice.Id))
    Assert.Equal("Mine", oDevice.GetProperty("Name"))
  End Sub

  <Fact>
  Public Sub TheCacheHandsOutOneRecordACallUntilItRunsOut()
    Dim oDevice = NewDevice()
    ' The calls must come in order: CacheStart first, then CacheRecord, which returns one record
    ' per call until its Result turns to EOF, then CacheStop.
    Assert.Equal("SUCCESS", oDevice.CacheStart("Contacts").Value("Result"))
    Dim Ids As New List(Of String)
    Dim Record = oDevice.CacheRecord()
    Do While Record.Value("Result") = "SUCCESS"
      Ids.Add(Record.Value("Contact\Id"))
      Record = oDevice.CacheRecord()
    Loop
    Assert.Equal({"c1", "c2", "GAL:g1"}, Ids.ToArray())
    Assert.Equal("EOF", Record.Value("Result"))
    Assert.Equal("SUCCESS", oDevice.CacheStop().Value("Result"))
  End Sub

  <Fact>
  Public Sub UnsupportedCommandsAnswerCommandNotSupported()
    ' The device is never initialized, and these commands still answer FAILURE with the reason
    ' COMMANDNOTSUPPORTED.
    Dim oDevice As New devOutlook.Device
    For Each Result In {oDevice.Delete("Contacts", "c1"), oDevice.Save("Contacts", "c1", New dbPacket), oDevice.SetRead("Message", "m1", True)}
      Assert.Equal("FAILURE", Result.Value("Result"))
      Assert.Equal("COMMANDNOTSUPPORTED", Result.Value("Reason"))
    Next
  End Sub

End Class
