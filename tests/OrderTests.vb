Imports ICS.Libraries.ProcessModel
Imports MIDETRA.DTM.Model.DataBinding
Imports MIDETRA.DTM.Model.DataModel
Imports Example

''' <summary>Reading parameters from the device stand-in and writing them to it through orders.</summary>
Public Class OrderTests

    Private Shared Function Tags(ByVal aDevice As CSampleDevice, ByVal ParamArray astrIds() As String) As CProcessTagList
        Dim aTags As New CProcessTagList()
        For Each strId As String In astrIds
            aTags.Add(Param(aDevice, strId))
        Next
        Return aTags
    End Function

    ''' <summary>The sample device with its defaults; the communication gives each parameter an SDC id by server key.</summary>
    Private Shared Function OpenWithSdcIds() As CSampleDevice
        Dim aDevice As CSampleDevice = SampleModel.OpenDevice()
        aDevice.SetDefaults()
        For i As Integer = 0 To aDevice.DeviceBlock.Tags.Count - 1
            aDevice.DeviceBlock.Tags(i).TransId = CSDCTransId.CreateFromServerKey("SDC:" & aDevice.DeviceBlock.Tags(i).Name)
        Next
        Return aDevice
    End Function

    ' A read of the group "Process values", a write of the group "Setup", a write the
    ' device refuses.
    <Fact>
    Public Sub ReadsAndWritesTheParametersOfGroupsThroughOrders()
        Dim aDevice = OpenWithSdcIds()
        aDevice.Model.Device.SetValue("1", New CProcessValue(235.0, TypeCode.Double))
        aDevice.Model.Device.SetValue("5", New CProcessValue("TT-101"))
        Assert.True(aDevice.Execute(aDevice.GetGroup("1").BuildLoadList(CGroup.eTransDirection.otUpload, True), False))
        Assert.Equal("235", Param(aDevice, "1").Value.ToString())
        Assert.Equal(ParameterSource.Device, Param(aDevice, "1").ParameterSource)

        SetRaw(Param(aDevice, "2"), 300.0)
        SetRaw(Param(aDevice, "3"), 400.0)
        Dim aWrite As CProcessTagList = aDevice.GetGroup("10").BuildLoadList(CGroup.eTransDirection.otDownload, True)
        Assert.True(aDevice.Execute(aWrite, True))
        Assert.Equal("300", aDevice.Model.Device.GetValue("2").ToString())
        Assert.Equal("400", aDevice.Model.Device.GetValue("3").ToString())

        aDevice.Model.Device.RefusedWrites.Add("3")
        SetRaw(Param(aDevice, "3"), 500.0)
        Assert.False(aDevice.Execute(aWrite, True))
        Assert.Equal("400", aDevice.Model.Device.GetValue("3").ToString())
        Assert.True(Param(aDevice, "3").ErrorCode.IsDeviceError)
    End Sub

    <Fact>
    Public Sub OrdersRunThePreAndPostFunctionsOfTheirParameters()
        Dim aDevice = OpenWithSdcIds()
        ' PreWrite of the upper limit "=CheckStatus(&6, "1")" refuses it while the sensor reports an error.
        SetRaw(Param(aDevice, "6"), 1)
        Dim aOrder As New CSampleOrder(2)
        aOrder.Append(Param(aDevice, "2"))
        aOrder.Append(Param(aDevice, "3"))
        Assert.False(aDevice.Model.Execute(aOrder, True))
        Assert.True(aOrder.GetErrorCode(1).IsCommandError)
        Assert.Null(aDevice.Model.Device.GetValue("3"))
        ' An order registered for synchronisation runs no Pre function.
        aOrder.IsSyncRegistered = True
        Assert.True(aDevice.Model.Execute(aOrder, True))
        Assert.Equal("200", aDevice.Model.Device.GetValue("3").ToString())
        ' PostWrite of the lower limit "=LimitValue(&CALLER, "0", "1000")" limits it after the write.
        SetRaw(Param(aDevice, "2"), 3000.0)
        Assert.True(aDevice.Execute(Tags(aDevice, "2"), True))
        Assert.Equal("3000", aDevice.Model.Device.GetValue("2").ToString())
        Assert.Equal("1000", Param(aDevice, "2").Value.ToString())
        ' PreRead of the temperature (the same function) limits it before the read; the device
        ' has no temperature, so the read fails and the limited value stays.
        SetRaw(Param(aDevice, "1"), 5000.0)
        Assert.False(aDevice.Execute(Tags(aDevice, "1"), False))
        Assert.Equal("1000", Param(aDevice, "1").Value.ToString())
        Assert.True(Param(aDevice, "1").ErrorCode.IsDeviceError)
    End Sub

    <Fact>
    Public Sub PostReadOfAStatusSetsAnErrorOnlyInValidatingOrders()
        ' The device status (state S) has PostRead "=CheckStatus(&CALLER, "12")"; the device reports bit 2.
        Dim aDevice = OpenWithSdcIds()
        Dim aStatus = Param(aDevice, "6")
        aDevice.Model.Device.SetValue("6", New CProcessValue(4, TypeCode.Int32))
        Dim aOrder As New CSampleOrder(1)
        aOrder.Append(aStatus)
        Assert.True(aDevice.Model.Execute(aOrder, False))
        Assert.False(aStatus.ErrorCode.IsFailed)
        Dim aValidate As Object() = COrder.PackTransArgs(COrder.eValidateType.voRead, True, False, New CSampleProgress())
        Assert.True(aDevice.Model.Execute(aOrder, False, aValidate))
        Assert.Equal(CProcessTagErrorCode.UnknownError, aStatus.ErrorCode)
        aDevice.Model.Device.SetValue("6", New CProcessValue(0, TypeCode.Int32))
        Assert.True(aDevice.Model.Execute(aOrder, False, aValidate))
        Assert.False(aStatus.ErrorCode.IsFailed)
    End Sub

    <Fact>
    Public Sub RemovingATagMovesTheOptionalSlotsAfterIt()
        Dim aDevice = OpenWithSdcIds()
        Dim aOrder As New CSampleOrder(3)
        For Each strId As String In {"2", "3", "4"}
            aOrder.Append(Param(aDevice, strId))
        Next
        aOrder.SetOptionalValue(2)
        Assert.True(aOrder.RemoveTag(Param(aDevice, "2")))
        Assert.True(aOrder.IsOptionalValue(1))
        Assert.False(aOrder.IsOptionalValue(2))
    End Sub

    <Fact>
    Public Sub SdcIdsAreValidByMirrorIdOrServerKey()
        Dim aFirst As CSDCTransId = CSDCTransId.Create()
        Assert.True(aFirst.IsValid)
        Dim aKeyed As CSDCTransId = CSDCTransId.CreateFromServerKey("SDC:1")
        Assert.True(aKeyed.IsValid)
        ' An id without either is refused by an order.
        Dim aDevice = OpenWithSdcIds()
        Param(aDevice, "1").TransId = CSDCTransId.CreateFromServerKey(String.Empty)
        Assert.False(New CSampleOrder(1).Append(Param(aDevice, "1")))
    End Sub

End Class
