Imports ICS.Libraries.ProcessModel
Imports MIDETRA.DTM.Model.DataModel
Imports MIDETRA.DTM.Model.DataBinding
Imports MIDETRA.DTM.PrivateFunctions
Imports Example

''' <summary>Display, edit, properties, view flags, semantics and selection of the sample device's parameters.</summary>
Public Class ParameterTests

    ''' <summary>
    ''' Returns the selected names in the order SelectParameters gives them, joined with commas, so
    ''' a whole selection compares as one string; an empty selection gives "".
    ''' </summary>
    Private Shared Function Selected(ByVal aDevice As CSampleDevice, ByVal aCondition As IProcessObjectSelectCondition) As String
        Dim aTags As CProcessTagList = aDevice.DeviceBlock.SelectParameters(aCondition)
        Dim astrNames As New List(Of String)
        For i As Integer = 0 To aTags.Count - 1
            astrNames.Add(aTags(i).Name)
        Next
        Return String.Join(",", astrNames)
    End Function

    ''' <summary>
    ''' Edits as the sample client with the device's global data, and returns EditValue's success.
    ''' </summary>
    Private Shared Function Edit(ByVal aDevice As CSampleDevice, ByVal astrId As String, ByVal astrText As String) As Boolean
        Return Param(aDevice, astrId).EditValue(CSampleDevice.CLIENT, astrText, aDevice.GlobalData)
    End Function

    <Fact>
    Public Sub DisplaysAndEditsThroughTheParameterClasses()
        Dim aDevice As CSampleDevice = SampleModel.OpenDevice()
        ' SetDefaults gives parameter 1 its raw 250, which the first display is based on.
        aDevice.SetDefaults()
        ' VALUE: raw 250 x 0.1 with "%.1f".
        Assert.Equal("25.0", Param(aDevice, "1").GetClassDisplayValue())
        ' The edit is scaled back: 12.5 / 0.1 gives the raw value 125.
        Assert.True(Edit(aDevice, "1", "12.5"))
        Assert.Equal("125", Param(aDevice, "1").Value.ToAnsiString())
        ' A text the class refuses gives no raw value; the parameter keeps its value.
        Assert.True(Param(aDevice, "1").GetClassRawValue("warm").IsEmpty)
        Edit(aDevice, "1", "warm")
        ' After the refused edit the display is still the earlier 12.5.
        Assert.Equal("12.5", Param(aDevice, "1").GetClassDisplayValue())
        ' STRING, list, bit list, action.
        Assert.True(Edit(aDevice, "5", "TT-202"))
        Assert.Equal("TT-202", Param(aDevice, "5").GetClassDisplayValue())
        Dim aUnit As CParameter = Param(aDevice, "4")
        Assert.Equal(New String() {"Celsius", "Fahrenheit"}, aUnit.ValueList)
        ' The raw list pairs each raw value with its text as "raw:text".
        Assert.Equal(New String() {"0:Celsius", "1:Fahrenheit"}, aUnit.RawDisplayList)
        Assert.True(Edit(aDevice, "4", "Fahrenheit"))
        ' SelectedRow gives the list-table row of the current value, so its Name is the chosen
        ' text.
        Assert.Equal("Fahrenheit", aUnit.SelectedRow("Name"))
        Assert.Equal("Sensor fault", Param(aDevice, "6").ValueList(0))
        ' The action parameter refuses an edit, so EditValue returns False.
        Assert.False(Edit(aDevice, "7", "go"))
    End Sub

    <Fact>
    Public Sub ValueClassScalesConvertsAndKeepsSpecialNumbers()
        Dim aDevice As CSampleDevice = SampleModel.OpenDevice()
        Dim aTemp As CParameter = Param(aDevice, "1")
        ' NaN and the infinities are shown as fixed words instead of being scaled.
        Assert.Equal("NaN", aTemp.GetClassDisplayValue(New CProcessValue(Double.NaN, TypeCode.Double)))
        Assert.Equal("INF", aTemp.GetClassDisplayValue(New CProcessValue(Double.PositiveInfinity, TypeCode.Double)))
        Assert.Equal("-INF", aTemp.GetClassDisplayValue(New CProcessValue(Double.NegativeInfinity, TypeCode.Double)))
        ' An integer raw value keeps the fraction of its scaled display.
        Assert.Equal("25.5", aTemp.GetClassDisplayValue(New CProcessValue(255, TypeCode.Int32)))
        ' "+INF" and "-INF" are read back as the matching infinities.
        Assert.Equal(Double.PositiveInfinity, CDbl(aTemp.GetClassRawValue("+INF").ToAnsiString()))
        Assert.Equal(Double.NegativeInfinity, CDbl(aTemp.GetClassRawValue("-INF").ToAnsiString()))
    End Sub

    <Fact>
    Public Sub ListAndBitListClassesKeepToTheirTables()
        Dim aDevice As CSampleDevice = SampleModel.OpenDevice()
        aDevice.SetDefaults()
        Dim aUnit As CParameter = Param(aDevice, "4")
        ' Texts are matched case-sensitively, so "celsius" finds no row and gives no raw value.
        Assert.True(aUnit.GetClassRawValue("celsius").IsEmpty)
        ' Raw 5 has no list row, so the display is empty.
        Assert.Equal(String.Empty, aUnit.GetClassDisplayValue(New CProcessValue(5, TypeCode.Int32)))
        Assert.Equal(ParameterStyle.ListParam, aUnit.Style)
        ' Bits 0, 2, 3: the list is indexed by bit number, the raw list skips the missing bit 1.
        Dim aStatus As CParameter = Param(aDevice, "6")
        Assert.Equal(New String() {"Sensor fault", "", "Out of range", "Electronics fault"}, aStatus.ValueList)
        Assert.Equal(New String() {"0:Sensor fault", "2:Out of range", "3:Electronics fault"}, aStatus.RawDisplayList)
        ' Raw 5 sets bits 0 and 2, yet the bit list shows the number itself.
        Assert.Equal("5", aStatus.GetClassDisplayValue(New CProcessValue(5, TypeCode.Int32)))
        Assert.True(aStatus.GetClassRawValue("bad").IsEmpty)
        ' A bit list has no single selected row.
        Assert.Null(aStatus.SelectedRow)
        Assert.Equal(ParameterStyle.BitListParam, aStatus.Style)
        ' The action shows no value and keeps none.
        Dim aView As CParameter = Param(aDevice, "7")
        Assert.True(aView.IsControl)
        Assert.Equal(ParameterStyle.ControlParam, aView.Style)
        Assert.Equal(String.Empty, aView.GetClassDisplayValue())
    End Sub

    <Fact>
    Public Sub PropertiesStatesViewFlagsSemanticsAndSelection()
        Dim aDevice As CSampleDevice = SampleModel.OpenDevice()
        Dim aTemp As CParameter = Param(aDevice, "1")
        Assert.Equal("Temperature", aTemp.Label)
        Assert.Equal("Measured process temperature", aTemp.Help)
        Assert.Equal("VALUE", aTemp.ModelClass)
        Assert.True(aTemp.IsReadable)
        Assert.False(aTemp.IsWriteable)
        Assert.True(Param(aDevice, "7").IsExecute)
        ' Disabling "VISIBLE" hides the parameter and drops the Visible flag, leaving only
        ' Readable in the flags below.
        aTemp.SetEnabled("VISIBLE", False)
        Assert.False(aTemp.IsVisible)
        Assert.Equal(TParameterFlags.vParFlag_Readable, aTemp.ArgProperties.ParameterFlags)
        Assert.Equal("analogInput", aTemp.Semantic.Kind)
        ' The state letter "W" alone selects the writable parameters 2, 3, 4, 5, 8 and 10.
        Assert.Equal("2,3,4,5,8,10", Selected(aDevice, CParameter.GetStateCondition("W", "")))
    End Sub

    <Fact>
    Public Sub ArgPropertiesOverrideTheStateLettersOnlyWhereTheyDiffer()
        Dim aDevice As CSampleDevice = SampleModel.OpenDevice()
        aDevice.SetDefaults()
        Dim aTemp As CParameter = Param(aDevice, "1")
        ' A value the device does not hold yet is modified.
        Assert.True(aTemp.IsModified)
        Dim aProps As CArgProperties = aTemp.ArgProperties
        aProps.Writeable = True
        aProps.Locked = True
        aProps.NonPersistent = True
        aProps.Modified = False
        ' The changed properties are assigned back to the parameter, which then reports them.
        aTemp.ArgProperties = aProps
        Assert.True(aTemp.IsWriteable AndAlso aTemp.IsLocked AndAlso aTemp.IsNonPersistent)
        Assert.False(aTemp.IsModified)
        ' Visible stays set because this parameter was not hidden.
        Assert.Equal(TParameterFlags.vParFlag_Visible Or TParameterFlags.vParFlag_Locked Or TParameterFlags.vParFlag_Readable Or _
            TParameterFlags.vParFlag_Writeable Or TParameterFlags.vParFlag_NonPersistent, aTemp.ArgProperties.ParameterFlags)
        ' Back to what the letter "R" and the value's state give.
        aTemp.ArgProperties = New CArgProperties(TParameterFlags.vParFlag_Visible Or TParameterFlags.vParFlag_Readable Or TParameterFlags.vParFlag_Modified)
        Assert.False(aTemp.IsWriteable)
        Assert.False(aTemp.IsLocked)
        Assert.True(aTemp.IsModified)
        ' A value outside the range is invalid.
        Assert.True(Edit(aDevice, "1", "150.0"))
        Assert.True(aTemp.IsInvalid)
        Assert.True(aTemp.ArgProperties.Invalid)
        ' The shared check treats Nothing as not invalid.
        Assert.False(CArgProperties.IsInvalid(Nothing))
    End Sub

    <Fact>
    Public Sub StateLettersAndCompareConditions()
        Dim aDevice As CSampleDevice = SampleModel.OpenDevice()
        Dim aLow As CParameter = Param(aDevice, "2")
        ' All the letters given must be set: "WR" holds, "RX" fails on X, and an empty string
        ' holds.
        Assert.True(aLow.IsStateSet("WR"))
        Assert.False(aLow.IsStateSet("RX"))
        Assert.True(aLow.IsStateSet(""))
        ' Parameter 7 is an execute parameter, yet IsAction is False.
        Assert.False(Param(aDevice, "7").IsAction)
        ' Readable but not writable: parameters 1, 6 and 9.
        Assert.Equal("1,6,9", Selected(aDevice, CParameter.GetStateCondition("R", "W")))
        ' Offline comparison "CW!N" selects the same set as state "W".
        Assert.Equal("2,3,4,5,8,10", Selected(aDevice, CParameter.GetCompareCondition(CParameter.eCompare.cpOffline, "CW!N")))
        ' Online comparison "R" selects every parameter except the action 7.
        Assert.Equal("1,2,3,4,5,6,8,9,10", Selected(aDevice, CParameter.GetCompareCondition(CParameter.eCompare.cpOnline, "R")))
        ' Reading is no offline comparison, and only N may be excluded.
        Assert.Null(CParameter.GetCompareCondition(CParameter.eCompare.cpOffline, "R"))
        Assert.Null(CParameter.GetCompareCondition(CParameter.eCompare.cpOffline, "W!R"))
    End Sub

    <Fact>
    Public Sub SemanticsKeepTheDomainsWithValuesAndSelectByProperty()
        Dim aDevice As CSampleDevice = SampleModel.OpenDevice()
        Dim aSemantic As CParameterSemantic = Param(aDevice, "1").Semantic
        Assert.Equal("float", aSemantic.Type)
        ' Domains lists only the domains that have a value in the parameter's semantic row.
        Assert.Equal(New String() {"engUnit"}, aSemantic.Domains)
        Assert.Equal("degC", aSemantic("engUnit"))
        ' A domain that is not there gives an empty string.
        Assert.Equal(String.Empty, aSemantic("other"))
        ' The unit's semantic row has no value for the domain.
        Assert.Empty(Param(aDevice, "4").Semantic.Domains)
        ' The semantic condition also selects parameter 4, whose semantic row has no domain
        ' values.
        Assert.Equal("1,4", Selected(aDevice, CParameter.GetSemanticCondition()))
        Assert.Equal("1,2,3,8,9,10", Selected(aDevice, New CParameterSelectCondition("Class", "^VALUE$")))
        ' The patterns are regular expressions; the anchors keep "10" out of "^[12]$".
        Assert.Equal("1,2", Selected(aDevice, New CParameterSelectCondition("Name", "^[12]$")))
    End Sub

End Class
