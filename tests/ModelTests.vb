Imports ICS.Libraries.ProcessModel
Imports MIDETRA.DTM.Model.DataModel
Imports Example

''' <summary>Jobs 1-5: the model database, its version, user levels, environment lookups and condition tables.</summary>
Public Class ModelTests

#Region " Open the model and choose its language "
    ''' <summary>
    ''' Checks that the languages are found from the files beside the model, and that the
    ''' environment's dictionary texts follow the language the model database has open.
    ''' </summary>
    <Fact>
    Public Sub OpensTheModelAndSwitchesItsLanguage()
        ' Starts in English, so the first lookup of the key must return the English text before
        ' the switch.
        Dim aDevice = SampleModel.OpenDevice("eng")
        ' GetAvailableLanguages needs only the model path, not an opened device.
        Dim astrLanguages As String() = CDictionaryDesc.GetAvailableLanguages(SampleModel.ModelPath)
        ' Sorted before comparing, so the test does not depend on the order in which the language
        ' files are found.
        Array.Sort(astrLanguages)
        Assert.Equal(New String() {"deu", "eng"}, astrLanguages)
        Assert.Equal("Temperature", aDevice.Environment.GetDictionaryText("TXT_TEMP"))
        ' OpenLanguage returns True on success, and from then on the same dictionary key yields
        ' the German text.
        Assert.True(aDevice.ModelDatabase.OpenLanguage("deu"))
        Assert.Equal("deu", aDevice.ModelDatabase.LanguageId)
        Assert.Equal("Temperatur", aDevice.Environment.GetDictionaryText("TXT_TEMP"))
    End Sub

    ''' <summary>A missing language keeps the open one; a model without language files opens without texts; a missing file fails.</summary>
    <Fact>
    Public Sub LanguageAndFileFailures()
        ' Starts from English so that a failed switch can be seen to leave the previous language
        ' and its texts in place.
        Dim aDevice = SampleModel.OpenDevice("eng")
        ' There is no French file, so OpenLanguage returns False, and the id and text checks below
        ' show that nothing changed.
        Assert.False(aDevice.ModelDatabase.OpenLanguage("fra"))
        Assert.Equal("eng", aDevice.ModelDatabase.LanguageId)
        Assert.Equal("Temperature", aDevice.Environment.GetDictionaryText("TXT_TEMP"))

        ' Only "<model>_xxx.xml" with three letters names a language.
        Dim strDir As String = IO.Path.Combine(IO.Path.GetTempPath(), "ta_model_" & Guid.NewGuid().ToString("N"))
        ' A new directory named by a GUID keeps the copied files apart from other runs, and the
        ' Finally block removes it.
        IO.Directory.CreateDirectory(strDir)
        Try
            Dim strModel As String = IO.Path.Combine(strDir, "model.xml")
            IO.File.Copy(SampleModel.ModelPath, strModel)
            ' The English file is copied under a two-letter suffix, which the rule above does not
            ' accept as a language.
            IO.File.Copy(IO.Path.ChangeExtension(SampleModel.ModelPath, Nothing) & "_eng.xml", IO.Path.Combine(strDir, "model_en.xml"))
            ' So the copied model has no available language at all.
            Assert.Empty(CDictionaryDesc.GetAvailableLanguages(strModel))
            ' A model database constructed directly rather than through the sample device, so no
            ' language is chosen for it.
            Dim aModel As New CZenvitecModelDatabase(Nothing)
            ' Open still succeeds without any language file; the test further down shows that
            ' changing the second number to 43 makes Open fail.
            Assert.True(aModel.Open(strModel, New CVersionDesc("1.0", 42, 7, "")))
            ' Without a language, both the id and each dictionary text come back as empty strings
            ' rather than Nothing.
            Assert.Equal(String.Empty, aModel.LanguageId)
            Assert.Equal(String.Empty, aModel.GetDictionaryText("TXT_TEMP"))
            ' Opening a path that does not exist returns False instead of throwing.
            Assert.False(New CZenvitecModelDatabase(Nothing).Open(IO.Path.Combine(strDir, "none.xml"), New CVersionDesc("1.0", 42, 7, "")))
        Finally
            ' The recursive delete removes the copied files too, and it runs even when an
            ' assertion above has failed.
            IO.Directory.Delete(strDir, True)
        End Try
    End Sub
