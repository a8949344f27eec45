' Lets the user pick a profile, information store, contacts folder and appointments folder, whose
' lists come from devOutlookSrv objects reached over an IPC remoting channel. SetValues connects
' through InitClient, applies the saved packet and, when the config object is ready, queues
' SetValues_Async to fetch profiles; SetValues_Async2 fills the list back on the UI thread. Each
' profile selection reloads the stores, and each store selection reloads both folder lists.
' GetValues turns the selections back into a packet, and m_Config carries the saved values between
' these steps.
Imports UCClient
Public Class ConfigControl2
    ''' <summary>
    ''' Created anew in every SetValues call after InitClient; CheckClient and the list loaders call
    ''' through it, and Disposed releases it.
    ''' </summary>
    Friend m_DeviceConfig As devOutlookSrv.DeviceConfig
    ''' <summary>
    ''' Kept by InitClient only when IsReady answers; otherwise replaced by a new instance after the
    ''' helper process is started.
    ''' </summary>
    Dim m_DeviceSrv As devOutlookSrv.DeviceSrv = Nothing
    ''' <summary>
    ''' Holds the packet given to SetValues so SetValues_Async2 can reapply it; GetValues replaces
    ''' it with a fresh packet.
    ''' </summary>
    Dim m_Config As dbPacket = New dbPacket
    Public Function GetValues() As dbPacket
        ' The jump skips the handler on the normal path; on an error the handler reports it with
        ' this method's tag and Resume Next carries on at the following statement, a pattern every
        ' method here uses.
        On Error GoTo ErrorHandler
        GoTo EndOfFunction
ErrorHandler:
        DealError(Err.Description & " @ devOutlook.ConfigControl_GetValues")
        Resume Next

EndOfFunction:
        If Me.AppointmentsFolder.SelectedIndex = 0 Then Me.AppointmentsFolder.Text = ""
        m_Config = New dbPacket
        ' Typed text equal to the first entry is mapped to index 0 so it saves like a chosen
        ' default; this relies on each list holding that entry, and on two entries for
        ' appointments.
        If Profile.Text = Profile.Items(0) Then Profile.SelectedIndex = 0
        If Store.Text = Store.Items(0) Then Store.SelectedIndex = 0
        If ContactsFolder.Text = ContactsFolder.Items(0) Then ContactsFolder.SelectedIndex = 0
        If AppointmentsFolder.Text = AppointmentsFolder.Items(0) Then AppointmentsFolder.SelectedIndex = 0
        If AppointmentsFolder.Text = AppointmentsFolder.Items(1) Then AppointmentsFolder.SelectedIndex = 1
        ' Index 0 saves as an empty string, any other index as the shown text.
        m_Config.Value("Profile", True) = IIf(Profile.SelectedIndex = 0, "", Profile.Text)
        m_Config.Value("Store", True) = IIf(Store.SelectedIndex = 0, "", Store.Text)
        m_Config.Value("ContactsFolder", True) = IIf(ContactsFolder.SelectedIndex = 0, "", ContactsFolder.Text)
        ' Three outcomes: index 1 gives "None", index 0 gives "", any other index gives the folder
        ' text.
        m_Config.Value("AppointmentsFolder", True) = IIf(AppointmentsFolder.SelectedIndex = 1, "None", IIf(AppointmentsFolder.SelectedIndex = 0, "", AppointmentsFolder.Text))
        Return m_Config
    End Function
    Public Sub SetValues(ByVal _Config As dbPacket)
        On Error GoTo ErrorHandler
        GoTo EndOfFunction
ErrorHandler:
        DealError(Err.Description & " @ devOutlook.ConfigControl_SetValues")
        Resume Next
