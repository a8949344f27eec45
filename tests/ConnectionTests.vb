''' <summary>
''' Call connections: the client's own device, handed in with SetProperty, feeds Device's connection
''' table, which raises DeviceEvent packets with the call's actions.
''' </summary>
Public Class ConnectionTests

  ''' <summary>
  ''' Stands in for the client's own device.
  ''' </summary>
  Private Class ClientDevice
    Implements Interfaces.IDeviceAll
    ''' <summary>
    ''' Device follows this event once SetProperty has handed it this object.
    ''' </summary>
    Public Event DeviceEvent(Vars As dbPacket) Implements Interfaces.IDeviceAll.DeviceEvent
    Public Sub Raise(sEvent As String, sHostId As String, Optional sState As String = "", Optional sMore As String = "")
      ' sMore is inserted as raw XML, so callers can pass extra elements. State stays empty when
      ' it is not given, as it is for CONNECTIONREMOVE.
      RaiseEvent DeviceEvent(Packet("<Packet><Event>" & sEvent & "</Event><ConnectionId>" & sHostId & "</ConnectionId><State>" & sState & "</State>" & sMore & "</Packet>"))
    End Sub
  End Class

  ''' <summary>
  ''' xUnit builds a new instance of this class for each test, so every test starts with an empty
  ''' connection table and an empty Events list.
  ''' </summary>
  Private ReadOnly oDevice As New devOutlook.Device
  Private ReadOnly Client As New ClientDevice
  Private ReadOnly Events As New List(Of dbPacket)

  Public Sub New()
    oDevice.SetProperty("Device", Client)
    ' Events keeps every DeviceEvent in the order it was raised. Events(0), Events(1) and so on
    ' follow the raises that produced an event.
    AddHandler oDevice.DeviceEvent, Sub(Vars) Events.Add(Vars)
  End Sub

  Private Function ActionTexts(Vars As dbPacket) As String
    ' Only children named Action are counted, because Actions also holds plain values such as
    ' HangupConnectionId.
    Return String.Join(";", Vars.SubPacket("Actions").SubPackets.Where(Function(x) x.Name = "Action").Select(Function(x) x.Value("Text")))
  End Function

  <Fact>
  Public Sub ACallRingsIsAnsweredAndClears()
    ' The first call takes slot 1, and GetConnection(1) reads that slot. The device's default
    ' property maps the call's Id back to the same slot, 1. A ringing call is Inbound and becomes
    ' the ringing connection.
    Client.Raise("CONNECTIONUPDATE", "h1", "RINGING", "<Number>5550101</Number>")
    Dim Call1 = oDevice.GetConnection(1)
    Assert.Equal(1, oDevice.ConnectionsCount)
    Assert.Equal("h1", Call1.HostId)
    Assert.Equal("Inbound", Call1.Direction)
    Assert.Equal(Call1.Id, oDevice.RingingConnectionId)
    Assert.Equal(1, oDevice(Call1.Id))
    Assert.Equal("h1", Events(0).Value("ConnectionId"))
    Assert.Equal("5550101", Events(0).Value("Call\CallerTel"))
    Assert.Equal("Answer;Deflect", ActionTexts(Events(0)))

    ' Once the call is connected, Missed becomes "0" and the actions switch to those of a call in
    ' progress. HangupConnectionId points at this call.
    Client.Raise("CONNECTIONUPDATE", "h1", "CONNECTED")
    Assert.Equal("CONNECTED", oDevice.GetConnection(Call1.Id).State)
    Assert.Equal(Call1.Id, oDevice.ConnectedConnectionId)
    Assert.Equal("0", oDevice.GetConnectionValue(Call1.Id, "Missed"))
    Assert.Equal("Hangup;Hold;Consult;Transfer;Conference;Send digits", ActionTexts(Events(1)))
    Assert.Equal(Call1.Id, Events(1).Value("Actions\HangupConnectionId"))

    ' Removing the last call raises an event with Reset set to 1. It also empties the table and
    ' clears ActiveConnectionId to "".
    Client.Raise("CONNECTIONREMOVE", "h1")
    Assert.Equal("CONNECTIONREMOVE", Events(2).Value("Event"))
    Assert.Equal("1", Events(2).Value("Reset"))
    Assert.Equal(0, oDevice.ConnectionsCount)
    Assert.Null(oDevice.GetConnection(Call1.Id))
    Assert.Equal("", oDevice.ActiveConnectionId)
  End Sub

  <Fact>
  Public Sub AClearedSlotIsReusedByTheNextCall()
    ' Here is how the slots move: h1 takes slot 1 and h2 takes slot 2. Removing h1 frees slot 1,
    ' so h3 takes slot 1 rather than slot 3. A ringing call that is not yet answered carries
    ' Missed "1" and a Start value, and a dialing call is Outbound.
    Client.Raise("CONNECTIONUPDATE", "h1", "RINGING")
    Client.Raise("CONNECTIONUPDATE", "h2", "DIALING")
    Client.Raise("CONNECTIONREMOVE", "h1")
    Client.Raise("CONNECTIONUPDATE", "h3", "RINGING")
    Assert.Equal("h3", oDevice.GetConnection(1).HostId)
    Assert.Equal("1", oDevice.GetConnection(1).Value("Missed"))
    Assert.True(oDevice.GetConnection(1).HasValue("Start"))
    Assert.Equal("Outbound", oDevice.GetConnection(2).Direction)
    Assert.Equal("h3", oDevice.GetConnectionFromHostId("h3").HostId)
    Assert.Equal(2, oDevice.ConnectionsCount)
  End Sub

  <Fact>
  Public Sub PreviousConnectionHandsTheSlotToTheNewHostId()
    Client.Raise("CONNECTIONUPDATE", "h1", "CONNECTED")
    Dim sId As String = oDevice.GetConnection(1).Id
    ' PreviousConnection moves the slot over to the new host id. The count stays at 1 and the
    ' connection keeps its Id.
    Client.Raise("CONNECTIONUPDATE", "h9", "CONNECTED", "<PreviousConnection>h1</PreviousConnection>")
    Assert.Equal(1, oDevice.ConnectionsCount)
    Assert.Equal("h9", oDevice.GetConnection(sId).HostId)
  End Sub

  <Fact>
  Public Sub AnUpdateForAnUnknownCallIsDroppedAndAKnownOneKeepsItsState()
    ' An UPDATE for an unknown host raises no event and takes no slot. For a known call, UPDATE
    ' keeps the earlier state (HELD) and still stores the new values.
    Client.Raise("CONNECTIONUPDATE", "h5", "UPDATE")
    Assert.Empty(Events)
    Assert.Equal(0, oDevice.ConnectionsCount)
    Client.Raise("CONNECTIONUPDATE", "h1", "HELD")
    Client.Raise("CONNECTIONUPDATE", "h1", "UPDATE", "<Note>x</Note>")
    Assert.Equal("HELD", oDevice.GetConnection(1).State)
    Assert.Equal("x", oDevice.GetConnection(1).Value("Note"))
  End Sub

  <Fact>
  Public Sub WhileACallIsHeldTheOtherCallOffersToCompleteTheConsultation()
    ' The actions follow the calls: a held call offers Unhold and Make call. A second call that is
    ' dialing offers Complete and Cancel. Once that second call connects, it also offers
    ' Conference and Send digits, and its action text carries the held call's id.
    Client.Raise("CONNECTIONUPDATE", "h1", "HELD")
    Assert.Equal("Unhold;Make call", ActionTexts(Events(0)))
    Client.Raise("CONNECTIONUPDATE", "h2", "DIALING")
    Assert.Equal("Complete;Cancel", ActionTexts(Events(1)))
    Client.Raise("CONNECTIONUPDATE", "h2", "CONNECTED")
    Assert.Equal("Complete;Conference;Cancel;Send digits", ActionTexts(Events(2)))
    Assert.Contains("HeldConnectionId=" & oDevice.HeldConnectionId, Events(2).Value("Actions\Action\Action"))
    Dim sState As String = "HELD,HELDXFER"
    ' An empty id with a comma-separated list of states finds a connection in any of those states,
    ' here the held h1.
    Assert.Equal("h1", oDevice.GetConnection("", sState).HostId)
  End Sub

  <Fact>
  Public Sub ActionsOffTheCapabilitiesAreLeftOut()
    ' DIALBACK offers only Hangup, and HELDXFER offers Make call and Cancel.
    Client.Raise("CONNECTIONUPDATE", "h1", "DIALBACK")
    Assert.Equal("Hangup", ActionTexts(Events(0)))
    Client.Raise("CONNECTIONUPDATE", "h1", "HELDXFER")
    Assert.Equal("Make call;Cancel", ActionTexts(Events(1)))
  End Sub

  <Fact>
  Public Sub ConnectionReadsDirectionAndDurationFromItsValues()
    ' The Direction codes map to names: "o" gives Outbound, and an unknown code such as "x" gives
    ' Unknown. DurationTotal counts seconds since a UTC Start. The range 90 to 92 allows for time
    ' passing during the test, and a connection with no Start gives 0.
    Dim Call1 As New devOutlook.Connection
    Call1.Value("Direction") = "o"
    Call1.Value("Start") = Date.Now.ToUniversalTime.AddSeconds(-90)
    Assert.Equal("Outbound", Call1.Direction)
    Assert.InRange(Call1.DurationTotal, 90, 92)
    Call1.Value("Direction") = "x"
    Assert.Equal("Unknown", Call1.Direction)
    Assert.Equal(0, New devOutlook.Connection().DurationTotal)
  End Sub

End Class
