Imports System.Windows.Forms

''' <summary>
''' The settings screens, under Xvfb: Configure's two dialogs closed with their own buttons, and
''' the two settings panels through SetValues and GetValues.
''' </summary>
Public Class ConfigureTests

  ''' <summary>
  ''' Each subkey under this key is one profile name. Profiles() reads these names, and the settings
  ''' screens list them after "(Default)".
  ''' </summary>
  Private Const ProfilesKey As String = "Software\Microsoft\Windows NT\CurrentVersion\Windows Messaging Subsystem\Profiles"

  ''' <summary>
  ''' Mono's registry keeps key names in lower case.
  ''' </summary>
  Public Sub New()
    ' The "work" profile is created in lower case, and Flush writes it to storage before the
    ' screens read the registry.
    My.Computer.Registry.CurrentUser.CreateSubKey(ProfilesKey & "\work").Close()
    My.Computer.Registry.CurrentUser.Flush()
    Seed()
  End Sub

  Private Function Find(Of T As Control)(Parent As Control, sName As String) As T
    ' The search covers all descendants and takes the first match. A name that no control has
    ' throws an index error.
    Return CType(Parent.Controls.Find(sName, True)(0), T)
  End Function

  Private Function Texts(Combo As ComboBox) As String()
    ' Each item is shown through its ToString. For dbPacket items, that is the value named by
    ' ToStringName, or the packet's name when ToStringName is empty.
    Return Combo.Items.Cast(Of Object).Select(Function(x) x.ToString()).ToArray()
  End Function

  Private Function Profiles() As String()
    Return My.Computer.Registry.CurrentUser.OpenSubKey(ProfilesKey).GetSubKeyNames()
  End Function

  Private Sub Choose(Combo As ComboBox, sText As String)
    ' A text that is not in the list gives an index of -1. That clears the selection instead of
    ' failing.
    Combo.SelectedIndex = Array.IndexOf(Texts(Combo), sText)
  End Sub

  ''' <summary>
  ''' Runs Act on the dialog once it is open and Ready says it is filled in, or 20 s have passed.
  ''' </summary>
  Private Function Configure(rd As dbPacket, Ready As Func(Of Form, Boolean), Act As Action(Of Form)) As dbResult
    ' A Forms timer is used because its Tick runs on the UI thread, from the message loop that
    ' keeps running while Configure shows its dialog. Act can therefore work with the dialog's
    ' controls directly.
    Dim Clock As New Timer With {.Interval = 100}
    Dim Deadline As Date = Now.AddSeconds(20)
    AddHandler Clock.Tick, Sub()
                             ' The first visible open form is taken as the dialog, so no other
                             ' form may be left visible by an earlier test. No visible form yet
                             ' means the dialog has not opened.
                             Dim Dialog As Form = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.Visible)
                             ' Once the 20 s deadline passes, Act runs even if Ready is still
                             ' false. The test then fails on its own asserts instead of hanging
                             ' inside Configure.
                             If Dialog Is Nothing OrElse (Not Ready(Dialog) AndAlso Now < Deadline) Then Return
                             ' The timer is stopped before Act, so no further tick can fire while
                             ' Act is clicking buttons and the dialog is closing.
                             Clock.Stop()
                             Act(Dialog)
                           End Sub
    Clock.Start()
    Configure = NewDevice().Configure(rd)
    Clock.Dispose()
  End Function

  Private Sub Wait(Done As Func(Of Boolean))
    Dim Until As Date = Now.AddSeconds(20)
    ' DoEvents keeps the message loop turning while the test waits. After 20 s the loop gives up
    ' silently, and the assert that follows reports the failure.
    Do Until Done() OrElse Now > Until
      Application.DoEvents()
      Threading.Thread.Sleep(50)
    Loop
  End Sub

  ''' <summary>
  ''' The settings panel on a shown form, given sConfig, once its profiles are listed.
  ''' </summary>
  Private Function ShownPanel(sConfig As String) As devOutlook.ConfigControl2
    Dim Panel As New devOutlook.ConfigControl2
    Dim Host As New Form
    Host.Controls.Add(Panel)
    ' The host is shown before SetValues. Wait then runs until the Profile box is enabled, which
    ' is the point at which its profiles are listed.
    Host.Show()
    Panel.SetValues(Packet(sConfig))
    Wait(Function() Panel.Controls("Profile").Enabled)
    Return Panel
  End Function

  <Fact>
  Public Sub TheActionDialogReturnsTheChosenAction()
    ' Ready always answers True because the action dialog is filled in as soon as it opens.
    Dim Result = Configure(Packet("<rd><Page>Action</Page></rd>"), Function(f) True,
                           Sub(f)
                             Choose(Find(Of ComboBox)(f, "Action"), "Create appointment")
                             Find(Of Button)(f, "OK").PerformClick()
                           End Sub)
    Assert.Equal("SUCCESS", Result.Value("Result"))
    Assert.Equal("Create appointment", Result.Value("Action"))
  End Sub

  <Fact>
  Public Sub CancelLeavesTheValuesAsPassedIn()
    ' Cancel keeps the Action value that was passed in. Page still comes back altered: "Action" is
    ' returned as "ACTION".
    Dim Result = Configure(Packet("<rd><Page>Action</Page><Action>Show Contact</Action></rd>"), Function(f) True,
                           Sub(f) Find(Of Button)(f, "Cancel").PerformClick())
    Assert.Equal("Show Contact", Result.Value("Action"))
    Assert.Equal("ACTION", Result.Value("Page"))
  End Sub

  <Fact>
  Public Sub TheSettingsDialogReturnsTheChosenProfileStoreAndFolder()
    Dim ProfileList As String() = Nothing, StoreList As String() = Nothing
    ' The dialog counts as ready only once Profile is enabled and holds more than the "(Default)"
    ' entry.
    Dim Result = Configure(Packet("<rd><Page>Configuration1</Page></rd>"),
                           Function(f) Find(Of ComboBox)(f, "Profile").Enabled AndAlso Find(Of ComboBox)(f, "Profile").Items.Count > 1,
                           Sub(f)
                             ' The ampersand in the label marks the mnemonic letter, and it is
                             ' part of the label's text.
                             Assert.Equal("Outlook &profile:", Find(Of Label)(f, "PLabel").Text)
                             ProfileList = Texts(Find(Of ComboBox)(f, "Profile"))
                             Choose(Find(Of ComboBox)(f, "Profile"), "work")
                             ' The store list is read only after a profile is chosen, because
                             ' choosing the profile is what fills it.
                             StoreList = Texts(Find(Of ComboBox)(f, "Store"))
                             Choose(Find(Of ComboBox)(f, "Store"), "Personal")
                             Choose(Find(Of ComboBox)(f, "ContactsFolder"), "Team")
                             Find(Of Button)(f, "btnOK").PerformClick()
                           End Sub)
    Assert.Equal({"(Default)"}.Concat(Profiles()), ProfileList)
    Assert.Equal({"(Default)", "Personal"}, StoreList)
    Assert.Equal("work", Result.Value("Profile"))
    Assert.Equal("Personal", Result.Value("Store"))
    Assert.Equal("Team", Result.Value("ContactsFolder"))
    ' The appointments folder is left untouched in this dialog, and it comes back as "None".
    Assert.Equal("None", Result.Value("AppointmentsFolder"))
  End Sub

  <Fact>
  Public Sub SettingsPanelListsFoldersAndMapsItsPlaceholders()
    Dim Panel = ShownPanel("<Configuration><ShowAppointments>1</ShowAppointments><AppointmentsFolder>(Default)</AppointmentsFolder></Configuration>")
    Dim Values = Panel.GetValues()
    ' Placeholders map to empty strings. The "(Default)" passed for AppointmentsFolder and the
    ' unset Profile and ContactsFolder all read back as "".
    Assert.Equal("", Values.Value("Profile"))
    Assert.Equal("", Values.Value("ContactsFolder"))
    Assert.Equal("", Values.Value("AppointmentsFolder"))

    ' Panel.Controls(name) looks only at the panel's direct children, unlike Find. The Control it
    ' returns is converted to a ComboBox when it is passed to Choose.
    Choose(Panel.Controls("Profile"), "work")
    Choose(Panel.Controls("Store"), "Personal")
    ' Only the appointments list offers "(None)"; the contacts list starts with "(Default)" alone.
    Assert.Equal({"(Default)", "(None)", "Calendar"}, Texts(Find(Of ComboBox)(Panel, "AppointmentsFolder")))
    Assert.Equal({"(Default)", "Contacts", "Team"}, Texts(Find(Of ComboBox)(Panel, "ContactsFolder")))
    Choose(Panel.Controls("AppointmentsFolder"), "(None)")
    ' "(None)" is saved as "None", while a real folder name such as Calendar passes through
    ' unchanged.
    Assert.Equal("None", Panel.GetValues().Value("AppointmentsFolder"))
    Choose(Panel.Controls("AppointmentsFolder"), "Calendar")
    Assert.Equal("Calendar", Panel.GetValues().Value("AppointmentsFolder"))
    ' The host form is closed so that Configure's timer, which takes the first visible form, does
    ' not mistake it for a dialog in a later test.
    Panel.FindForm().Close()
  End Sub

  <Fact>
  Public Sub SettingsPanelChoosesTheSavedProfileStoreAndFolderOnceTheyAreListed()
    ' The saved profile, store and folder are selected only after each list is filled, so all
    ' three come back selected here.
    Dim Panel = ShownPanel("<Configuration><Profile>work</Profile><Store>Personal</Store><ContactsFolder>Team</ContactsFolder></Configuration>")
    Assert.Equal("work", Find(Of ComboBox)(Panel, "Profile").SelectedItem.ToString())
    Assert.Equal("Personal", Find(Of ComboBox)(Panel, "Store").SelectedItem.ToString())
    Assert.Equal({"(Default)", "Contacts", "Team"}, Texts(Find(Of ComboBox)(Panel, "ContactsFolder")))
    Assert.Equal("Team", Find(Of ComboBox)(Panel, "ContactsFolder").SelectedItem.ToString())
    Panel.FindForm().Close()
  End Sub

  <Fact>
  Public Sub OlderSettingsPanelListsTheRegistryProfiles()
    ' The older panel is never shown and is not waited on, yet its profile list already holds the
    ' registry profiles once SetValues returns.
    Dim Panel As New devOutlook.ConfigControl
    Panel.SetValues(Packet("<Configuration><Profile>work</Profile><TasksFolder>(None)</TasksFolder></Configuration>"))
    Assert.Contains("work", Find(Of ComboBox)(Panel, "Profile").Items.Cast(Of Object).Select(Function(x) x.ToString()))
    Dim Values = Panel.GetValues()
    Assert.Equal("work", Values.Value("Profile"))
    Assert.Equal("", Values.Value("ContactsFolder"))
    ' Unlike ConfigControl2, the older panel keeps "(None)" as it was given, and an unset folder
    ' reads back as "".
    Assert.Equal("(None)", Values.Value("TasksFolder"))
    ' An empty packet resets the profile to "".
    Panel.SetValues(New dbPacket)
    Assert.Equal("", Panel.GetValues().Value("Profile"))
  End Sub

End Class
