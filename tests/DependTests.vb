Imports ICS.Libraries.ProcessModel
Imports MIDETRA.DTM.Model.DataModel
Imports MIDETRA.DTM.Model.PrivateFunctions

Public Class DependTests
    ''' <summary>
    ''' The cast fails for a depend that is not a function depend. Otherwise the IDs of the attached
    ''' arguments are returned in argument order.
    ''' </summary>
    Private Shared Function ArgumentIds(ByVal aDepend As CProcessDepend) As String()
        Return Array.ConvertAll(DirectCast(aDepend, IFunctionDepend).AttachArgs(), Function(x) x.ID)
    End Function

    ''' <summary>The service view's #WHERE and the diagnosis text's STRUCT_ give their parameters as arguments.</summary>
    <Fact>
    Public Sub WhereSelectionAndStructureGiveTheirParameters()
        Dim aDevice = SampleModel.OpenDevice()
        ' =ArgumentView(#WHERE State=W): the writable parameters of the device block.
        Dim astrView As String() = ArgumentIds(DirectCast(aDevice.DeviceBlock.GetTag("7"), CParameter).GetExternalControlDepend())
        ' Parameters "2" to "5" are selected and "1", "6" and "7" are not, which splits the block
        ' by its State column.
        For Each strName As String In {"2", "3", "4", "5"}
            Assert.Contains(strName, astrView)
        Next
        For Each strName As String In {"1", "6", "7"}
            Assert.DoesNotContain(strName, astrView)
        Next
        ' =DiagnosisText takes its function's structure STRUCT_DIAG: one row, &6.
        Assert.Equal({"6"}, ArgumentIds(aDevice.Parser.JitParse("Name", "=DiagnosisText")))
    End Sub

    <Fact>
    Public Sub WhereClauseAndStructureErrors()
        Dim aParser As CZenvitecDependParser = SampleModel.OpenDevice().Parser
        ' The text after "=" is matched as a pattern against the Name column. ^[23]$ selects
        ' exactly "2" and "3", giving 2 rows with "3" in the second.
        Dim aByName = Assert.IsType(Of CSelectParamsDepend)(aParser.JitParse("Name", "#WHERE Name=^[23]$"))
        Dim aSelected As CProcessDependTable = aByName.Dependences
        Assert.Equal(2, aSelected.RowCount)
        Assert.Equal("3", DirectCast(aSelected.GetDepend(1, 0), IPrivateFunctionArg).FuncArgument.ID)
        ' Exactly one "=" and a known structure table are needed.
        For Each strRelation As String In {"#WHERE State", "#WHERE State=R=W", "STRUCT_NONE"}
            ' Each malformed text gives the shared invalid exemplar, not Nothing.
            Assert.Same(CInvalidDepend.Exemplar, aParser.JitParse("Name", strRelation))
        Next
    End Sub

    ''' <summary>A translated text follows a language switch.</summary>
    <Fact>
    Public Sub TranslatedTextsFollowTheLanguage()
        Dim aDevice = SampleModel.OpenDevice("eng")
        ' The same parameter object is read before and after the switch, so the label is looked up
        ' again rather than fixed at parse time. Group names switch as well.
        Dim aLow As CParameter = DirectCast(aDevice.DeviceBlock.GetTag("2"), CParameter)
        Assert.Equal("Lower limit", aLow.Label)
        Assert.True(aDevice.OpenLanguage("deu"))
        Assert.Equal("Unterer Grenzwert", aLow.Label)
        Assert.Equal("Einstellungen", aDevice.GetGroup("10").Name)
    End Sub

    <Fact>
    Public Sub UnknownTextsAndLanguagesKeepTheText()
        Dim aDevice = SampleModel.OpenDevice("eng")
        ' A brace text with no entry in the text table is shown as written, and a language switch
        ' leaves it unchanged.
        Dim aUnknown As CProcessDepend = aDevice.Parser.JitParse("Name", "{TXT_NONE}")
        Assert.Equal("{TXT_NONE}", aUnknown.Value.ToString())
        Assert.True(aDevice.OpenLanguage("deu"))
        Assert.Equal("{TXT_NONE}", aUnknown.Value.ToString())
    End Sub
End Class
