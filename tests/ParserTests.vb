Imports ICS.Libraries.ProcessModel
Imports MIDETRA.DTM.Model.DataModel
Imports Example

''' <summary>Relation texts parsed into dependencies, with caches and just-in-time parsing.</summary>
Public Class ParserTests

    <Fact>
    Public Sub ParsesTheBlockAndRelations()
        Dim aDevice = SampleModel.OpenDevice()
        ' ParseBlock gives one row of depends per block parameter; row 9 holds parameter 10,
        ' "Setpoint".
        Dim aTable As CZenvitecDependTable = aDevice.Parser.ParseBlock(aDevice.DeviceBlock)
        Assert.Equal("Temperature", aTable.GetDepend(0, aTable.GetColIndex("Name")).Value.ToString())
        Assert.Equal("Setpoint", aTable.GetDepend(9, aTable.GetColIndex("Name")).Value.ToString())
        ' "&2" refers to parameter 2's value.
        Assert.IsType(Of CParamValueDepend)(aDevice.Parser.JitParse("", "&2"))
        ' An unknown parameter gives the shared invalid exemplar, compared by identity.
        Assert.Same(CInvalidDepend.Exemplar, aDevice.Parser.JitParse("", "&99"))
    End Sub

    ''' <summary>The prefix picks the creator (math before function); constants; what cannot be parsed is the invalid exemplar.</summary>
    <Fact>
    Public Sub PrefixesConstantsAndFailures()
        Dim aParser As CZenvitecDependParser = SampleModel.OpenDevice().Parser
        ' "=&M(" is taken by the math creator, not the function creator.
        Assert.IsType(Of CMathDepend)(aParser.JitParse("Default", "=&M(&2*2)"))
        ' Spaces around the quoted constant are ignored.
        Assert.Equal("5", aParser.ParseProperty("Default", " ""5"" ").Value.ToString())
        ' A blank property gives the shared null exemplar.
        Assert.Same(CNullDepend.Exemplar, aParser.ParseProperty("Default", " "))
        Assert.Equal("abc", aParser.ParseConst("abc").Value.ToString())
        ' ParseConst keeps plain text, but a reference is not a constant and gives the invalid
        ' exemplar.
        Assert.Same(CInvalidDepend.Exemplar, aParser.ParseConst("&2"))
        ' Each malformed relation, whatever its prefix, ends as the invalid exemplar.
        For Each strRelation As String In New String() {"&2.Foo", "{TXT_TEMP", "&T999", "=NoFunc()", "&C9.Condition", "&VER.nocolumn", "0..5"}
            Assert.Same(CInvalidDepend.Exemplar, aParser.JitParse("", strRelation))
        Next
        ' An unknown table gives Nothing rather than a depend.
        Assert.Null(aParser.ParseTable("NOTABLE", String.Empty, False))
        ' A creator that a derived parser adds for its own prefix is found.
        Assert.Equal("x", New CHostParser(SampleModel.OpenDevice().ModelDatabase).ParseProperty("Default", "%HOSTx").Value.ToString())
    End Sub

    ''' <summary>A host's parser with a creator of its own.</summary>
    Private Class CHostParser
        Inherits CZenvitecDependParser

        Public Sub New(ByVal aModelDatabase As CZenvitecModelDatabase)
            MyBase.New(aModelDatabase, Nothing)
            ' Registers "%HOST" among the BASIC creators, so the base parser's lookup finds it.
            AddCreators(BASIC, {New TItem("%HOST", AddressOf CreateHost)})
        End Sub

        Private Shared Function CreateHost(ByVal aParser As CZenvitecDependParser, ByVal astrArgs As String(), ByVal aParam As CParameter, ByVal astrProperty As String, ByVal aDependences As CProcessDepend()) As CProcessDepend
            ' Substring(5) drops the five characters of "%HOST", so "%HOSTx" yields the constant
            ' "x".
            Return New CConstDepend(astrArgs(0).Substring(5))
        End Function
    End Class

    ''' <summary>A block cell naming no property, or the class of a parameter without one, is invalid.</summary>
    <Fact>
    Public Sub BlockCellsThatCannotBeParsed()
        Dim aDevice = SampleModel.OpenDevice()
        Dim aTable As New CZenvitecTable()
        aTable.[New]("XBLOCK", New String() {"ID", "Class", "Edit", "Unit"})
        ' "NoProperty" names no property of a parameter.
        aTable.AddRow(New String() {"1", "STRING", "", "NoProperty"})
        ' Parameter 2 of this table has an empty Class, so "&2.PARAMCLASS" has nothing to refer
        ' to.
        aTable.AddRow(New String() {"2", "", "", "&2.PARAMCLASS"})
        aDevice.ModelDatabase.Database.AddTable(aTable)
        ' Builds the block from the table just added, so the parser sees these two rows.
        Dim aBlock As CBlock = DirectCast(aDevice.Model.BuildBlock(New CProcessKey("XBLOCK"), "XBLOCK", New CZenvitecBlockDesc(aDevice.ModelDatabase)), CBlock)
        Dim aDepends As CZenvitecDependTable = aDevice.Parser.ParseBlock(aBlock)
        Assert.Same(CInvalidDepend.Exemplar, aDepends.GetDepend(0, aDepends.GetColIndex("Unit")))
        Assert.Same(CInvalidDepend.Exemplar, aDepends.GetDepend(1, aDepends.GetColIndex("Unit")))
    End Sub

    ''' <summary>Parsed depends and tables are kept by key and shared with a parser given the same caches.</summary>
    <Fact>
    Public Sub CachesAreKeptAndShared()
        Dim aDevice = SampleModel.OpenDevice()
        Dim aParser As CZenvitecDependParser = aDevice.Parser
        Dim aMath As CProcessDepend = aParser.JitParse("Default", "=&M(&2*2)")
        ' The second parse returns the cached object itself, keyed by property and relation.
        Assert.Same(aMath, aParser.JitParse("Default", "=&M(&2*2)"))
        Dim aList As CZenvitecDependTable = aParser.ParseTable("UNIT_LIST", String.Empty, True)
        ' The parsed table is stored in Dependences under its table name.
        Assert.Same(aList, aParser.Dependences.GetDependTable("UNIT_LIST"))

        Dim aOther As New CZenvitecDependParser(aDevice.ModelDatabase, Nothing)
        aOther.Create(aDevice.Groups, aDevice.Blocks, CSampleDevice.DeviceBlockKey, aDevice.GlobalData)
        ' Sharing Dependences makes the second parser return the same cached objects.
        aOther.Dependences = aParser.Dependences
        Assert.Same(aMath, aOther.JitParse("Default", "=&M(&2*2)"))
        Assert.Same(aList, aOther.ParseTable("UNIT_LIST", String.Empty, True))

        Dim aCollection As New CParserCollection()
        aCollection.AddDepend("K", CNullDepend.Exemplar)
        aCollection.AddDepend("K", aMath)
        ' The first depend added under a key is kept, and a later one does not replace it.
        Assert.Same(CNullDepend.Exemplar, aCollection.GetDepend("K"))
    End Sub

    ''' <summary>A just-in-time relation is parsed by the provider's parser when first resolved; without provider it is a constant, without parser invalid.</summary>
    <Fact>
    Public Sub JustInTimeDependsResolveThroughTheProvider()
        Dim aParser As CZenvitecDependParser = SampleModel.OpenDevice().Parser
        ' The "$JIT:" prefix gives a just-in-time depend instead of parsing at once.
        Dim aJit As CProcessDepend = aParser.JitParse("", "$JIT:&2")
        Assert.IsType(Of CProcessJitDepend)(aJit)
        ' Resolve parses the relation then, into a parameter-value depend.
        Assert.IsType(Of CParamValueDepend)(aJit.Resolve())
        ' Creating the same relation again returns the cached just-in-time depend.
        Assert.Same(aJit, DirectCast(aParser, IJitDependCreator).CreateJitDepend("", "", "&2"))
        ' Without a provider the relation text itself becomes a constant.
        Assert.Equal("&2", DirectCast(New CJitDependSource("", "&2", Nothing), IJitDependSource).Create().Value.ToString())
        ' A provider that supplies no parser gives the invalid exemplar.
        Assert.Same(CInvalidDepend.Exemplar, DirectCast(New CJitDependSource("", "&2", New CSampleParseProvider()), IJitDependSource).Create())
    End Sub

End Class