#End Region

#Region " Select the version and map main types "
    ''' <summary>
    ''' Maps main types to table names through the version row chosen when the sample model was
    ''' opened.
    ''' </summary>
    <Fact>
    Public Sub SelectsTheVersionAndMapsMainTypes()
        Dim aDevice = SampleModel.OpenDevice()
        ' GetThisVersionTable returns the version row that was selected at Open.
        Dim aVersion As CZenvitecVersionTable = aDevice.ModelDatabase.Database.GetThisVersionTable()
        ' The mapping works both ways: main type "_PARAMETER" gives its table, and table "TREE_V1"
        ' gives back "_TREE".
        Assert.Equal("PARAMETER_V1", aVersion.GetTableNameOfMainType("_PARAMETER"))
        Assert.Equal("_TREE", aVersion.GetMainTypeOfTableName("TREE_V1"))
        ' The selected version carries a range, printed as "lower..upper".
        Assert.Equal("10..19", aDevice.ModelDatabase.VersionRange.ToString())
        Dim aTable As New CZenvitecVersionTable()
        ' A second version table opened on the same database is used only to show that a
        ' non-matching description selects nothing.
        Assert.True(aTable.Open(aDevice.ModelDatabase.Database))
        ' SelectVersion returns Nothing when no row matches, here because of version "2.0".
        Assert.Null(aTable.SelectVersion(New CVersionDesc("2.0", 42, 7, "")))
    End Sub

    ''' <summary>Keys match as text (an id 0 only an empty cell), exactly one row; unmapped types; the range from VER or Range.</summary>
    <Fact>
    Public Sub VersionKeysMappingAndRange()
        ' Built in memory so that each row exercises one rule of SelectVersion or of the range.
        Dim aTable As New CZenvitecVersionTable()
        aTable.[New]("_VERSION", New String() {"VER", "Range", "version", "manufacturerId", "deviceTypeId", "subDeviceType", "_TREE"})
        ' The only row with a filled Range cell.
        aTable.AddRow(New String() {"20", "20..35", "1.0", "42", "", "", ""})
        ' VER "x" is not a number, and the Range cell is empty.
        aTable.AddRow(New String() {"x", "", "2.0", "42", "", "", ""})
        ' Rows 3 and 4 are identical, so a description that matches them matches two rows.
        aTable.AddRow(New String() {"30", "", "3.0", "42", "", "", ""})
        aTable.AddRow(New String() {"30", "", "3.0", "42", "", "", ""})
        ' Before any version is selected, the table's own range is empty.
        Assert.True(aTable.VersionRange.IsEmpty)
        ' The third number 7 cannot match, because every deviceTypeId cell is empty and an empty
        ' cell matches only 0.
        Assert.Null(aTable.SelectVersion(New CVersionDesc("1.0", 42, 7, "")))
        ' "3.0" with 0 matches both duplicate rows, so nothing is selected, since exactly one
        ' matching row is required.
        Assert.Null(aTable.SelectVersion(New CVersionDesc("3.0", 42, 0, "")))
        ' A Nothing fourth argument still matches the row's empty subDeviceType cell.
        Dim aVersion As CZenvitecVersionTable = aTable.SelectVersion(New CVersionDesc("1.0", 42, 0, Nothing))
        ' The range is taken from the Range column when that cell is filled.
        Assert.Equal("20..35", aVersion.VersionRange.ToString())
        ' The row's _TREE cell is empty, so the main type maps to its own name; with the second
        ' argument True the result is empty instead.
        Assert.Equal("_TREE", aVersion.GetTableNameOfMainType("_TREE"))
        Assert.Equal(String.Empty, aVersion.GetTableNameOfMainType("_TREE", True))
        ' No row names "TREE_V1", so no main type maps back from it.
        Assert.Equal(String.Empty, aVersion.GetMainTypeOfTableName("TREE_V1"))
        ' A VER that is not a number together with an empty Range gives an empty range.
        Assert.True(aTable.SelectVersion(New CVersionDesc("2.0", 42, 0, "")).VersionRange.IsEmpty)

        Dim aModel As New CZenvitecModelDatabase(Nothing)
        ' Only the second number differs from the descriptions that open the sample model, and
        ' Open returns False.
        Assert.False(aModel.Open(SampleModel.ModelPath, New CVersionDesc("1.0", 43, 7, "")))
        ' After the failed Open, the database does not count as open.
        Assert.False(aModel.IsOpen)
    End Sub
#End Region

#Region " User levels and access "
    <Fact>
    Public Sub GrantsAccessByUserLevel()
        Dim aDevice = SampleModel.OpenDevice()
        Dim aLevels As New CUserLevelTable()
        ' Create fills the levels from the model database; the next test shows that lookups made
        ' before it return 0.
        Assert.True(aLevels.Create(aDevice.ModelDatabase))
        Assert.Equal(1, aLevels.GetLevelID("Specialist"))
        ' IsGranted and IsDenied take a user name and an access class text.
        Assert.True(aLevels.IsGranted("Specialist", "2"))
        Assert.True(aLevels.IsDenied("Operator", "2"))
        ' The class is the quoted text "2", parsed by the device's parser; the False flag matters
        ' only for an empty class, as the next test shows.
        Dim aAccess As New CAccessProperty(aDevice.Parser, """2""", False)
        ' "2" sets only bit 1, so level 1 is granted and level 0 is denied.
        Assert.True(aAccess.IsGranted(1))
        Assert.False(aAccess.IsGranted(0))
        ' The user name is resolved to level 1 through the level table, which is then checked
        ' against the class.
        Assert.True(aAccess.IsGranted("Specialist", aLevels))
    End Sub

    ''' <summary>Every failure is level 0 (granted only by bit 0); an empty access class decides by its flag; none grants.</summary>
    <Fact>
    Public Sub UnknownUsersAndEmptyAccessClasses()
        Dim aDevice = SampleModel.OpenDevice()
        Dim aLevels As New CUserLevelTable()
        ' Before Create, even a known name gets level 0.
        Assert.Equal(0, aLevels.GetLevelID("Specialist"))
        Assert.True(aLevels.Create(aDevice.ModelDatabase))
        ' GetLevelID also takes an integer: 2 gives 1, while 9 gives the failure value 0.
        Assert.Equal(1, aLevels.GetLevelID(2))
        Assert.Equal(0, aLevels.GetLevelID(9))
        ' An unknown user is level 0; "1" sets bit 0 and is granted, while "2" sets only bit 1 and
        ' is denied.
        Assert.True(aLevels.IsGranted("Nobody", "1"))
        Assert.True(aLevels.IsDenied("Nobody", "2"))

        ' An empty class ignores the level and returns its flag: True grants level 0, and False
        ' refuses even Specialist.
        Assert.True(New CAccessProperty(aDevice.Parser, "", True).IsGranted(0))
        Assert.False(New CAccessProperty(aDevice.Parser, "", False).IsGranted("Specialist", aLevels))
        ' Neither a property built without arguments nor a Nothing property passed to the shared
        ' IsGranted refuses level 0.
        Assert.True(New CAccessProperty().IsGranted(0))
        Assert.True(CAccessProperty.IsGranted(Nothing, 0))
    End Sub
