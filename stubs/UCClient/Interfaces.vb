' Stand-in for the client program that loads the plug-in: the interfaces it calls devices through,
' holding the members that Device implements.
Namespace Interfaces

  Public Enum ValidationResult
    SUCCESS
    INVALIDEMAIL
  End Enum

  Public Interface IDevice
    Event DeviceEvent(Vars As dbPacket)
    Event PendingEvent(Result As dbResult)
    Property Id As String
    Property Disabled As Boolean
  End Interface

  ''' <summary>
  ''' The client's own device, whose events a plug-in may follow.
  ''' </summary>
  Public Interface IDeviceAll
    Event DeviceEvent(Vars As dbPacket)
  End Interface

  Public Interface IBranding
    Function GetText(sName As String, sDefault As String) As String
  End Interface

  Public Interface IDeviceTelephony
  End Interface

  Public Interface IDeviceContacts
    Function Initialize(Config As dbPacket) As dbResult
    Function Load() As dbResult
    Function Unload() As dbResult
    Function DoAction(sAction As String, sContactId As String) As dbResult
    Function DoAction(sAction As String, sContactId As String, xValues As dbPacket) As dbResult
    Function Delete(sType As String, sEntityId As String) As dbResult
    Function Save(sType As String, sEntityId As String, xValues As dbPacket) As dbResult
    Function GetActions(oEntity As dbPacket, sEntityType As String) As dbPacket
    Function GetPicture(sPicture As String) As System.Drawing.Image
  End Interface

  Public Interface IDeviceCalendar
    Function Initialize(Config As dbPacket) As dbResult
    Function Load() As dbResult
    Function Unload() As dbResult
    Function GetAppointments(dFrom As DateTime, dTo As DateTime, iMaxRows As Integer) As dbResult
    Function DoAction(sAction As String, sContactId As String) As dbResult
    Function Delete(sType As String, sEntityId As String) As dbResult
    Function Save(sType As String, sEntityId As String, xValues As dbPacket) As dbResult
    Function GetActions(oEntity As dbPacket, sEntityType As String) As dbPacket
    Function GetPicture(sPicture As String) As System.Drawing.Image
  End Interface

  Public Interface IDeviceTasks
    Function Initialize(Config As dbPacket) As dbResult
    Function Load() As dbResult
    Function Unload() As dbResult
    Function GetTasks(dFrom As DateTime, dTo As DateTime, iMaxRows As Integer) As dbResult
    Function DoAction(sAction As String, sContactId As String) As dbResult
    Function Delete(sType As String, sEntityId As String) As dbResult
    Function Save(sType As String, sEntityId As String, xValues As dbPacket) As dbResult
    Function GetActions(oEntity As dbPacket, sEntityType As String) As dbPacket
    Function GetPicture(sPicture As String) As System.Drawing.Image
  End Interface

  Public Interface IDeviceMessaging
    Function Initialize(Config As dbPacket) As dbResult
    Function Load() As dbResult
    Function Unload() As dbResult
    Function GetThreads(Filter As dbPacket, iMaxRows As Integer) As dbResult
    Function GetThreads(Filter As dbPacket, iMaxRows As Integer, iPageNo As Integer) As dbResult
    Function GetMessages(Filter As dbPacket, iMaxRows As Integer) As dbResult
    Function GetMessages(Filter As dbPacket, iMaxRows As Integer, iPageNo As Integer) As dbResult
    Function SendMessage(Destination As String, Packet As dbPacket) As dbResult
    Function SetRead(sEntityType As String, sMessageId As String, bRead As Boolean) As dbResult
    Function DoAction(sAction As String, sContactId As String) As dbResult
    Function GetActions(oEntity As dbPacket, sEntityType As String) As dbPacket
    Function GetPicture(sPicture As String) As System.Drawing.Image
  End Interface

End Namespace
