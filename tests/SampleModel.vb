Imports ICS.Libraries.ProcessModel
Imports MIDETRA.DTM.Model.DataModel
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

    ''' <summary>The parameter of the device block with that ID.</summary>
    Public Function Param(ByVal aDevice As CSampleDevice, ByVal astrId As String) As CParameter
        Return DirectCast(aDevice.DeviceBlock.GetTag(astrId), CParameter)
    End Function

    ''' <summary>Sets the parameter's raw value.</summary>
    Public Sub SetRaw(ByVal aParam As CParameter, ByVal adValue As Double)
        aParam.SetValue(New CProcessValue(adValue, aParam.DataType), True)
    End Sub
End Module
