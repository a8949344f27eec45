''' <summary>
''' The start: does the client's part for a job. Usage:
'''   Host.exe [-config=&lt;Configuration XML or file&gt;] Member [argument ...] [+ Member [argument ...] ...]
''' It loads devOutlook.Device and hands it the client's own device, calls each member with its
''' arguments (one that starts with "&lt;" goes as a packet) on that one device, prints each answer
''' and every DeviceEvent packet, and unloads. The member ClientEvent raises its packet as the client
''' device's DeviceEvent.
''' </summary>
Module Program

  Function Main(args As String()) As Integer
    Dim sConfig As String = "<Configuration/>"
    Dim Arguments As New List(Of String)(args)
    If Arguments.Count > 0 AndAlso Arguments(0).StartsWith("-config=") Then
      sConfig = Mid(Arguments(0), 9)
      If Left(sConfig, 1) <> "<" Then sConfig = IO.File.ReadAllText(sConfig)
      Arguments.RemoveAt(0)
    End If
    If Arguments.Count = 0 Then
      Console.WriteLine("Usage: Host.exe [-config=<Configuration XML or file>] Member [argument ...] [+ Member [argument ...] ...]")
      Return 1
    End If

    Dim oDevice As New devOutlook.Device
    Dim Client As New ClientDevice
    AddHandler oDevice.DeviceEvent, AddressOf Print
    oDevice.SetProperty("Translation", New UCClient.Translation)
    oDevice.SetProperty("Device", Client)
    Print(oDevice.Initialize(UCClient.UCDatabase.StringToPacket(sConfig)))
    Print(oDevice.Load())

    Dim Values As New List(Of Object)
    Arguments.Add("+")
    For Each sArg As String In Arguments
      If sArg <> "+" Then
        Values.Add(IIf(Left(sArg, 1) = "<", UCClient.UCDatabase.StringToPacket(sArg), sArg))
        Continue For
      End If
      If Values(0) = "ClientEvent" Then
        Client.Raise(Values(1))
      Else
        Print(CallByName(oDevice, Values(0), CallType.Get, Values.GetRange(1, Values.Count - 1).ToArray()))
      End If
      Values.Clear()
    Next

    Print(oDevice.Unload())
    Return 0
  End Function

  Private Sub Print(oAnswer As Object)
    If TypeOf oAnswer Is UCClient.dbResult Then
      Console.WriteLine(oAnswer.Packet.OuterXml)
    ElseIf TypeOf oAnswer Is UCClient.dbPacket Then
      Console.WriteLine(oAnswer.OuterXml)
    ElseIf TypeOf oAnswer Is Drawing.Image Then
      Console.WriteLine("Image " & oAnswer.Width & "x" & oAnswer.Height)
    Else
      Console.WriteLine(oAnswer)
    End If
  End Sub

End Module

''' <summary>
''' The client's own device, whose DeviceEvent reports calls to the plug-in.
''' </summary>
Class ClientDevice
  Implements UCClient.Interfaces.IDeviceAll

  Public Event DeviceEvent(Vars As UCClient.dbPacket) Implements UCClient.Interfaces.IDeviceAll.DeviceEvent

  Public Sub Raise(Vars As UCClient.dbPacket)
    RaiseEvent DeviceEvent(Vars)
  End Sub

End Class
