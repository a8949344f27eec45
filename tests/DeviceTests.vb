Public Class DeviceTests

  <Fact>
  Public Sub StartsTheHelperLoadsAndUnloads()
    Dim oDevice = NewDevice()
    Assert.Equal("READY", oDevice.State)
    Assert.NotEmpty(Helpers())
    Assert.Equal("SUCCESS", oDevice.Unload().Value("Result"))
  End Sub

  <Fact>
  Public Sub SearchFindsContactsByTheFilterText()
    Dim Result = NewDevice().Search("Contacts", Packet("<Filter><Text>LEE</Text></Filter>"))
    Dim Found = Rows(Result, "Contact")
    Assert.Single(Found)
    Assert.Equal("c1", Found(0).Id)
    Assert.Equal("Acme", Found(0).Value("CompanyName"))
  End Sub

End Class
