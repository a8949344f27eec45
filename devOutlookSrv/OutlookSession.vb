''' <summary>
''' Reaches Outlook through late binding, as the plug-in's own actions do.
''' </summary>
Module OutlookSession

  Public Const ProfilesKey As String = "Software\Microsoft\Windows NT\CurrentVersion\Windows Messaging Subsystem\Profiles"

  ''' <summary>
  ''' Logs on to Outlook with the profile, without a dialog; an empty profile or "(Default)" takes
  ''' the current user's default profile.
  ''' </summary>
  Public Function OpenSession(sProfile As String) As Object
    If Len(sProfile) = 0 OrElse UCase(sProfile) = "(DEFAULT)" Then
      sProfile = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\" & ProfilesKey, "DefaultProfile", "") & ""
    End If
    Dim oSession As Object = CreateObject("Outlook.Application").GetNamespace("MAPI")
    oSession.Logon(sProfile, , False, True)
    Return oSession
  End Function

  ''' <summary>
  ''' The folder and every folder below it.
  ''' </summary>
  Public Function AllFolders(oFolder As Object) As List(Of Object)
    AllFolders = New List(Of Object) From {oFolder}
    For Each oChild As Object In oFolder.Folders
      AllFolders.AddRange(OutlookSession.AllFolders(oChild))
    Next
  End Function

End Module
