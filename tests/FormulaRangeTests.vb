Imports ICS.Libraries.Core
Imports ICS.Libraries.EventLog
Imports ICS.Libraries.ProcessModel
Imports MIDETRA.DTM.Model.DataModel
Imports Example

''' <summary>Formulas (=&amp;M) and ranges of the sample device's parameters.</summary>
Public Class FormulaRangeTests

    ''' <summary>
    ''' The cast throws if the tag is not a CParameter.
    ''' </summary>
    Private Shared Function Param(ByVal aBlock As CProcessBlock, ByVal astrId As String) As CParameter
        Return DirectCast(aBlock.GetTag(astrId), CParameter)
    End Function

    <Fact>
    Public Sub FormulaComputesFromOtherParametersAndFollowsThem()
        Dim aDevice As CSampleDevice = SampleModel.OpenDevice()
        aDevice.SetDefaults()
        ' Upper limit: default =&M(&2*2) over the lower limit's raw 100.
        Assert.Equal("20.0", Param(aDevice.DeviceBlock, "3").GetClassDisplayValue())
        ' "30.0" shown is raw 300, so the upper limit's default follows to 600 raw, shown as
        ' "60.0".
        Assert.True(Param(aDevice.DeviceBlock, "2").EditValue(CSampleDevice.CLIENT, "30.0", aDevice.GlobalData))
        Assert.Equal("60.0", Param(aDevice.DeviceBlock, "3").DefaultValue)
        ' Span: default =&M(&3 - &2 *) does not parse, so it gets no value.
        Assert.Null(Param(aDevice.DeviceBlock, "9").DefaultValue)
        ' The unparsable default leaves the value empty too.
        Assert.True(Param(aDevice.DeviceBlock, "9").Value.IsEmpty)
    End Sub

    <Fact>
    Public Sub FormulaOverAnEmptyParameterIsEmptyAndASyntaxErrorIsTraced()
        ' The trace log is shared, so it is cleared first to let Contains see only this test's
        ' entries. Without SetDefaults the lower limit is empty, so the upper limit's formula
        ' gives an empty default.
        CTraceLog.Entries.Clear()
        Dim aDevice As CSampleDevice = SampleModel.OpenDevice()
        Assert.True(Param(aDevice.DeviceBlock, "3").GetPropertyValue("Default").IsEmpty)
        Assert.Contains(CTraceLog.Entries, Function(e) e.Kind = CTraceLog.eTraceKind.Error AndAlso e.Message = "Error parsing parameter 9, property Default: &3 - &2 *")
    End Sub

    <Fact>
    Public Sub CopyOfACopyComputesItsFormulasFromItsOwnParameters()
        Dim aDevice As CSampleDevice = SampleModel.OpenDevice()
        aDevice.SetDefaults()
        ' The copy is cloned a second time with a fresh provider, and the formula still reads the
        ' newest copy's own lower limit: 150 * 2 = 300 raw, "30.0". The device block keeps 100 *
        ' 2, shown as "20.0".
        Dim aCopy As CProcessBlock = DirectCast(CCloneProxy.SelfCloneOf(New CCloneProvider(), aDevice.DeviceBlock), CProcessBlock)
        aCopy = DirectCast(CCloneProxy.SelfCloneOf(New CCloneProvider(), aCopy), CProcessBlock)
        Param(aCopy, "2").SetValue(New CProcessValue(150.0, TypeCode.Double), True)
        Assert.Equal("30.0", Param(aCopy, "3").DefaultValue)
        Assert.Equal("20.0", Param(aDevice.DeviceBlock, "3").DefaultValue)
    End Sub

    <Fact>
    Public Sub ListOfRangesGivesItsBoundsAndLimits()
        Dim aCurrent As CParameter = Param(SampleModel.OpenDevice().DeviceBlock, "8")
        ' Range 0..0,40..200 (raw, shown x 0.1); its default is Range.Max.
        Assert.Equal(2, aCurrent.RangeCount)
        Assert.Equal(New String() {"0.0", "4.0"}, aCurrent.RangeMinValues)
        Assert.Equal(New String() {"0.0", "20.0"}, aCurrent.RangeMaxValues)
        Assert.True(aCurrent.IsValueOutOfRange("2.0"))
        Assert.False(aCurrent.IsValueOutOfRange("12.0"))
        Assert.Equal("20.0", aCurrent.DefaultValue)
    End Sub

    <Fact>
    Public Sub RangeFromOtherParametersFollowsThem()
        Dim aDevice As CSampleDevice = SampleModel.OpenDevice()
        aDevice.SetDefaults()
        ' Setpoint: range &2..&3 over the raw limits 100 and 200, shown x 0.1.
        Dim aSetpoint As CParameter = Param(aDevice.DeviceBlock, "10")
        ' The bounds are read again on each call. After editing the limits to raw 50 and 150, the
        ' setpoint's range becomes "5.0".."15.0".
        Assert.Equal(New String() {"10.0"}, aSetpoint.RangeMinValues)
        Assert.Equal(New String() {"20.0"}, aSetpoint.RangeMaxValues)
        Assert.True(Param(aDevice.DeviceBlock, "2").EditValue(CSampleDevice.CLIENT, "5.0", aDevice.GlobalData))
        Assert.True(Param(aDevice.DeviceBlock, "3").EditValue(CSampleDevice.CLIENT, "15.0", aDevice.GlobalData))
        Assert.Equal(New String() {"5.0"}, aSetpoint.RangeMinValues)
        Assert.Equal(New String() {"15.0"}, aSetpoint.RangeMaxValues)
    End Sub

    <Fact>
    Public Sub OpenBoundsMissingRangesAndUnreadableTextInRangeChecks()
        Dim aBlock As CBlock = SampleModel.OpenDevice().DeviceBlock
        ' Span 0..: no upper bound.
        Dim aSpan As CParameter = Param(aBlock, "9")
        ' A missing upper bound is Nothing and leaves large values in range. A value below 0.0, or
        ' text that is not a number, counts as out of range.
        Assert.Equal(1, aSpan.RangeCount)
        Assert.Equal(New String() {"0.0"}, aSpan.RangeMinValues)
        Assert.Equal(New String() {Nothing}, aSpan.RangeMaxValues)
        Assert.False(aSpan.IsValueOutOfRange("100000.0"))
        Assert.True(aSpan.IsValueOutOfRange("-0.1"))
        Assert.True(aSpan.IsValueOutOfRange("abc"))
        ' A string has no range.
        Dim aTag As CParameter = Param(aBlock, "5")
        ' With no range, RangeMinValues is Nothing rather than an empty array, and any text
        ' passes.
        Assert.Equal(0, aTag.RangeCount)
        Assert.Null(aTag.RangeMinValues)
        Assert.False(aTag.IsValueOutOfRange("any text"))
        ' Bounds of a class with a conversion function are converted by the function.
        Assert.Equal(New String() {"100"}, Param(aBlock, "2").RangeMaxValues)
    End Sub

End Class
