' Moves Outlook connection settings between a dbPacket and this control's combo boxes. SetValues
' lists the current user's mail profiles from the registry and shows each stored value, passing
' "(Default)" as the second argument to Value. GetValues turns that placeholder back into an empty
' string and builds a fresh packet. Errors in either method are reported through DealError, and
' execution resumes at the next statement.
Option Strict Off
Option Explicit On 

Imports UCClient

Public Class ConfigControl
  Private m_Config As New dbPacket

  Public Function GetValues() As dbPacket
    On Error GoTo oops

    If m_Config Is Nothing Then m_Config = New dbPacket

    ' Blanking the box itself means the on-screen text also changes from "(Default)" to empty
    ' after this call.
    If Profile.Text = "(Default)" Then
      Profile.Text = ""
    End If

    If ContactsFolder.Text = "(Default)" Then
      ContactsFolder.Text = ""
    End If

    If AppointmentsFolder.Text = "(Default)" Then
      AppointmentsFolder.Text = ""
    End If

    If TasksFolder.Text = "(Default)" Then
      TasksFolder.Text = ""
    End If

    If MessagesFolder.Text = "(Default)" Then
      MessagesFolder.Text = ""
    End If

    ' A new packet each time, so keys from the packet given to SetValues are not carried over;
    ' only these six are returned.
    m_Config = New dbPacket

    m_Config.Value("Caption") = "Microsoft Outlook"
    m_Config.Value("Profile") = Profile.Text
    m_Config.Value("ContactsFolder") = ContactsFolder.Text
    m_Config.Value("AppointmentsFolder") = AppointmentsFolder.Text
    m_Config.Value("TasksFolder") = TasksFolder.Text
    m_Config.Value("MessagesFolder") = MessagesFolder.Text

    Return m_Config

oops:
    DealError(Err.Description & " @ devOutlook.ConfigControl_GetValues")
    Resume Next
  End Function

  Public Sub SetValues(ByVal _Config As dbPacket)
    On Error GoTo oops

    m_Config = _Config

    Dim sProfiles() As String
    Dim ProfilesKey As Microsoft.Win32.RegistryKey

    If m_Config Is Nothing Then m_Config = New dbPacket

    ' Clearing first keeps repeated SetValues calls from duplicating profile entries.
    Profile.Items.Clear()

    ProfilesKey = My.Computer.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows NT\CurrentVersion\Windows Messaging Subsystem\Profiles")

    sProfiles = ProfilesKey.GetSubKeyNames()
    ProfilesKey.Close()

    For Each sProfile As String In sProfiles
      Profile.Items.Add(sProfile)
    Next

    SetComboText(Profile, m_Config.Value("Profile", "(Default)"))
    SetComboText(ContactsFolder, m_Config.Value("ContactsFolder", "(Default)"))
    SetComboText(AppointmentsFolder, m_Config.Value("AppointmentsFolder", "(Default)"))
    SetComboText(MessagesFolder, m_Config.Value("MessagesFolder", "(Default)"))
    SetComboText(TasksFolder, m_Config.Value("TasksFolder", "(Default)"))

    ' Keeps normal flow from falling into the error handler.
    Exit Sub

oops:
    DealError(Err.Description & " @ devOutlook.ConfigControl_SetValues")
    Resume Next
  End Sub

End Class
