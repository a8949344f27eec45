' The tests share one helper process and one Outlook store, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Seeds the Outlook stand-in's store, which the plug-in and its helper read, and starts devices
''' as the client does.
''' </summary>
Module Fixture

  ''' <summary>
  ''' One file in the temp directory serves every test, and each Seed overwrites it; because tests
  ''' run one at a time, no two tests share it at once.
  ''' </summary>
  Public ReadOnly StoreFile As String = IO.Path.Combine(IO.Path.GetTempPath(), "devOutlook-tests.xml")

  ''' <summary>
  ''' Tests can rely on these shapes: a Team folder nested inside Contacts, Journal and Drafts
  ''' folders with no items, a2 with no Subject, m3 with no Body, m1 and m2 from the same sender,
  ''' and one address list.
  ''' </summary>
  Public Const Store As String = "<Outlook><Store Name='Personal'>" &
    "<Folder Name='Contacts' Default='10' Type='2'>" &
    "<Item EntryID='c1' MessageClass='IPM.Contact'><FullName>Ann Lee</FullName><CompanyName>Acme</CompanyName><Email1Address>ann@acme.test</Email1Address><BusinessTelephoneNumber>555 0101</BusinessTelephoneNumber></Item>" &
    "<Item EntryID='c2' MessageClass='IPM.Contact'><FullName>Carl Diaz</FullName><CompanyName>Brill</CompanyName><Email1Address>carl@brill.test</Email1Address></Item>" &
    "<Folder Name='Team' Type='2'><Item EntryID='c3' MessageClass='IPM.Contact'><FullName>Dora Team</FullName></Item></Folder></Folder>" &
    "<Folder Name='Calendar' Default='9' Type='1'>" &
    "<Item EntryID='a1' MessageClass='IPM.Appointment'><Subject>Review</Subject><Location>Room 4</Location><Start>2026-12-15T10:00:00</Start><End>2026-12-15T11:00:00</End><BusyStatus>2</BusyStatus></Item>" &
    "<Item EntryID='a2' MessageClass='IPM.Appointment'><Start>2026-12-15T14:00:00</Start><End>2026-12-15T15:00:00</End><BusyStatus>3</BusyStatus></Item></Folder>" &
    "<Folder Name='Tasks' Default='13' Type='3'>" &
    "<Item EntryID='t1' MessageClass='IPM.Task'><Subject>File report</Subject><DueDate>2026-12-16T00:00:00</DueDate></Item>" &
    "<Item EntryID='t2' MessageClass='IPM.Task'><Subject>Old</Subject><DueDate>2026-11-01T00:00:00</DueDate></Item></Folder>" &
    "<Folder Name='Inbox' Default='6' Type='0'>" &
    "<Item EntryID='m1' MessageClass='IPM.Note'><SenderName>Ann Lee</SenderName><SenderEmailAddress>ann@acme.test</SenderEmailAddress><Subject>Hello</Subject><Body>First</Body><ReceivedTime>2026-12-14T09:00:00</ReceivedTime></Item>" &
    "<Item EntryID='m2' MessageClass='IPM.Note'><SenderName>Ann Lee</SenderName><SenderEmailAddress>ann@acme.test</SenderEmailAddress><Subject>Again</Subject><Body>Second</Body><ReceivedTime>2026-12-15T09:00:00</ReceivedTime></Item>" &
    "<Item EntryID='m3' MessageClass='IPM.Note'><SenderName>Carl Diaz</SenderName><SenderEmailAddress>carl@brill.test</SenderEmailAddress><Subject>Hi</Subject><ReceivedTime>2026-12-13T09:00:00</ReceivedTime></Item></Folder>" &
    "<Folder Name='Journal' Default='11' Type='4'/><Folder Name='Drafts' Default='16' Type='0'/></Store>" &
    "<AddressList Name='Global Address List'><AddressEntry ID='g1' Name='Bob Gray' Address='bob@corp.test'/></AddressList></Outlook>"

  ''' <summary>
  ''' Writes the store, and names it for the helper that the next device or settings panel starts.
  ''' </summary>
  Public Sub Seed(Optional sStore As String = Store)
    ' The variable is set in this process before anything else starts, so helpers started later by
    ' the device or settings panel inherit the file's path.
    Environment.SetEnvironmentVariable("OUTLOOK_STUB_DATA", StoreFile)
    ' WriteAllText replaces the whole file, so nothing from an earlier test's store is left
    ' behind.
    IO.File.WriteAllText(StoreFile, sStore)
  End Sub

  ''' <summary>
  ''' Seeding comes first, so the store file and the variable exist before the device is created.
  ''' Translation is set before Initialize, and Load runs only after Initialize.
  ''' </summary>
  Public Function NewDevice(Optional sConfig As String = "<Configuration><Id>t1</Id></Configuration>", Optional sStore As String = Store) As devOutlook.Device
    Seed(sStore)
    Dim oDevice As New devOutlook.Device
    oDevice.SetProperty("Translation", New Translation)
    oDevice.Initialize(UCDatabase.StringToPacket(sConfig))
    oDevice.Load()
    Return oDevice
  End Function

  Public Function Packet(sXml As String) As dbPacket
    Return UCDatabase.StringToPacket(sXml)
  End Function

  ''' <summary>
  ''' The rows of a result named sName.
  ''' </summary>
  Public Function Rows(Result As dbResult, sName As String) As List(Of dbPacket)
    ' Only direct subpackets are searched. If no row has the name, the result is an empty list,
    ' not Nothing.
    Return Result.Packet.SubPackets.FindAll(Function(x) x.Name = sName)
  End Function

  ''' <summary>
  ''' What the action printed to standard output.
  ''' </summary>
  Public Function Printed(Action As Action) As String
    Dim Writer As New IO.StringWriter
    Dim Original As IO.TextWriter = Console.Out
    Console.SetOut(Writer)
    ' The Finally restores the real Console.Out even when the action throws, so later output is
    ' not captured. The exception still reaches the caller.
    Try
      Action()
    Finally
      Console.SetOut(Original)
    End Try
    ' Holds only what was written while the action ran.
    Return Writer.ToString()
  End Function

  ''' <summary>
  ''' The processes of the helper program.
  ''' </summary>
  Public Function Helpers() As List(Of Integer)
    Helpers = New List(Of Integer)
    ' Each numeric directory under /proc is a process id, so this search works only where /proc
    ' exists.
    For Each sDir As String In IO.Directory.GetDirectories("/proc")
      Dim iPid As Integer
      If Integer.TryParse(IO.Path.GetFileName(sDir), iPid) AndAlso IO.File.Exists(sDir & "/cmdline") Then
        Try
          ' A process can exit between the listing and the read, which raises IOException; that
          ' process is skipped. The match is a substring check anywhere in the command line.
          If IO.File.ReadAllText(sDir & "/cmdline").Contains("devOutlookSrv.exe") Then Helpers.Add(iPid)
        Catch ex As IO.IOException
        End Try
      End If
    Next
  End Function

End Module