EndOfFunction:
        PLabel.Text = QT("Outlook &profile:", True)
        ILabel.Text = QT("&Information store:", True)
        CLabel.Text = QT("&Contacts folder:", True)
        ALabel.Text = QT("&Appointments:", True)
        ' Called before DeviceConfig is created so that, once its type is registered, New
        ' activates it through the IPC channel.
        InitClient()
        m_DeviceConfig = New devOutlookSrv.DeviceConfig
        m_Config = _Config
        If m_Config Is Nothing Then m_Config = New dbPacket
        Profile.Items.Clear()
        Profile.Items.Add(QT("(Default)"))
        ' The lists stay disabled while profiles are fetched on a pool thread; SetValues_Async2
        ' enables them again.
        If CheckClient() Then
            Profile.Enabled = False
            Store.Enabled = False
            ContactsFolder.Enabled = False
            AppointmentsFolder.Enabled = False
            System.Threading.ThreadPool.QueueUserWorkItem(AddressOf SetValues_Async)
        End If
        Store.Items.Clear()
        Store.Items.Add(QT("(Default)"))
        SetComboText(Profile, m_Config.Value("Profile", Profile.Items(0).ToString))
        SetComboText(Store, m_Config.Value("Store", Store.Items(0).ToString))
        SetComboText(ContactsFolder, m_Config.Value("ContactsFolder", ContactsFolder.Items(0).ToString))
        ' Appointments falls back to the text of its last entry.
        SetComboText(AppointmentsFolder, m_Config.Value("AppointmentsFolder", AppointmentsFolder.Items(AppointmentsFolder.Items.Count - 1).ToString))
        ' With no match, index 1 is chosen, which GetValues saves as "None".
        If AppointmentsFolder.SelectedIndex = -1 Then AppointmentsFolder.SelectedIndex = 1
        ' ShowAppointments sets the height to 106 with the appointments row or 77 without; a
        ' hidden row forces index 1, so GetValues returns "None".
        If IsTrue(m_Config.Value("ShowAppointments")) Then
            Me.Height = 106
            ALabel.Visible = True
            AppointmentsFolder.Visible = True
        Else
            Me.Height = 77
            ALabel.Visible = False
            AppointmentsFolder.Visible = False
            AppointmentsFolder.SelectedIndex = 1
        End If
    End Sub
    ''' <summary>
    ''' Runs on a pool thread with state unused; only the remote call happens here, and controls are
    ''' changed through BeginInvoke because they belong to the UI thread.
    ''' </summary>
    Public Sub SetValues_Async(ByVal state As Object)
        On Error GoTo ErrorHandler
        GoTo EndOfFunction
ErrorHandler:
        DealError(Err.Description & " @ devOutlook.SetValues_Async")
        Resume Next
EndOfFunction:
        Dim xProfiles As New dbPacket
        xProfiles = UCDatabase.StringToPacket(m_DeviceConfig.GetProfiles())
        Me.BeginInvoke(New Delegate_SetValues_Async2(AddressOf SetValues_Async2), xProfiles)
    End Sub
    Private Delegate Sub Delegate_SetValues_Async2(ByVal xProfiles As dbPacket)
    Private Sub SetValues_Async2(ByVal xProfiles As dbPacket)
        On Error GoTo ErrorHandler
        GoTo EndOfFunction
ErrorHandler:
        DealError(Err.Description & " @ devOutlook.SetValues_Async2")
        Resume Next

EndOfFunction:
        Dim xProfile As dbPacket
        Profile.Items.Clear()
        Profile.Items.Add(QT("(Default)"))
        ' ToStringName is set to "Name" before each packet is added, and the item's ToString is
        ' what Profile_SelectedIndexChanged later passes to GetStores.
        For Each xProfile In xProfiles.SubPackets
            xProfile.ToStringName = "Name"
            Profile.Items.Add(xProfile)
        Next
        ' The saved choices are made again now that the profiles are listed; each choice loads
        ' the list below it.
        SetComboText(Profile, m_Config.Value("Profile", Profile.Items(0).ToString))
        SetComboText(Store, m_Config.Value("Store", Store.Items(0).ToString))
        SetComboText(ContactsFolder, m_Config.Value("ContactsFolder", ContactsFolder.Items(0).ToString))
        Profile.Enabled = True
        Store.Enabled = True
        ContactsFolder.Enabled = True
        AppointmentsFolder.Enabled = True
    End Sub
    Private Sub Profile_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles Profile.SelectedIndexChanged
        On Error GoTo ErrorHandler
        GoTo EndOfFunction
ErrorHandler:
        DealError(Err.Description & " @ devOutlook.Profile_SelectedIndexChanged")
        Resume Next
EndOfFunction:
        Dim xStores As dbPacket
        Dim xStore As dbPacket
        ' Stores are rebuilt from the default entry each time; index 0 or -1 stops there without
        ' calling the service.
        Store.Items.Clear()
        Store.Items.Add(QT("(Default)"))
        If Profile.SelectedIndex <= 0 Then Exit Sub
        EnableControls(False)
        xStores = New dbPacket
        ' Without a ready config object the loop runs over an empty packet, leaving only the
        ' default entry.
        If CheckClient() Then xStores = UCDatabase.StringToPacket(m_DeviceConfig.GetStores(Profile.SelectedItem.ToString))
        For Each xStore In xStores.SubPackets
            xStore.ToStringName = "Name"
            Store.Items.Add(xStore)
        Next
        EnableControls(True)
    End Sub
    Private Sub Store_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles Store.SelectedIndexChanged
        On Error GoTo ErrorHandler
        GoTo EndOfFunction
ErrorHandler:
        DealError(Err.Description & " @ devOutlook.Store_SelectedIndexChanged")
        Resume Next
