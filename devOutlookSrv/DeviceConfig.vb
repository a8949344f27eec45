''' <summary>
''' Lists Outlook profiles, stores and folders for the plug-in's settings panel. Each list is the
''' XML of a packet that holds one sub packet a row and nothing else.
''' </summary>
Public Class DeviceConfig
  Inherits MarshalByRefObject
  Implements IDisposable

  Private m_Session As Object = Nothing

  Public Function IsReady() As Boolean
    Return True
  End Function

  ''' <summary>
  ''' The profiles are the subkeys of the current user's Windows Messaging profiles key.
  ''' </summary>
  Public Function GetProfiles() As String
    Dim xResult As New dbPacket
    Dim Key As Microsoft.Win32.RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey(ProfilesKey)
    If Key Is Nothing Then Return xResult.OuterXml
    For Each sName As String In Key.GetSubKeyNames()
      xResult.Append(Row("Profile", sName))
    Next
    Key.Close()
    Return xResult.OuterXml
  End Function

  Public Function GetStores(sProfile As String) As String
    Dim xResult As New dbPacket
    m_Session = OpenSession(sProfile)
    For Each oStore As Object In m_Session.Stores
      xResult.Append(Row("Store", oStore.DisplayName))
    Next
    Return xResult.OuterXml
  End Function

  ''' <summary>
  ''' Every folder of the store, flagged Contact or Appointment by the items it holds by default.
  ''' </summary>
  Public Function GetFolders(sProfile As String, sStore As String) As String
    Dim xResult As New dbPacket
    m_Session = OpenSession(sProfile)
    For Each oStore As Object In m_Session.Stores
      If oStore.DisplayName <> sStore Then Continue For
      For Each oFolder As Object In AllFolders(oStore.GetRootFolder())
        Dim xFolder As dbPacket = Row("Folder", oFolder.Name)
        xFolder.Value("Contact") = IIf(oFolder.DefaultItemType = 2, "1", "0")
        xFolder.Value("Appointment") = IIf(oFolder.DefaultItemType = 1, "1", "0")
        xResult.Append(xFolder)
      Next
    Next
    Return xResult.OuterXml
  End Function

  Private Function Row(sType As String, sName As String) As dbPacket
    Row = New dbPacket(sType)
    Row.Value("Name") = sName
  End Function

  Public Sub Dispose() Implements IDisposable.Dispose
    m_Session = Nothing
  End Sub

End Class
