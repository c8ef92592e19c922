Imports MIDETRA.DTM.Model.DataModel

Public Class OpenModelTests
    <Fact>
    Public Sub OpensTheSampleModelWithItsParameters()
        Dim aDevice = SampleModel.OpenDevice()
        Assert.True(aDevice.ModelDatabase.IsOpen)
        Assert.Equal(7, aDevice.DeviceBlock.Tags.Count)
    End Sub
End Class