EndOfFunction:
        Dim xFolders As dbPacket
        Dim xFolder As dbPacket
        ContactsFolder.Items.Clear()
        ' Appointments always gets default at index 0 and None at index 1, the positions GetValues
        ' and SetValues rely on.
        AppointmentsFolder.Items.Clear()
        ContactsFolder.Items.Add(QT("(Default)"))
        AppointmentsFolder.Items.Add(QT("(Default)"))
        AppointmentsFolder.Items.Add(QT("(None)"))
        If Store.SelectedIndex <= 0 Then Exit Sub
        EnableControls(False)
        xFolders = New dbPacket
        If CheckClient() Then xFolders = UCDatabase.StringToPacket(m_DeviceConfig.GetFolders(Profile.SelectedItem.ToString, Store.SelectedItem.ToString))
        For Each xFolder In xFolders.SubPackets
            xFolder.ToStringName = "Name"
            ' A folder flagged Contact goes only to the contacts list even if also flagged
            ' Appointment; folders with neither flag are dropped.
            If IsTrue(xFolder.Value("Contact")) Then
                ContactsFolder.Items.Add(xFolder)
            ElseIf IsTrue(xFolder.Value("Appointment")) Then
                AppointmentsFolder.Items.Add(xFolder)
            End If
        Next
        EnableControls(True)
    End Sub
    Private Sub ConfigControl2_Disposed(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Disposed
        ' Each release step still runs when an earlier one fails, for example when m_DeviceSrv is
        ' Nothing.
        On Error Resume Next
        m_DeviceSrv.Unload()
        m_DeviceSrv = Nothing
        m_DeviceConfig.Dispose()
        m_DeviceConfig = Nothing
    End Sub
    Public Function InitClient() As Boolean
        On Error GoTo ErrorHandler
        GoTo EndOfFunction
ErrorHandler:
        DealError(Err.Description & " @ devOutlook.InitClient")
        Resume Next
EndOfFunction:
        ' A second call while one is running returns False at once.
        Static bLocked As Boolean = False
        If bLocked Then Return False
        bLocked = True
        ' Channel and type registration happen once per process; the address ends with the session
        ' id, so each session reaches its own server.
        If System.Runtime.Remoting.RemotingConfiguration.IsRemotelyActivatedClientType(GetType(devOutlookSrv.DeviceSrv)) Is Nothing Then
            Dim ch As New System.Runtime.Remoting.Channels.Ipc.IpcChannel
            System.Runtime.Remoting.Channels.ChannelServices.RegisterChannel(ch, False)
            System.Runtime.Remoting.RemotingConfiguration.RegisterActivatedClientType(GetType(devOutlookSrv.DeviceSrv), "ipc://OutlookSrv-" & System.Diagnostics.Process.GetCurrentProcess.SessionId)
            System.Runtime.Remoting.RemotingConfiguration.RegisterActivatedClientType(GetType(devOutlookSrv.DeviceConfig), "ipc://OutlookSrv-" & System.Diagnostics.Process.GetCurrentProcess.SessionId)
        End If
        On Error Resume Next
        ' Errors are ignored here, so a failed creation or IsReady leaves the result False and the
        ' instance discarded.
        m_DeviceSrv = New devOutlookSrv.DeviceSrv
        If Not m_DeviceSrv Is Nothing Then InitClient = m_DeviceSrv.IsReady()
        If Not InitClient Then m_DeviceSrv = Nothing
        On Error GoTo ErrorHandler
        If m_DeviceSrv Is Nothing Then
            ' A reference to an exited process is cleared so a new one is started; after a start
            ' it waits 2 s, then up to 4 s for input idle, before creating again.
            If Not Device.m_Process Is Nothing AndAlso Device.m_Process.HasExited Then Device.m_Process = Nothing
            If Device.m_Process Is Nothing Then
                Device.StartProcess()
                System.Threading.Thread.Sleep(2000)
            End If
            Device.m_Process.WaitForInputIdle(4000)
            m_DeviceSrv = New devOutlookSrv.DeviceSrv
        End If
        Dim n As Integer
        ' Up to five IsReady tries one second apart, about 5 s at most; the loop ends on the first
        ' True.
        For n = 1 To 5
            On Error Resume Next
            InitClient = m_DeviceSrv.IsReady()
            On Error GoTo 0
            If InitClient Then Exit For
            System.Threading.Thread.Sleep(1000)
        Next
        bLocked = False
    End Function
    Public Function CheckClient() As Boolean
        On Error GoTo ErrorHandler
        GoTo EndOfFunction
ErrorHandler:
        DealError(Err.Description & " @ devOutlook.CheckClient")
        Resume Next
EndOfFunction:
        ' True only when the remote config object answers; an error leaves the result False.
        CheckClient = m_DeviceConfig.IsReady()
    End Function
    Public Sub EnableControls(ByVal bEnable As Boolean)
        On Error GoTo ErrorHandler
        GoTo EndOfFunction
ErrorHandler:
        DealError(Err.Description & " @ devOutlook.EnableControls")
        Resume Next
EndOfFunction:
        ' Profile is not in this set, so only the lists below it are locked during a load.
        Store.Enabled = bEnable
        ContactsFolder.Enabled = bEnable
        AppointmentsFolder.Enabled = bEnable
    End Sub
End Class
