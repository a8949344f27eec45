''' <summary>
''' DoAction's actions, run in the plug-in's process through the Outlook stand-in (NewMethod on, the
''' default) or handed to the helper (NewMethod=0).
''' </summary>
Public Class ActionTests

  Private ReadOnly Contact As dbPacket = Packet("<Contact><Id>c1</Id><Email>ann@acme.test</Email></Contact>")
  ''' <summary>
  ''' DisplayName becomes the new contact's name. Date becomes both the start and the end of a
  ''' created appointment, so that appointment has no length. The nested Data element holds an
  ''' address under a node named after the device.
  ''' </summary>
  Private ReadOnly Values As dbPacket = Packet("<Values><Date>2026-12-20T09:00:00</Date><DisplayName>Eve New</DisplayName><Data><Devicet1><Email>ann@acme.test</Email></Devicet1></Data></Values>")

  ''' <summary>
  ''' Journal reads the store file again on every call, so it always sees what the last action
  ''' wrote. It selects the items of the folder whose Default attribute is 11.
  ''' </summary>
  Private Function Journal() As Xml.XmlNodeList
    Return Packet(IO.File.ReadAllText(StoreFile)).XmlElement("").SelectNodes("//Folder[@Default='11']/Item")
  End Function

  <Fact>
  Public Sub GetActionsOffersWhatTheContactAllows()
    Dim oDevice As New devOutlook.Device
    ' The actions are compared as an array, so their order matters as well as their names.
    Dim Actions = oDevice.GetActions(Contact, "Contact").SubPackets.Select(Function(x) x.Value("Action")).ToArray()
    Assert.Equal({"CreatePhoneActivity", "CreateEmail", "CreateAppointment"}, Actions)
    Assert.Single(oDevice.GetActions(Packet("<Contact><Id>c2</Id></Contact>"), "Contact").SubPackets)
    Assert.Empty(oDevice.GetActions(Packet("<Contact><Email>x@y</Email></Contact>"), "Contact").SubPackets)
  End Sub

  <Fact>
  Public Sub CreateAppointmentOpensAMeetingWithTheContact()
    Dim oDevice = NewDevice()
    ' The action name is taken from the third entry that GetActions returns, rather than typed
    ' here. The call therefore uses the exact text the device hands out.
    Dim sAction As String = oDevice.GetActions(Contact, "Contact").Value("Action3\Action")
    ' The result is checked inside the lambda, so it is verified while Printed captures the line
    ' the action writes.
    Dim sLine = Printed(Sub() Assert.Equal("SUCCESS", oDevice.DoAction(sAction, "c1", Values).Value("Result")))
    Assert.StartsWith("Display IPM.Appointment Start=2026-12-20T09:00:00 End=2026-12-20T09:00:00 Recipients=ann@acme.test", sLine)
  End Sub

  <Fact>
  Public Sub CreateEmailOpensAMailToTheContact()
    Dim oDevice = NewDevice()
    Assert.StartsWith("Display IPM.Mail To=ann@acme.test", Printed(Sub() oDevice.DoAction("CreateEmail", "c1", Values)))
  End Sub

  <Fact>
  Public Sub CreateContactOpensANewContact()
    Dim oDevice = NewDevice()
    Assert.StartsWith("Display IPM.Contact Name=Eve New", Printed(Sub() oDevice.DoAction("CreateContact", "", Values)))
  End Sub

  <Fact>
  Public Sub CreatePhoneActivityOpensAPhoneCall()
    Dim oDevice = NewDevice()
    Dim sLine = Printed(Sub() oDevice.DoAction("CreatePhoneActivity", "c1", Packet("<Values><Subject>Call Ann</Subject></Values>")))
    ' The expected text stops at "Start=", so the start time itself is not checked. The journal
    ' stays empty because opening a phone activity saves nothing; only AddPhoneActivity does.
    Assert.StartsWith("Display IPM.Activity Type=Phone Call Subject=Call Ann Body=Phone call Links=c1 Start=", sLine)
    Assert.Equal(0, Journal().Count)
  End Sub

  <Theory>
  <InlineData("0", 1)>
  <InlineData("89", 1)>
  <InlineData("90", 2)>
  Public Sub AddPhoneActivitySavesTheCallInWholeMinutes(sSeconds As String, iMinutes As Integer)
    Dim oDevice = NewDevice()
    ' The call's start comes in UTC and is saved in local time, here an hour ahead.
    Dim sZone As String = Environ("TZ")
    ' ClearCachedData makes TimeZoneInfo read TZ again. The Finally block restores both the
    ' variable and the cache, so later tests run in the old zone even if the action throws.
    Environment.SetEnvironmentVariable("TZ", "Europe/Paris")
    TimeZoneInfo.ClearCachedData()
    Try
      oDevice.DoAction("AddPhoneActivity", "c1", Packet("<Values><Start>2026-12-15T10:00:00</Start><DurationTotal>" & sSeconds & "</DurationTotal></Values>"))
    Finally
      Environment.SetEnvironmentVariable("TZ", sZone)
      TimeZoneInfo.ClearCachedData()
    End Try
    Assert.Equal(1, Journal().Count)
    Assert.Equal(CStr(iMinutes), Journal()(0)("Duration").InnerText)
    Assert.Equal("2026-12-15T11:00:00", Journal()(0)("Start").InnerText)
    Assert.Equal("c1", Journal()(0)("Links").InnerText)
  End Sub

  <Fact>
  Public Sub AnyOtherActionShowsTheContactOrItsAddressEntry()
    Dim oDevice = NewDevice()
    ' "Show" matches no named action and falls to the default. An id with the GAL: prefix opens
    ' the address entry's details instead of a contact.
    Assert.StartsWith("Display IPM.Contact FullName=Ann Lee", Printed(Sub() oDevice.DoAction("Show", "c1")))
    Assert.StartsWith("Details Bob Gray Address=bob@corp.test", Printed(Sub() oDevice.DoAction("Show", "GAL:g1")))
  End Sub

  <Fact>
  Public Sub WithNewMethodOffTheHelperRunsTheActionAndTheAnswerIsPending()
    ' With NewMethod set to 0, the answer is PENDING. The journal is read straight after that
    ' answer, so this test expects the helper's write to be finished by the time the answer
    ' returns.
    Dim oDevice = NewDevice("<Configuration><Id>t1</Id><NewMethod>0</NewMethod></Configuration>")
    Assert.Equal("PENDING", oDevice.DoAction("AddPhoneActivity", "c1", Packet("<Values><DurationTotal>150</DurationTotal></Values>")).Value("Result"))
    Assert.Equal("3", Journal()(0)("Duration").InnerText)
    Assert.Equal("c1", Journal()(0)("Links").InnerText)
  End Sub

End Class
