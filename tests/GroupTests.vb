Imports ICS.Libraries.ProcessModel
Imports MIDETRA.DTM.Model.DataModel
Imports Example

Public Class GroupTests
    ''' <summary>
    ''' For an empty list the array bound is -1, giving a zero-length array that Assert.Empty
    ''' accepts.
    ''' </summary>
    Friend Shared Function Names(ByVal aTags As CProcessTagList) As String()
        Dim astrNames(aTags.Count - 1) As String
        For i As Integer = 0 To aTags.Count - 1
            astrNames(i) = aTags(i).Name
        Next
        Return astrNames
    End Function

    ''' <summary>The Setup directory, its items and separator, rights per level, state, download order, a &amp;T reference.</summary>
    <Fact>
    Public Sub SetupGroupGivesItsItemsRightsStateLoadOrderAndItemLocks()
        Dim aDevice = SampleModel.OpenDevice()
        aDevice.SetDefaults()
        ' Group "10" is "Setup", its separator "12" is "Limits", and item "13" is the very block
        ' parameter "2".
        Dim aSetup As CGroup = aDevice.GetGroup("10")
        Assert.Equal("Setup", aSetup.Name)
        Assert.Equal("Limits", aSetup.IGroupItemAccessor_GetSeparator("12").Label)
        Assert.Same(Param(aDevice, "2"), aSetup.IGroupItemAccessor_GetParameter("13"))
        ' Item "13" can be written at level 1 but not at level 0.
        Assert.False(aSetup.GetItem("13").IsWriteable(0))
        Assert.True(aSetup.GetItem("13").IsWriteable(1))
        ' After SetDefaults, UpdateState finds the group modified.
        aSetup.UpdateState(False)
        Assert.True(aSetup.IsModified)
        ' Tree order (unit first), not block order; the service view (an action) is no download.
        Assert.Equal({"4", "2", "3", "10"}, Names(aSetup.BuildLoadList(CGroup.eTransDirection.otDownload, True)))
        ' The unit list's row Fahrenheit locks the limit items (&T13, &T14).
        Dim aUnit As CParameter = Param(aDevice, "4")
        ' Unit row 1 is Fahrenheit. It locks limit item "14" but not the unit item "11" itself.
        aUnit.SetValue(New CProcessValue(1, TypeCode.Int32), True)
        Assert.Equal("Fahrenheit", aUnit.GetClassDisplayValue())
        Assert.True(aSetup.GetItem("14").IsLocked(1))
        Assert.False(aSetup.GetItem("11").IsLocked(1))
    End Sub

    <Fact>
    Public Sub RightsFollowUserLevelAndStateLetters()
        ' Item "15" is hidden at level 0 and shown at level 1.
        Dim aOperator = SampleModel.OpenDevice(anUserLevel:=0)
        Dim aSetup As CGroup = aOperator.GetGroup("10")
        Assert.False(aSetup.GetItem("15").IsVisible(0))
        Assert.True(aSetup.GetItem("15").IsVisible(1))
        ' An operator may read the setup but write none of it.
        Assert.Equal({"4", "2", "3", "10"}, Names(aSetup.BuildLoadList(CGroup.eTransDirection.otUpload, True)))
        ' At level 0 the download list is empty while the upload list holds all four. The group
        ' reports writable only at level 1.
        Assert.Empty(Names(aSetup.BuildLoadList(CGroup.eTransDirection.otDownload, True)))
        Assert.False(aSetup.IsWriteable(0, False))
        Assert.True(aSetup.IsWriteable(1, False))
        ' Process values: State "R" reads, never writes; the temperature (State "R") is not writable.
        Dim aProcess As CGroup = SampleModel.OpenDevice().GetGroup("1")
        ' Group "1" is readable but not writable, so its upload list holds "1" and "5" and its
        ' download list is empty.
        Assert.True(aProcess.IsReadable(1, False))
        Assert.False(aProcess.IsWriteable(1))
        Assert.False(aProcess.GetItem("2").IsWriteable(1))
        Assert.Equal({"1", "5"}, Names(aProcess.BuildLoadList(CGroup.eTransDirection.otUpload, True)))
        Assert.Empty(Names(aProcess.BuildLoadList(CGroup.eTransDirection.otDownload, True)))
    End Sub

    <Fact>
    Public Sub UpdateStateMarksValuesOutOfRangeAndFailedReads()
        Dim aDevice = SampleModel.OpenDevice()
        aDevice.SetDefaults()
        Dim aSetup As CGroup = aDevice.GetGroup("10")
        aSetup.UpdateState(False)
        Assert.False(aSetup.IsInvalid)
        ' A lower limit beyond its range makes the group invalid and stays out of the download.
        Param(aDevice, "2").SetValue(New CProcessValue(2000.0, TypeCode.Double), True)
        aSetup.UpdateState(False)
        Assert.True(aSetup.IsInvalid)
        Assert.Equal({"4", "3"}, Names(aSetup.BuildLoadList(CGroup.eTransDirection.otDownload, True)))
        ' A read the device cannot answer (it holds no temperature) leaves a device error.
        Dim aProcess As CGroup = aDevice.GetGroup("1")
        aProcess.UpdateState(False)
        Assert.False(aProcess.IsInvalid)
        ' IsInvalid changes only after UpdateState runs again following the upload.
        aDevice.Execute(aProcess.BuildLoadList(CGroup.eTransDirection.otUpload, True), False)
        aProcess.UpdateState(False)
        Assert.True(aProcess.IsInvalid)
    End Sub

    <Fact>
    Public Sub AGroupWithoutBlocksOrDependencesHasNoStateNorActionsUntilPrepared()
        Dim aDevice = SampleModel.OpenDevice()
        ' The groups are built with an empty block list. Before PrepareInit, DoPreEdit gives False
        ' and UpdateState(True) leaves the group unmodified.
        Dim aGroups As CProcessGroupList = aDevice.Model.BuildGroups(CZenvitecGroupDesc.CreateTree(aDevice.ModelDatabase, aDevice.Parser), New CProcessBlockList())
        Dim aSetup As CGroup = DirectCast(aGroups.GetGroup(New CProcessKey("10")), CGroup)
        Assert.False(aSetup.DoPreEdit(CSampleDevice.CLIENT))
        aSetup.UpdateState(True)
        Assert.False(aSetup.IsModified)
        Dim aGroupDepends As CZenvitecDependTable = aDevice.Parser.ParseGroups()
        ' The same group dependence table serves the first three arguments. The separators are
        ' parsed separately and an empty hashtable is passed.
        Assert.True(aSetup.PrepareInit(aGroupDepends, aGroupDepends, aGroupDepends, aDevice.Parser.ParseSeparators(), New Collections.Hashtable()))
    End Sub

    <Fact>
    Public Sub TreeReferencesGiveGroupsItemsAndSeparators()
        Dim aDevice = SampleModel.OpenDevice()
        Dim aSetup As CGroup = aDevice.GetGroup("10")
        ' "&T10" parses to a group depend named "[GROUP]Setup". Disabling VISIBLE through it hides
        ' the real group at level 1.
        Dim aGroupDepend = Assert.IsType(Of CGroupDepend)(aDevice.Parser.JitParse("VISIBLE", "&T10"))
        Assert.Equal("[GROUP]Setup", aGroupDepend.Name)
        aGroupDepend.SetEnabled("VISIBLE", False)
        Assert.False(aSetup.IsVisible(1))
        ' "&T12" parses to a separator depend, which is a valid argument.
        Assert.True(Assert.IsType(Of CGroupSeparatorDepend)(aDevice.Parser.JitParse("VISIBLE", "&T12")).IsValidArgument)
    End Sub

    <Fact>
    Public Sub LoadKeysSortByOrderThenParameterThenReference()
        ' The comparer orders by OrderID, then ParamID, then ComRefID, so {1,5,0} < {1,5,1} <
        ' {1,7,0} < {2,0,0}.
        Dim aKeys As New SortedList(Of CUpDownLoadKey, String)(CUpDownLoadKey.Comparer)
        For Each anKey As Integer() In {New Integer() {2, 0, 0}, New Integer() {1, 5, 1}, New Integer() {1, 5, 0}, New Integer() {1, 7, 0}}
            Dim aKey As New CUpDownLoadKey() With {.OrderID = anKey(0), .ParamID = anKey(1), .ComRefID = anKey(2)}
            aKeys.Add(aKey, String.Format("{0},{1},{2}", anKey(0), anKey(1), anKey(2)))
        Next
        Assert.Equal({"1,5,0", "1,5,1", "1,7,0", "2,0,0"}, aKeys.Values)
        ' Inc of {1,5,0} equals {1,5,1}. Since the first key's ComRefID is still 0 afterwards, Inc
        ' returns a new key and leaves the original unchanged.
        Assert.True(CUpDownLoadKey.IsEqual(aKeys.Keys(0).Inc(), aKeys.Keys(1)))
        Assert.Equal(0, aKeys.Keys(0).ComRefID)
    End Sub
End Class
