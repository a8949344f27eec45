Imports System.Runtime.Remoting

''' <summary>
''' The Outlook device's helper program. It serves DeviceSrv and DeviceConfig to the plug-in as
''' client-activated objects on the IPC port "OutlookSrv-&lt;session id&gt;", and ends when the process
''' named by -process=&lt;pid&gt; has gone.
''' </summary>
Module Program

  Sub Main()
    ' Started as "folder\devOutlookSrv.exe" on a system whose separator is "/", the helper would
    ' look for its libraries one folder up; they are taken from its own folder. Serve, which needs
    ' them, is a method of its own so that they are looked for only after this.
    Dim sFolder As String = IO.Path.GetDirectoryName(Replace(GetType(Program).Assembly.Location, "\", IO.Path.DirectorySeparatorChar))
    AddHandler AppDomain.CurrentDomain.AssemblyResolve, Function(sender, e) Reflection.Assembly.LoadFrom(IO.Path.Combine(sFolder, New Reflection.AssemblyName(e.Name).Name & ".dll"))
    Serve(Command())
  End Sub

  <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.NoInlining)>
  Private Sub Serve(sArgs As String)
    Dim iPid As Integer = Val(Mid(sArgs, InStrRev(sArgs, "-process=") + 9))

    Channels.ChannelServices.RegisterChannel(New Channels.Ipc.IpcChannel("OutlookSrv-" & Process.GetCurrentProcess().SessionId), False)
    RemotingConfiguration.RegisterActivatedServiceType(GetType(DeviceSrv))
    RemotingConfiguration.RegisterActivatedServiceType(GetType(DeviceConfig))

    ' With no client process named, the helper serves until it is stopped.
    Do
      Threading.Thread.Sleep(1000)
    Loop While InStr(sArgs, "-process=") = 0 OrElse IsRunning(iPid)
  End Sub

  Private Function IsRunning(iPid As Integer) As Boolean
    Try
      Return Not Process.GetProcessById(iPid).HasExited
    Catch ex As ArgumentException
      Return False
    End Try
  End Function

End Module
