''' <summary>
''' The start: does the client's part for one job. Usage:
'''   Host.exe [-config=&lt;Configuration XML or file&gt;] Member [argument ...]
''' It loads devOutlook.Device, calls the member with the arguments (one that starts with "&lt;"
''' goes as a packet), prints the answer and unloads.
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
      Console.WriteLine("Usage: Host.exe [-config=<Configuration XML or file>] Member [argument ...]")
      Return 1
    End If

    Dim oDevice As New devOutlook.Device
    oDevice.SetProperty("Translation", New UCClient.Translation)
    Print(oDevice.Initialize(UCClient.UCDatabase.StringToPacket(sConfig)))
    Print(oDevice.Load())

    Dim Values As New List(Of Object)
    For Each sArg As String In Arguments.GetRange(1, Arguments.Count - 1)
      Values.Add(IIf(Left(sArg, 1) = "<", UCClient.UCDatabase.StringToPacket(sArg), sArg))
    Next
    Print(CallByName(oDevice, Arguments(0), CallType.Get, Values.ToArray()))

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
