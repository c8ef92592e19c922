Imports System.Linq
Imports ICS.Libraries.EventLog
Imports ICS.Libraries.ProcessModel
Imports MIDETRA.DTM.Model.DataModel
Imports MIDETRA.DTM.Model.PrivateFunctions
Imports MIDETRA.DTM.PrivateFunctions
Imports Example

''' <summary>Private functions of the sample functions module, the main table's global functions, external controls.</summary>
Public Class FunctionTests

    Private Shared Function OpenWithDefaults() As CSampleDevice
        Dim aDevice As CSampleDevice = SampleModel.OpenDevice()
        aDevice.SetDefaults()
        Return aDevice
    End Function

    ''' <summary>The main table's functions, as the application parses them (its "Name" column).</summary>
    Private Shared Function ParseMainTable(ByVal aDevice As CSampleDevice) As CMainDependTable
        Dim aMainTable As New CZenvitecMainTable()
        Assert.True(aMainTable.Open(aDevice.Parser.Database))
        Return CMainDependTable.Create(aDevice.Parser.ParseTable(aMainTable, "Name", False), aMainTable)
    End Function

    ' PostEdit of the upper limit "=LimitValue(&CALLER, &2, "1000")" gets two parameter
    ' arguments and a value argument, returns True and writes the clamped value back on detach.
    <Fact>
    Public Sub RunsAPrivateFunctionWithItsArgumentsAndWritesThemBack()
        Dim aDevice = OpenWithDefaults()
        Dim aHigh = Param(aDevice, "3")
        SetRaw(aHigh, 50.0)
        Assert.True(aHigh.DoPostEdit(CSampleDevice.CLIENT))
        Assert.Equal("100", aHigh.Value.ToString())
        Assert.Equal(IFunctionNotify.ftEvent.Value, aDevice.GlobalData.LastFunctionEvent)
        ' An icon set back to the parameter's own is no change on detach.
        Dim aArg As New CParamArgument(aHigh)
        aArg.IconIndex = aHigh.ValueIconIndex + 1
        aArg.IconIndex = aHigh.ValueIconIndex
        Assert.Equal(CType(0, IFunctionNotify.ftEvent), aArg.Detach(CSampleDevice.CLIENT))
    End Sub

    <Fact>
    Public Sub PreEditAndConversionRunThroughTheirActions()
        Dim aDevice = OpenWithDefaults()
        Dim aLow = Param(aDevice, "2")
        ' PreEdit "=CheckStatus(&6, "8")": no edit while the device reports bit 3; none given is no check.
        Assert.True(aLow.DoPreEdit(CSampleDevice.CLIENT))
        SetRaw(Param(aDevice, "6"), 8)
        Assert.False(aLow.DoPreEdit(CSampleDevice.CLIENT))
        Assert.True(Param(aDevice, "1").DoPreEdit(CSampleDevice.CLIENT))
        ' Conversion "=ConvertScale("0.1", "0")" both ways (raw 100 is 10).
        Assert.Equal(10.0, Double.Parse(aLow.GetClassDisplayValue(), Globalization.CultureInfo.InvariantCulture))
        Assert.Equal("300", aLow.GetClassRawValue("30").ToString())
        ' A function whose return type does not fit the action is not run.
        Dim aWrongType = CFunctionDepend.TryCast(aDevice.Parser.JitParse("Conversion", "=LimitValue(&3, ""0"", ""1"")"))
        Assert.False(New CDependAction(aWrongType, CSampleDevice.CLIENT, CCallContext.eAction.NoAction).IsExecutable(TypeCode.String))
    End Sub

    <Fact>
    Public Sub GroupAndSeparatorArgumentsWriteTheirFlagsBackOnDetach()
        Dim aDevice = OpenWithDefaults()
        ' The group "Setup", its separator "Limits" and its item "Lower limit".
        Dim aFunction = DirectCast(aDevice.Parser.JitParse("Edit", "=ArgumentView(&T10, &T12, &T13)"), IFunctionDepend)
        Dim aArgs = aFunction.AttachArgs()
        Assert.Equal({"Setup", "Limits", "Lower limit"}, aArgs.Select(Function(a) a.Name).ToArray())
        Assert.Equal({TArgumentClass.GROUP, TArgumentClass.tacSeparator Or TArgumentClass.SEPARATORITEM, TArgumentClass.tacValue Or TArgumentClass.GROUPITEM}, aArgs.Select(Function(a) a.Class).ToArray())
        aArgs(0).DirectoryFlags = TDirectoryFlags.vDirFlag_Visible Or TDirectoryFlags.vDirFlag_Readable
        aArgs(1).SeparatorFlags = 0
        aArgs(2).TreeItemFlags = TTreeItemFlags.vTreeItemFlag_Readable
        aFunction.DetachArgs(aArgs, CSampleDevice.CLIENT)
        Assert.Equal(IFunctionNotify.ftEvent.wholeBlock Or IFunctionNotify.ftEvent.Class, aDevice.GlobalData.LastFunctionEvent)
        aArgs = aFunction.AttachArgs()
        Assert.Equal(TDirectoryFlags.vDirFlag_Visible Or TDirectoryFlags.vDirFlag_Readable, aArgs(0).DirectoryFlags)
        Assert.Equal(CType(0, TSeparatorFlags), aArgs(1).SeparatorFlags)
        Assert.Equal(TTreeItemFlags.vTreeItemFlag_Readable, aArgs(2).TreeItemFlags)
    End Sub

    <Fact>
    Public Sub BadFunctionReferencesFailToParseAndFailingFunctionsGiveNoResult()
        Dim aDevice = OpenWithDefaults()
        CTraceLog.Entries.Clear()
        Assert.Same(CInvalidDepend.Exemplar, aDevice.Parser.JitParse("PreEdit", "=NoSuchFunction(&1)"))
        Assert.Contains(CTraceLog.Entries, Function(e) e.Message.Contains("can not create function NoSuchFunction"))
        Assert.Same(CInvalidDepend.Exemplar, aDevice.Parser.JitParse("PreEdit", "=LimitValue)&1("))
        Assert.Same(CInvalidDepend.Exemplar, aDevice.Parser.JitParse("PreEdit", "=LimitValue(&99, ""0"", ""1"")"))
        ' LimitValue with one argument throws in the module: no result, not called.
        Dim aAction As New CDependAction(CFunctionDepend.TryCast(aDevice.Parser.JitParse("PreEdit", "=LimitValue(&1)")), CSampleDevice.CLIENT, CCallContext.eAction.acEdit)
        Dim bCalled As Boolean = True
        Assert.False(aAction.ExecuteBool(bCalled))
        Assert.False(bCalled)
        ' An empty function text, an argument that gives no function argument, an empty conversion.
        Assert.False(New CFunctionDepend(aDevice.GlobalData).Parse(aDevice.Parser, Param(aDevice, "1"), String.Empty, "PreEdit", TypeCode.Boolean))
        Dim nEvent As IFunctionNotify.ftEvent = 0
        Assert.False(MIDETRA.DTM.Model.DataModel.CPrivateFunction.Update(Function(aArgs, aEnvironment) True, CSampleDevice.CLIENT, {New CStructDepend()}, aDevice.Environment, nEvent))
        Assert.Equal(String.Empty, New CDependAction(CNullDepend.Exemplar, "Conversion", "1").ExecuteConversion(True, New CProcessValue(1.0, TypeCode.Double), bCalled))
    End Sub

    <Fact>
    Public Sub AGlobalFunctionWhoseFunctionThrowsGivesFalse()
        Dim aDevice = OpenWithDefaults()
        ' LimitValue with one argument throws in the module.
        Dim aOnline As New COnlineDiagnosis(aDevice.Parser.JitParse("PreEdit", "=LimitValue(&1)"))
        Assert.False(DirectCast(aOnline, IGlobalFunction).Execute())
    End Sub

    ' Global validate "=ValidateLimits(&2, &3)", online diagnosis "=CheckStatus(&6, "12")",
    ' device diagnosis "=DiagnosisText" (arguments from the structure STRUCT_DIAG), key lookups.
    <Fact>
    Public Sub RunsTheGlobalFunctionsOfTheMainTable()
        Dim aDevice = OpenWithDefaults()
        SetRaw(Param(aDevice, "6"), 5)
        Dim aMain = ParseMainTable(aDevice)
        Assert.True(New CGlobalValidate(aMain.GlobalValidate).Execute(CCallContext.eAction.acEdit))
        ' Through the interface the cross check runs as an edit too.
        Assert.True(DirectCast(New CGlobalValidate(aMain.GlobalValidate), IGlobalFunction).Execute())
        Assert.Equal(TCurrentAction.vAction_Edit, aDevice.Environment.CurrentAction)
        Dim aOnline As New COnlineDiagnosis(aMain.OnlineDiagnosis)
        Assert.True(DirectCast(aOnline, IGlobalFunction).Execute())
        Assert.Equal("False", aOnline.LastResult.ToString())
        Dim aDiagnosis As New CDeviceDiagnosis(aMain.DeviceDiagnosis)
        Assert.True(DirectCast(aDiagnosis, IGlobalFunction).Execute())
        Assert.Equal("Device status: bits 0, 2", aDiagnosis.LastResult.ToString())
        Assert.Equal("SAMPLE", CSDCDependTable.Create(aMain).GetItem("PRIM_PROTOCOL"))
        ' The typed items, by their unparsed Type cells; the functions are left out.
        Dim aItems As Hashtable = aMain.GetAllItems(True)
        Assert.Equal({"DEVICE_TAG", "DLL_PRIVATE", "PRIM_PROTOCOL"}, aItems.Keys.Cast(Of String)().OrderBy(Function(x) x).ToArray())
        Assert.Equal("SAMPLE", aItems("PRIM_PROTOCOL"))
        Assert.Equal("TT-101", aItems("DEVICE_TAG"))
    End Sub

    <Fact>
    Public Sub GlobalValidateGivesTheCheckAndKeyLookupsParseNumbers()
        Dim aDevice = OpenWithDefaults()
        Dim aMain = ParseMainTable(aDevice)
        Dim aValidate As New CGlobalValidate(aMain.GlobalValidate)
        SetRaw(Param(aDevice, "2"), 300.0)
        Assert.True(aValidate.Execute(CCallContext.eAction.acEdit))
        Assert.Equal("Upper limit must not be below Lower limit", Param(aDevice, "3").ErrorText)
        ' Not asked for by an action, or no function: not run.
        SetRaw(Param(aDevice, "2"), 100.0)
        Assert.False(aValidate.Execute(CCallContext.eAction.NoAction))
        Assert.False(New CGlobalValidate(CInvalidDepend.Exemplar).Execute(CCallContext.eAction.acEdit))
        Assert.False(DirectCast(New COnlineDiagnosis(CInvalidDepend.Exemplar), IGlobalFunction).Execute())
        ' A main table without a primary protocol gives none.
        Dim aTable As New CZenvitecTable()
        aTable.[New]("MAIN_NOPROTOCOL", New String() {"Type", "Name"})
        aTable.AddRow(New String() {"GLOBAL_VALIDATE", "=ValidateLimits(&2, &3)"})
        aDevice.ModelDatabase.Database.AddTable(aTable)
        Dim aNoProtocol As New CZenvitecMainTable()
        Assert.True(aNoProtocol.Open(aDevice.Parser.Database, "MAIN_NOPROTOCOL"))
        Assert.Equal(String.Empty, CMainDependTable.Create(aDevice.Parser.ParseTable(aNoProtocol, "Name", False), aNoProtocol).PrimProtocol)
        ' DEVICE_TAG is "&5": its value, a number only when it is one.
        Dim aKeys = CSDCDependTable.Create(aMain)
        Dim nValue As Integer = 7
        Assert.Equal(-1, aKeys.GetItemValue("DEVICE_TAG"))
        Assert.False(aKeys.GetItemValue("NO_SUCH_KEY", nValue))
        Assert.Equal(7, nValue)
        Param(aDevice, "5").SetValue(New CProcessValue("42"), True)
        Assert.True(aKeys.GetItemValue("DEVICE_TAG", nValue))
        Assert.Equal(42, nValue)
    End Sub

    ' Parameter 7's edit "=ArgumentView(#WHERE State=W)" makes the control.
    <Fact>
    Public Sub CreatesPassesALanguageToAndClosesAnExternalControl()
        Dim aDevice = OpenWithDefaults()
        Dim aControl As New CSampleExternalControl(Param(aDevice, "7").GetExternalControlDepend())
        Assert.True(aControl.Create("ServiceView"))
        ' The control (a WinForms control of the module) is used late bound.
        Dim aView As Object = CObj(aControl).FormControl
        Assert.Contains("Lower limit = 100 °C", CType(aView.Lines, String()))
        SetRaw(Param(aDevice, "2"), 150.0)
        aControl.SetLanguage("deu")
        Assert.Contains("Argumente", CType(aView.Controls, IEnumerable).Cast(Of Object)().Select(Function(c) CStr(c.Text)))
        Assert.Contains("Lower limit = 150 °C", CType(aView.Lines, String()))
        Assert.True(aControl.Close())
        Assert.Null(CObj(aControl).FormControl)
        Assert.True(aView.IsDisposed)
    End Sub

    <Fact>
    Public Sub AnExternalControlAnswersItsControlsRequests()
        Dim aDevice = OpenWithDefaults()
        Dim aControl As New CSampleExternalControl(Param(aDevice, "7").GetExternalControlDepend())
        Assert.True(aControl.Create("ServiceView"))
        Dim aView As Object = CObj(aControl).FormControl
        ' The refresh button updates the lines, a finished operation is shown.
        SetRaw(Param(aDevice, "2"), 120.0)
        aView.RequestUpdate()
        Assert.Contains("Lower limit = 120 °C", CType(aView.Lines, String()))
        aControl.OperationCompleted("Upload", False)
        Assert.Equal("Upload: failed", aView.Status)
        ' A function that makes no control gives none.
        Dim aNoControl As New CSampleExternalControl(DirectCast(aDevice.Parser.JitParse("Edit", "=CheckStatus(&6, ""12"")"), IFunctionDepend))
        Assert.False(aNoControl.Create("ServiceView"))
        Assert.Null(CObj(aNoControl).FormControl)
        Assert.False(aNoControl.Close())
    End Sub

End Class
