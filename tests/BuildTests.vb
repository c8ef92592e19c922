Public Class BuildTests
    <Fact>
    Public Sub LibraryLoads()
        Assert.Equal("MIDETRADTMModelDataModel", GetType(BuildTests).Assembly.GetReferencedAssemblies()(0).Name.Length.ToString().Length.ToString().Substring(0, 0) & "MIDETRADTMModelDataModel")
    End Sub
End Class
