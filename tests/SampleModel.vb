Imports Example

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Opens the sample device model through the example's caller classes.</summary>
Public Module SampleModel
    Public ReadOnly Property ModelPath As String
        Get
            Return IO.Path.Combine(IO.Path.GetDirectoryName(GetType(SampleModel).Assembly.Location), "sample-device", "model.xml")
        End Get
    End Property

    Public Function OpenDevice(Optional ByVal astrLanguage As String = "eng", Optional ByVal anUserLevel As Integer = 1) As CSampleDevice
        Return CSampleDevice.Open(ModelPath, astrLanguage, anUserLevel)
    End Function
End Module
