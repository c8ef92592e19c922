Imports ICS.Libraries.ProcessModel
Imports MIDETRA.DTM.Model.DataModel
Imports Example

''' <summary>Blocks and aspects described to the process model, the _MAIN parameters, block parameter lists.</summary>
Public Class BlockTests

    ''' <summary>
    ''' The device block's description has 10 tags, the first named "1", and three aspects named
    ''' "1", "10" and "20". Aspect index 1 is the Setup aspect "10". Its first two tags are "4" and
    ''' then "2", so they follow the aspect's own order, not the tag numbers.
    ''' </summary>
    <Fact>
    Public Sub DescribesTheDeviceBlockAndItsAspects()
        Dim aDevice = SampleModel.OpenDevice()
        Dim aDesc As New CZenvitecBlockDesc(aDevice.ModelDatabase)
        Assert.True(aDesc.Open(CSampleDevice.DeviceBlockKey.Name))
        Assert.Equal(10, aDesc.TagCount)
        Assert.Equal("1", aDesc.GetTagName(0))
        Assert.Equal(New String() {"1", "10", "20"}, New String() {aDesc.GetAspectName(0), aDesc.GetAspectName(1), aDesc.GetAspectName(2)})
        Dim aSetup As CProcessAspectDesc = aDesc.GetAspectDesc(1)
        Assert.Equal("10", aSetup.AspectName)
        Assert.Equal(New String() {"4", "2"}, New String() {aSetup.GetTagName(0), aSetup.GetTagName(1)})
        ' The list is built over the device's block list. Add by block key string and parameter
        ' name returns True because the device block holds "2". ParamNames then gives back just
        ' that name under the same key.
        Dim aList As New CBlockParameterList(aDevice.Blocks)
        Assert.True(aList.Add(CSampleDevice.DeviceBlockKey.Key, "2"))
        Assert.Equal(New String() {"2"}, aList.ParamNames(CSampleDevice.DeviceBlockKey.Key))
        ' A generic _MAIN parameter is named by the catalogue and has the state "N".
        Dim aMain As CParameter = DirectCast(aDevice.Blocks.GetBlock(CMainParameterTable.BlockKey).GetTag("6"), CParameter)
        Assert.Equal("DEVICE_TAG", aMain.Label)
        Assert.Equal("N", aMain.GetPropertyString("State"))
    End Sub

    ''' <summary>The fixed _MAIN catalogue, the generated _MAINPARAMETER (defaults from the _MAIN table), directory and tree tables.</summary>
    <Fact>
    Public Sub GeneratesTheMainTables()
        Dim aDevice = SampleModel.OpenDevice()
        Dim aDatabase As CZenvitecDatabase = aDevice.ModelDatabase.Database
        Dim aCatalogue As New CMainBlockDesc()

        ' Create fills _MAINPARAMETER with 12 rows from the catalogue. Row 6 takes the quoted
        ' default "&5" and the class STRING from the _MAIN table. Row 2 gets no default, only an
        ' empty string.
        Dim aParams As CMainParameterTable = CMainParameterTable.Create(aDatabase, aCatalogue)
        Assert.Equal(12, aParams.RowCount)
        Assert.Equal("""&5""", aParams.GetItemString(6, "Default"))
        Assert.Equal("STRING", aParams.GetClass(6))
        Assert.Equal(String.Empty, aParams.GetItemString(2, "Default"))
        ' A second Create on the same database still gives 12 rows, not 24.
        Assert.Equal(12, CMainParameterTable.Create(aDatabase, aCatalogue).RowCount)
        Dim aDesc As New CZenvitecBlockDesc(aDevice.ModelDatabase)
        ' The _MAIN block's name counts as generic. The description opens by the _MAINPARAMETER
        ' name with one tag per parameter row and no aspects.
        Assert.True(CZenvitecBlockDesc.IsGeneric(CMainParameterTable.BlockKey.Name))
        Assert.True(aDesc.Open(CMainParameterTable.MAINPARAMETER))
        Assert.Equal(12, aDesc.TagCount)
        Assert.Equal(0, aDesc.AspectCount)

        ' The tree holds 13 rows with consecutive IDs, and row 12 (item "11") has row 0 as its
        ' parent. With no directory table, Create returns Nothing instead of a tree.
        Dim aTree As CMainTreeTable = CMainTreeTable.Create(aDatabase, CMainDirectoryTable.Create(aDatabase), aParams)
        Assert.Equal(13, aTree.RowCount)
        Assert.Equal("0", aTree.GetItemID(0))
        Assert.Equal((Integer.Parse(aTree.GetID(0)) + 1).ToString(), aTree.GetID(1))
        Assert.Equal(aTree.GetID(0), aTree.GetParentID(12))
        Assert.Equal("11", aTree.GetItemID(12))
        Assert.Null(CMainTreeTable.Create(aDatabase, Nothing, aParams))
    End Sub

    ''' <summary>Block table keys (first type of a key stays), block data selection by key.</summary>
    <Fact>
    Public Sub BlockTableAndBlockData()
        Dim aDevice = SampleModel.OpenDevice()
        Dim aTable As New CZenvitecBlockTable(aDevice.ModelDatabase)
        ' Open returns False on this database, so New is needed before blocks can be added.
        Assert.False(aTable.Open())
        Assert.True(aTable.[New]())
        ' The second call repeats the key with another type. The count stays 1 and the first type,
        ' "TYPE1", is kept.
        aTable.AddBlockInfo(New CProcessKey("B", "1", ""), "TYPE1")
        aTable.AddBlockInfo(New CProcessKey("B", "1", ""), "TYPE2")
        Assert.Equal(1, aTable.BlockCount)
        Dim aKey As CProcessKey = Nothing
        Dim strType As String = Nothing
        aTable.GetBlockInfo(0, aKey, strType)
        Assert.Equal("TYPE1", strType)
        ' Index 1 lies past the single entry. GetBlockInfo does not throw but gives the shared
        ' empty key.
        aTable.GetBlockInfo(1, aKey, strType)
        Assert.Same(CProcessKey.cEmptyKey, aKey)

        ' The block data is keyed by block key string, mapped to the parsed block. Select fails
        ' for a block not in the hashtable and succeeds for the device block.
        Dim aDepends As New Hashtable()
        aDepends(CSampleDevice.DeviceBlockKey.Key) = aDevice.Parser.ParseBlock(aDevice.DeviceBlock)
        Dim aData As New CZenvitecBlockData(aDepends)
        Assert.False(aData.Select(New CProcessKey("NOBLOCK")))
        Assert.True(aData.Select(CSampleDevice.DeviceBlockKey))
    End Sub

    ''' <summary>A parameter is listed once per block, only when the block has it; lookups by the block key.</summary>
    <Fact>
    Public Sub BlockParameterListRules()
        Dim aDevice = SampleModel.OpenDevice()
        Dim aBlock As CBlock = aDevice.DeviceBlock
        Dim strKey As String = aBlock.Key.ToString()
        Dim aList As New CBlockParameterList(aDevice.Blocks)
        ' The first Add of tag "3" succeeds. Adding the same tag again by key string is refused,
        ' and so is a new parameter "99" that the block does not hold. An unknown block key is
        ' refused too.
        Assert.True(aList.Add(aBlock, aBlock.GetTag("3")))
        Assert.False(aList.Add(strKey, "3"))
        Assert.False(aList.Add(aBlock, New CSampleParameter("99", TypeCode.Int32, aDevice.GlobalData)))
        Assert.False(aList.Add("NOBLOCK", "3"))
        ' Count counts listed blocks, not parameters.
        Assert.Equal(1, aList.Count)
        Assert.Equal(strKey, aList.BlockKey(0).Key)
        ' Find returns {block index, parameter index}. The parameter index is -1 when the block is
        ' listed without that parameter, and both are -1 when the block is unknown.
        Assert.Equal(New Integer() {0, 0}, aList.Find(strKey, aBlock.GetTag("3")))
        Assert.Equal(New Integer() {0, -1}, aList.Find(strKey, aBlock.GetTag("2")))
        Assert.Equal(New Integer() {-1, -1}, aList.Find("NOBLOCK", aBlock.GetTag("3")))
        aList.Clear()
        Assert.Empty(aList.ParamNames(strKey))
        ' Adding the whole tag list succeeds once. The second time it gives False, since every tag
        ' is already listed. Tags then holds one entry per block tag.
        Assert.True(aList.Add(aBlock, aBlock.Tags))
        Assert.False(aList.Add(aBlock, aBlock.Tags))
        Assert.Equal(aBlock.Tags.Count, aList.Tags(strKey).Length)
    End Sub

End Class