#End Region

#Region " Environment lookups "
    <Fact>
    Public Sub LooksUpTablesTextsAndEntries()
        Dim aEnvironment As CSampleEnvironment = SampleModel.OpenDevice().Environment
        ' The raw table is a two-dimensional string array with the column headers in row 0.
        Dim astrRaw As String(,) = aEnvironment.GetRawTable("_LEVEL")
        ' Three rows: the header row and two levels.
        Assert.Equal(3, astrRaw.GetLength(0))
        Assert.Equal("Name", astrRaw(0, 1))
        Assert.Equal("Specialist", astrRaw(2, 1))
        Assert.Equal("Temperature", aEnvironment.GetDictionaryText("TXT_TEMP"))
        ' GetEntries returns a Hashtable from each key to its entry text.
        Assert.Equal("sample-manual.pdf", aEnvironment.GetKeyEntryTable("KEYENTRY").GetEntries()("MANUAL"))

        ' An environment made from a path alone has no model open and returns Nothing for every
        ' lookup, where the opened one returns "" for a missing key.
        Dim aBare As New CSampleEnvironment(".")
        Assert.Null(aBare.GetRawTable("_LEVEL"))
        Assert.Null(aBare.GetDictionaryText("TXT_TEMP"))
        Assert.Null(aBare.GetKeyEntryTable("KEYENTRY"))
    End Sub

    ''' <summary>Unknown tables and keys; the first of two equal keys stays, empty keys are skipped, missing keys get "".</summary>
    <Fact>
    Public Sub KeyEntryRulesAndMissingItems()
        Dim aEnvironment As CSampleEnvironment = SampleModel.OpenDevice().Environment
        ' An unknown table name gives Nothing for both the raw table and the key/entry table.
        Assert.Null(aEnvironment.GetRawTable("NOTABLE"))
        Assert.Null(aEnvironment.GetKeyEntryTable("NOTABLE"))
        Assert.Equal(String.Empty, aEnvironment.GetDictionaryText("NOKEY"))
        ' GetTypeNameEntries keeps the entry text with its quotes.
        Assert.Equal("""SAMPLE""", aEnvironment.GetKeyEntryTable("_MAIN").GetTypeNameEntries()("PRIM_PROTOCOL"))

        Dim aSource As New CZenvitecTable("ENTRIES")
        aSource.AddCol("Key")
        aSource.AddCol("Entry")
        aSource.AddRow(New String() {"A", "first"})
        aSource.AddRow(New String() {"A", "second"})
        aSource.AddRow(New String() {"", "none"})
        ' The source rows repeat key "A" and include an empty key, to test what the constructor
        ' keeps.
        Dim aEntries As New CKeyEntryTable(aSource)
        Dim aAll As Hashtable = aEntries.GetEntries()
        ' Only one entry survives: the empty key is skipped, and the second "A" does not replace
        ' the first.
        Assert.Equal(1, aAll.Count)
        Assert.Equal("first", aAll("A"))
        ' Keys that are asked for but missing are added with an empty string rather than left out.
        Dim aSome As Hashtable = aEntries.GetEntries(New String() {"A", "B"}, Nothing)
        Assert.Equal("", aSome("B"))
        Assert.Equal(String.Empty, aEntries.GetEntryByKey("B", "Entry"))
        ' A column name that does not exist gives an empty Hashtable, not Nothing.
        Assert.Equal(0, aEntries.GetEntries("Key", "NOCOLUMN").Count)
    End Sub
#End Region

#Region " Condition tables and their context-free copies "
    <Fact>
    Public Sub UnitFollowsTheConditionTable()
        Dim aDevice = SampleModel.OpenDevice()
        ' After SetDefaults the unit parameter holds Celsius, so each unit starts as "°C".
        aDevice.SetDefaults()
        ' Unit "&C1.Condition" of 1, 2, 3, 9 and 10: "°F" while the unit list (4) is 1, else "°C".
        Dim astrIds As String() = {"1", "2", "3", "9", "10"}
        Assert.All(astrIds, Sub(x) Assert.Equal("°C", SampleModel.Param(aDevice, x).Unit))
        ' Choosing "Fahrenheit" stores raw 1 in the unit list, which makes the condition true for
        ' every listed parameter.
        Assert.True(SampleModel.Param(aDevice, "4").EditValue(CSampleDevice.CLIENT, "Fahrenheit", aDevice.GlobalData))
        Assert.All(astrIds, Sub(x) Assert.Equal("°F", SampleModel.Param(aDevice, x).Unit))
        Dim aConditions As New CZenvitecConditionTable()
        Assert.True(aConditions.Open(aDevice.ModelDatabase))
        ' Receives PrepareSourceTable's result code, where 0 goes with a usable copy.
        Dim nCode As Integer
        Dim aCopy As New CZenvitecTable()
        ' PrepareSourceTable returns the name of a prepared copy of condition table "1", which is
        ' then opened as an ordinary table.
        Assert.True(aCopy.Open(aDevice.ModelDatabase.Database, aConditions.PrepareSourceTable(aDevice.ModelDatabase.Database, "1", nCode)))
        Assert.Equal(0, nCode)
        ' In the copy each condition is wrapped in "=&M(...)", and the default row gets the
        ' constant 1.0.
        Assert.Equal("=&M(&4 == 1)", aCopy.GetItemString(0, "Condition"))
        Assert.Equal("=&M(1.0)", aCopy.GetItemString(1, "Condition"))
    End Sub

    ''' <summary>Result codes of PrepareSourceTable and its copy; IIf tables; the moves of the context-free parameter copy.</summary>
    <Fact>
    Public Sub ConditionCodesAndParameterCopy()
        Dim aDevice = SampleModel.OpenDevice()
        Dim aDatabase As CZenvitecDatabase = aDevice.ModelDatabase.Database
        Dim aConditions As New CZenvitecConditionTable()
        aConditions.Open(aDatabase)
        Dim nCode As Integer
        ' For condition table "9" no copy is made: the name is empty and the code is 1.
        Assert.Equal(String.Empty, aConditions.PrepareSourceTable(aDatabase, "9", nCode))
        Assert.Equal(1, nCode)
        Dim aNoColumn As New CZenvitecTable()
        aNoColumn.[New]("NOCOND", New String() {"ID", "Value"})
        aDatabase.AddTable(aNoColumn)
        ' A table without a Condition column gives Nothing and code 2.
        Assert.Null(CZenvitecContextFreeConditionTable.Create(aDatabase, "NOCOND", nCode))
        Assert.Equal(2, nCode)
        Dim aNoDefault As New CZenvitecTable()
        aNoDefault.[New]("NODEFAULT", New String() {"ID", "Condition", "Value"})
        aNoDefault.AddRow(New String() {"0", "&4 == 1", """x"""})
        aDatabase.AddTable(aNoDefault)
        ' A Condition column without a default row still gives a table, with code 3.
        Assert.NotNull(CZenvitecContextFreeConditionTable.Create(aDatabase, "NODEFAULT", nCode))
        Assert.Equal(3, nCode)

        ' The three texts are the condition, the value when it holds, and the value otherwise; the
        ' result is the name of a new table.
        Dim strIIf As String = aConditions.CreateSourceTable(aDatabase, New String() {"&4 == 1", """on""", """off"""})
        Dim aIIf As New CZenvitecTable()
        Assert.True(aIIf.Open(aDatabase, strIIf))
        ' The "otherwise" value lands in row 1 under the constant condition 1.0.
        Assert.Equal("=&M(1.0)", aIIf.GetItemString(1, "Condition"))
        Assert.Equal("""off""", aIIf.GetItemString(1, "Value"))
        ' Three empty texts create no table and give an empty name.
        Assert.Equal(String.Empty, aConditions.CreateSourceTable(aDatabase, New String() {"", "", ""}))

        Dim aBlock As New CZenvitecTable()
        aBlock.[New]("DIAGBLOCK", New String() {"ID", "Edit", "PostRead"})
        aBlock.AddRow(New String() {"1", "%.2f", "=Check(&D_PARAMETERS)"})
        aBlock.AddRow(New String() {"2", """LIST""", ""})
        aDatabase.AddTable(aBlock)
        ' Builds the context-free copy of the block table just added.
        Dim aCopy As CZenvitecContextFreeParamTable = CZenvitecContextFreeParamTable.Create(aDevice.ModelDatabase, "DIAGBLOCK")
        ' Edit stays where it is, while the PostRead text is moved into the DIAGNOSTICS column and
        ' GetPostRead is left empty.
        Assert.Equal("%.2f", aCopy.GetEdit(0))
        Assert.Equal(String.Empty, aCopy.GetPostRead(0))
        Assert.Equal("=Check(&D_PARAMETERS)", aCopy.GetItemString(0, "DIAGNOSTICS"))
        ' A quoted Edit value is moved to the parameter class, leaving Edit empty.
        Assert.Equal(String.Empty, aCopy.GetEdit(1))
        Assert.Equal("""LIST""", aCopy.GetParamClass(1))
        ' In the copy, VALUE is typed String and PostRead is typed Boolean.
        Assert.Equal(TypeCode.String, aCopy.GetColType("VALUE"))
        Assert.Equal(TypeCode.Boolean, aCopy.GetColType("PostRead"))
        ' A block table that does not exist gives Nothing.
        Assert.Null(CZenvitecContextFreeParamTable.Create(aDevice.ModelDatabase, "NOBLOCK"))
    End Sub
#End Region

End Class
