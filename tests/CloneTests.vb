Imports ICS.Libraries.Core
Imports ICS.Libraries.ProcessModel
Imports MIDETRA.DTM.Model.DataModel

''' <summary>
''' Each test clones the Setup group "10" through a CCloneProvider. The provider maps a source
''' object to its clone via GetClone, and the checks show references inside the copy resolving to
''' the copy's own objects.
''' </summary>
Public Class CloneTests
    ''' <summary>A copy of the Setup group through a clone provider.</summary>
    <Fact>
    Public Sub CopiedGroupKeepsItsReferencesAndOwnState()
        Dim aDevice = SampleModel.OpenDevice()
        aDevice.SetDefaults()
        Dim aSetup As CGroup = aDevice.GetGroup("10")
        Dim aProvider As New CCloneProvider()
        Dim aCopy As CGroup = DirectCast(aSetup.Clone(aProvider), CGroup)
        ' Items "13" and "14" are the lower and upper limit, which are block tags "2" and "3". The
        ' cloned lower limit is the one reached through the copy's block list, its item accessor
        ' and its download list, where it is second.
        Dim aLow As CParameter = aCopy.IGroupItemAccessor_GetParameter("13")
        Dim aHigh As CParameter = aCopy.IGroupItemAccessor_GetParameter("14")
        Assert.NotSame(aSetup.IGroupItemAccessor_GetParameter("13"), aLow)
        Assert.Same(aLow, aProvider.GetClone(aSetup.IGroupItemAccessor_GetParameter("13")))
        Assert.Same(aLow, aCopy.Blocks(0).GetTag("2"))
        Assert.Same(aCopy, aCopy.GetItem("13").Accessor)
        Assert.Same(aLow, aCopy.BuildLoadList(CGroup.eTransDirection.otDownload, True)(1))
        ' The copy's formula (=&M(&2*2)) reads the copy's lower limit; the source keeps its own.
        aLow.SetValue(New CProcessValue(500.0, TypeCode.Double), True)
        ' The copy's upper default is 500 * 2 = 1000. The source keeps 100 and the default 200
        ' derived from it.
        Assert.Equal("1000", aHigh.GetPropertyValue("Default").ToString())
        Assert.Equal("100", aSetup.IGroupItemAccessor_GetParameter("13").Value.ToString())
        Assert.Equal("200", aSetup.IGroupItemAccessor_GetParameter("14").GetPropertyValue("Default").ToString())
        ' Hiding item "13" at level 1 affects only the copy's item.
        aCopy.SetEnabled("13", "VISIBLE", False)
        Assert.False(aCopy.GetItem("13").IsVisible(1))
        Assert.True(aSetup.GetItem("13").IsVisible(1))
    End Sub

    <Fact>
    Public Sub ItemReferencesOfACopyActOnTheCopy()
        Dim aDevice = SampleModel.OpenDevice()
        aDevice.SetDefaults()
        Dim aSetup As CGroup = aDevice.GetGroup("10")
        Dim aProvider As New CCloneProvider()
        Dim aCopy As CGroup = DirectCast(aSetup.Clone(aProvider), CGroup)
        ' The copy's unit list locks the copy's limit items, not the source's.
        Dim aUnit As CParameter = aCopy.IGroupItemAccessor_GetParameter("11")
        aUnit.SetValue(New CProcessValue(1, TypeCode.Int32), True)
        Assert.Equal("Fahrenheit", aUnit.GetClassDisplayValue())
        Assert.True(aCopy.GetItem("13").IsLocked(1))
        Assert.False(aSetup.GetItem("13").IsLocked(1))
        ' The copy's reference &T13 passes the copy's lower limit to a function.
        aCopy.IGroupItemAccessor_GetParameter("13").SetValue(New CProcessValue(500.0, TypeCode.Double), True)
        ' Parsing "&T13" on the device's parser gives a reference to the source item. The same
        ' provider maps it to the copy's reference, whose argument carries the copy's value 500.
        Dim aReference As CGroupParamDepend = DirectCast(aProvider.GetClone(aDevice.Parser.JitParse("LOCKED", "&T13")), CGroupParamDepend)
        Assert.Equal("500", aReference.FuncArgument.Value)
    End Sub
End Class
