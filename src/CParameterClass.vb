' Defines parameter classes that turn a process tag's raw value into display text and back.
' CParameterClass takes a C-style format string from its edit depend and can run a conversion
' function from its conversion depend. CParamListClass instead maps raw values to labels through a
' depend table whose value and label columns are named by the conversion depend's "value,label"
' string. CParamListDependClass picks that table by name from the edit depend each time it is
' used, taking it from a project dictionary or parsing it on demand. CParamPropDepend binds a
' property name to one fixed depend. List lookups return empty text, Nothing, -1 or the invalid
' depend until a table has been attached.
#Region " Imports "

Imports ICS.Libraries.ProcessModel
Imports ICS.Libraries.EventLog
Imports ICS.Libraries.Core
Imports System.Text.RegularExpressions
Imports MIDETRA.DTM.Model.PrivateFunctions
Imports IXRIRIO.CommonTools2

#End Region

#Region " CParameterClass "

''' <summary>
''' Base parameter class; its constructors register it with the edit and conversion depends, and its
''' Format and Parse overloads are the points that the list subclasses override.
''' </summary>
Public Class CParameterClass
    Inherits CProcessTagDepend
    Implements IPrivateFunctionArg
    Implements IViewPropertySource

#Region " Member Variables "

    ' Member variables
    Private m_strProperty As String = String.Empty
    ''' <summary>
    ''' Its string value is the format string used by Format and IsHex, its resolved function
    ''' decides IsControl, and Parameters forwards to it when it implements IControlingDepend.
    ''' </summary>
    Protected m_EditDepend As CProcessDepend = Nothing
    ''' <summary>
    ''' Resolved in DoIfConversionFunction; the list subclasses read its string value as
    ''' "valueColumn,labelColumn".
    ''' </summary>
    Protected m_ConvDepend As CProcessDepend = Nothing
    ''' <summary>
    ''' Created lazily by AddConditionDepend and summed in ResolveViewPropertySource after this
    ''' class's own ResolveViewProperties.
    ''' </summary>
    Protected m_ViewPropertyDepends As List(Of IViewPropertySource) = Nothing

#End Region

#Region " Construction / Destruction "

    ''' <summary>
    ''' Leaves the property name empty and both depends Nothing; Name and IsResolved tolerate that,
    ''' but the format members read m_EditDepend directly.
    ''' </summary>
    Protected Sub New(ByVal aParam As CParameter)
        MyBase.New(aParam)
    End Sub

    ''' <summary>
    ''' Registers only with the depends that are not Nothing; the copy constructor does not register
    ''' the cloned instance again.
    ''' </summary>
    Public Sub New(ByVal aParam As CParameter, ByVal astrProperty As String, ByVal aEdit As CProcessDepend, ByVal aConv As CProcessDepend)
        MyBase.New(aParam)

        ' Store parameters in member variables
        m_strProperty = astrProperty
        m_EditDepend = aEdit
        m_ConvDepend = aConv

        If Not m_EditDepend Is Nothing Then
            m_EditDepend.AddControledDepend(Me)
        End If
        If Not m_ConvDepend Is Nothing Then
            m_ConvDepend.AddControledDepend(Me)
        End If
    End Sub

    ' Copy constructor
    Protected Sub New(ByVal aDepend As CParameterClass, ByVal aProvider As ICloneProvider)
        ' Edit and conversion depends go through the same clone provider as the base state, so the
        ' copy is built from the provider's view of those objects.
        MyBase.New(aDepend, aProvider)

        m_strProperty = aDepend.m_strProperty
        m_EditDepend = CCloneDependProvider.SelfCloneOf(aProvider, aDepend.m_EditDepend)
        m_ConvDepend = CCloneDependProvider.SelfCloneOf(aProvider, aDepend.m_ConvDepend)

        ' A source without view property sources leaves the copy's list Nothing as well; otherwise
        ' each source is cloned and re-added, so duplicates are still filtered.
        If aDepend.m_ViewPropertyDepends Is Nothing Then Exit Sub
        For Each lviewProperty As IViewPropertySource In aDepend.m_ViewPropertyDepends
            AddConditionDepend(CCloneViewPropertySourceProvider.SelfCloneOf(aProvider, lviewProperty))
        Next lviewProperty
    End Sub

#End Region

#Region " Methods "
    ''' <summary>
    ''' Case-insensitive match for an optional "0x" prefix, then '%', anything, and a final 'x'. For
    ''' example "0x%04X" and "%08lx" match, "%d" does not, and "%x " fails unless it has been
    ''' trimmed, as Format does.
    ''' </summary>
    Protected Shared Function IsHexFormat(ByVal astrFormat As String) As Boolean
        Return Regex.IsMatch(astrFormat, "(?i:^(0x)?%.*x$)")
    End Function

    ''' <summary>
    ''' Chooses a path by value kind: empty values give ""; strings come back as they are when no
    ''' format is set, or go through the C-style formatter otherwise; NaN and infinity use ToString;
    ''' hex formats convert to Long; everything else converts to Double. For example 2.5 with format
    ''' "" returns 2.5 as text in the current culture.
    ''' </summary>
    Protected Shared Function Format(ByVal astrFormat As String, ByVal aValue As CProcessValue) As String
        Dim lstrResult As String = String.Empty

        ' Empty values are displayed as empty string!
        If aValue.IsEmpty Then Return String.Empty

        ' Trim format 
        astrFormat = astrFormat.Trim()
        ' The Try catches only exceptions. A conversion error returns "" directly and does not
        ' reach the ToString fallback in the Catch.
        Try
            If aValue.IsString Then
                ' String values must not be related to the data type
                lstrResult = aValue.ToString()

                ' If no format was given then return string as is 
                ' (Even the ROE string should be displayed in its original format,
                ' but to support numeric format we convert and back
                If (astrFormat = String.Empty) Then Exit Try

                ' Display string in "old style".
                ' This allows more standard formatting if string is numeric e.g. %e %f usw
                lstrResult = CAnsiCFormatter.formatString(astrFormat, New Object() {lstrResult})
                ' Removes the leading or trailing blanks that a width specifier such as %10s pads
                ' with, so the caller gets only the text.
                lstrResult = lstrResult.Trim()
            ElseIf CVariantValue.IsNaN(aValue) OrElse CVariantValue.IsInfinity(aValue) Then
                ' NaN and infinity skip the formatter, which only receives finite numbers.
                lstrResult = aValue.ToString()
            ElseIf IsHexFormat(astrFormat) Then
                Dim llValue As Long = 0
                ' Hex specifiers need an integral argument, so the value is converted to Long
                ' first; a failed conversion shows as empty text.
                If aValue.GetConvertValue(llValue) = CVariantValue.eConvertValue.Error Then Return String.Empty
                lstrResult = CAnsiCFormatter.formatString(astrFormat, New Object() {llValue})
                lstrResult = lstrResult.Trim()
            Else
                Dim ldValue As Double = 0
                If aValue.GetConvertValue(ldValue) = CVariantValue.eConvertValue.Error Then Return String.Empty
                ' With no format the Double's own ToString is used, so the text follows the
                ' current culture.
                If astrFormat = String.Empty Then
                    lstrResult = ldValue.ToString()
                Else
                    lstrResult = CAnsiCFormatter.formatString(astrFormat, New Object() {ldValue})
                    lstrResult = lstrResult.Trim()
                End If
            End If
        Catch aException As Exception
            ' Any exception, for example from the formatter rejecting the format, falls back to
            ' the value's plain text.
            lstrResult = aValue.ToString()
        End Try
        Return lstrResult
    End Function

    Protected ReadOnly Property IsHex() As Boolean
        Get
            ' Reads the edit depend's format untrimmed, so surrounding blanks make the regex fail
            ' here even where Format, which trims, would treat the format as hex.
            Return IsHexFormat(m_EditDepend.ValueIfString)
        End Get
    End Property

    ''' <summary>
    ''' The return value tells the caller what to use. If the resolved conversion depend is not a
    ''' function, that depend is returned and aConvValue stays empty. If the function cannot run for
    ''' String, Nothing is returned with an empty value. Otherwise the conversion runs in the
    ''' direction set by abRawToDisplay, its result is wrapped as a String-typed value, and Nothing
    ''' is returned.
    ''' </summary>
    Protected Function DoIfConversionFunction(ByVal aValue As CProcessValue, ByVal abRawToDisplay As Boolean, ByRef aConvValue As CProcessValue) As CProcessDepend
        aConvValue = CProcessValue.Empty

        Dim lConvDepend As CProcessDepend = m_ConvDepend.Resolve(Nothing)
        Dim lConvFunction As CFunctionDepend = CFunctionDepend.TryCast(lConvDepend)
        If lConvFunction Is Nothing Then Return lConvDepend
        Dim lAction As New CDependAction(lConvFunction, String.Empty, CCallContext.eAction.NoAction)
        If Not lAction.IsExecutable(TypeCode.String) Then Return Nothing

        Dim lConverted As Boolean = False
        aConvValue = New CProcessValue(lAction.ExecuteConversion(abRawToDisplay, aValue, lConverted), TypeCode.String)
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns how many view properties were accepted; the base class contributes none, and the
    ''' list class overrides this.
    ''' </summary>
    Protected Overridable Function ResolveViewProperties() As Integer
        Return 0
    End Function

#End Region

#Region " Properties "

    ''' <summary>
    ''' The tag shown in brackets at the start of Name; subclasses override it to tell the kinds
    ''' apart.
    ''' </summary>
    Protected Overridable ReadOnly Property ClassName() As String
        Get
            Return "PC"
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing instead of throwing when the depend is some other type.
    ''' </summary>
    Public Shared Function [TryCast](ByVal aDepend As CProcessDepend) As CParameterClass
        If TypeOf aDepend Is CParameterClass Then Return DirectCast(aDepend, CParameterClass)
        Return Nothing
    End Function

    Public ReadOnly Property EditDepend() As CProcessDepend
        Get
            Return m_EditDepend
        End Get
    End Property

    Public ReadOnly Property ConversionDepend() As CProcessDepend
        Get
            Return m_ConvDepend
        End Get
    End Property

    ''' <summary>
    ''' Contains uses the default equality, so the same source instance is stored only once.
    ''' </summary>
    Public Sub AddConditionDepend(ByVal aDepend As IViewPropertySource)
        If m_ViewPropertyDepends Is Nothing Then m_ViewPropertyDepends = New List(Of IViewPropertySource)
        If Not m_ViewPropertyDepends.Contains(aDepend) Then m_ViewPropertyDepends.Add(aDepend)
    End Sub

    ''' <summary>
    ''' Uses the edit depend's string as the format; aParameter is not used here, but the list
    ''' override needs its Range.
    ''' </summary>
    Public Overridable Function Format(ByVal aValue As CProcessValue, ByVal aParameter As CParameter) As String
        Return Format(m_EditDepend.ValueIfString, aValue)
    End Function

    ''' <summary>
    ''' Formats the tag's current value through the overridable two-argument Format, so a subclass
    ''' that overrides only that overload still takes effect here.
    ''' </summary>
    Public Overridable Function Format(ByVal aParameter As CParameter) As String
        Return Format(m_ProcessTag.Value, aParameter)
    End Function

    ''' <summary>
    ''' Converts the text to the parameter's data type; a conversion error gives CProcessValue.Empty
    ''' rather than a partial value.
    ''' </summary>
    Public Overridable Function Parse(ByVal astrValue As String, ByVal aParameter As CParameter) As CProcessValue
        Dim lValue As New CProcessValue(aParameter.DataType)
        If lValue.SetConvertValue(astrValue) = CVariantValue.eConvertValue.Error Then Return CProcessValue.Empty
        Return lValue
    End Function

    ''' <summary>
    ''' Same conversion as Parse, but a value that fails the parameter's CheckRange is also turned
    ''' into Empty.
    ''' </summary>
    Public Overridable Function ParseRangeChecked(ByVal astrValue As String, ByVal aParameter As CParameter) As CProcessValue
        Dim lValue As New CProcessValue(aParameter.DataType)
        If lValue.SetConvertValue(astrValue) = CVariantValue.eConvertValue.Error Then Return CProcessValue.Empty
        If Not aParameter.CheckRange(lValue) Then Return CProcessValue.Empty
        Return lValue
    End Function

    ''' <summary>
    ''' The base class has no value list, so it reports False and leaves both arrays untouched.
    ''' </summary>
    Public Overridable Function GetRawDispValues(ByVal aRange As CProcessRange, ByRef aRawValues() As CProcessValue, ByRef aDisplayValues() As String) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' True only when the edit depend resolves to a function depend whose IsControl is set; a plain
    ''' value depend gives False.
    ''' </summary>
    Public Overridable ReadOnly Property IsControl() As Boolean
        Get
            Dim lControlDepend As CProcessDepend = m_EditDepend.Resolve(Nothing)
            Dim lControlFunction As CFunctionDepend = CFunctionDepend.TryCast(lControlDepend)
            If lControlFunction Is Nothing Then Return False
            Return lControlFunction.IsControl
        End Get
    End Property

    Public Overridable ReadOnly Property ValueIconIndex() As Integer
        Get
            ' -1 means no icon
            Return -1
        End Get
    End Property

    ''' <summary>
    ''' Builds a diagnostic name from the class tag, tag name, property and the names of both
    ''' depends. For example tag "T1", property "Min", edit depend "E" and no conversion depend give
    ''' "[PC]T1.Min(E:)".
    ''' </summary>
    Public Overrides ReadOnly Property Name() As String
        Get
            Dim lstrEdit As String = String.Empty
            Dim lstrConv As String = String.Empty

            If Not m_EditDepend Is Nothing Then lstrEdit = m_EditDepend.Name
            If Not m_ConvDepend Is Nothing Then lstrConv = m_ConvDepend.Name

            Return String.Format("[{0}]{1}.{2}({3}:{4})", ClassName, m_ProcessTag.Name, m_strProperty, lstrEdit, lstrConv)
        End Get
    End Property

    ''' <summary>
    ''' A depend that is Nothing counts as resolved; any depend that is present must itself be
    ''' resolved, as must the base tag.
    ''' </summary>
    Public Overrides ReadOnly Property IsResolved() As Boolean
        Get
            If Not MyBase.IsResolved Then Return False
            If Not m_EditDepend Is Nothing AndAlso Not m_EditDepend.IsResolved Then Return False
            If Not m_ConvDepend Is Nothing AndAlso Not m_ConvDepend.IsResolved Then Return False
            Return True
        End Get
    End Property

#End Region

#Region " Interface ICloneable "

    ''' <summary>
    ''' Each subclass overrides this to call its own copy constructor, so a clone keeps its runtime
    ''' type.
    ''' </summary>
    Public Overrides Function SelfClone(ByVal aProvider As ICloneProvider) As ICloneSource
        Return New CParameterClass(Me, aProvider)
    End Function

#End Region

#Region " Interface IPrivateFunctionArg "

    ''' <summary>
    ''' Builds a new argument from the current GetValue result on every access rather than caching
    ''' one.
    ''' </summary>
    Public ReadOnly Property FuncArgument() As IFunctionArgumentEx Implements IPrivateFunctionArg.FuncArgument
        Get
            Dim lValue As CProcessValue = GetValue()
            Return New CValueArgument(lValue)
        End Get
    End Property

    Public ReadOnly Property Dependences() As CProcessDependTable Implements IPrivateFunctionArg.Dependences
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing when the edit depend does not implement IControlingDepend.
    ''' </summary>
    Public ReadOnly Property Parameters() As CParameter() Implements IControlingDepend.Parameters
        Get
            If Not TypeOf m_EditDepend Is IControlingDepend Then Return Nothing
            Dim lControlingDepend As IControlingDepend = DirectCast(m_EditDepend, IControlingDepend)
            Return lControlingDepend.Parameters
        End Get
    End Property

#End Region

#Region " Interface IViewPropertySource "

    ''' <summary>
    ''' Total accepted count: this class's own ResolveViewProperties plus each registered source's
    ''' Resolve. For example an own count of 2 and sources returning 1 and 0 give 3.
    ''' </summary>
    Private Function ResolveViewPropertySource() As Integer Implements IViewPropertySource.Resolve
        Dim lAccepted As Integer = ResolveViewProperties()
        If m_ViewPropertyDepends Is Nothing Then Return lAccepted
        For Each lProperty As IViewPropertySource In m_ViewPropertyDepends
            lAccepted += lProperty.Resolve()
        Next lProperty
        Return lAccepted
    End Function

#End Region

End Class

#End Region

#Region " CParamListClass "

''' <summary>
''' Presents a parameter as a choice list: each table row pairs a raw value cell with a label cell,
''' and Format, Parse and GetRawDispValues translate between them.
''' </summary>
Public Class CParamListClass
    Inherits CParameterClass

#Region " Member Variables "

    ''' <summary>
    ''' Set only by the protected constructor; without it JitParse returns Nothing.
    ''' </summary>
    Protected m_ParseProvider As IDependParseProvider = Nothing
    ''' <summary>
    ''' Set by AttachTable; while it is Nothing every lookup returns empty, Nothing, -1 or the
    ''' invalid depend.
    ''' </summary>
    Protected m_DependTable As CZenvitecDependTable = Nothing
    ''' <summary>
    ''' Column indexes are stored as GetColIndex returns them, so -1 stays here after a failed
    ''' lookup.
    ''' </summary>
    Protected m_ValueCol As Integer = 0
    Protected m_LabelCol As Integer = 0

#End Region

#Region " Construction / Destruction "

    ''' <summary>
    ''' No parse provider is passed here, so tables can only come from Attach.
    ''' </summary>
    Public Sub New(ByVal aParam As CParameter, ByVal astrProperty As String, ByVal aEdit As CProcessDepend, ByVal aConv As CProcessDepend)
        MyBase.New(aParam, astrProperty, aEdit, aConv)
    End Sub

    Protected Sub New(ByVal aParam As CParameter, ByVal astrProperty As String, ByVal aEdit As CProcessDepend, ByVal aConv As CProcessDepend, ByVal aParser As IDependParseProvider)
        MyBase.New(aParam, astrProperty, aEdit, aConv)

        ' Attach the parse provider classes according to the defined param type
        m_ParseProvider = aParser
    End Sub

    ' Copy constructor
    Protected Sub New(ByVal aDepend As CParamListClass, ByVal aProvider As ICloneProvider)
        MyBase.New(aDepend, aProvider)

        ' The provider's clone results are cast back to the concrete interface and table types the
        ' fields hold.
        m_ParseProvider = DirectCast(CCloneProxy.SelfCloneOf(aProvider, aDepend.m_ParseProvider), IDependParseProvider)
        m_DependTable = DirectCast(CCloneDependTableProvider.SelfCloneOf(aProvider, aDepend.m_DependTable), CZenvitecDependTable)
        m_ValueCol = aDepend.m_ValueCol
        m_LabelCol = aDepend.m_LabelCol
    End Sub

#End Region

#Region " Methods "

    ''' <summary>
    ''' Stores the table and both indexes even when a column is missing, traces each missing column
    ''' separately, and returns False if either index is -1.
    ''' </summary>
    Protected Function AttachTable(ByVal aDependTable As CZenvitecDependTable, ByVal astrValueCol As String, ByVal astrLabelCol As String) As Boolean
        ' Store the dependency table
        m_DependTable = aDependTable
        ' Resolve column indexes
        m_ValueCol = aDependTable.GetColIndex(astrValueCol)
        m_LabelCol = aDependTable.GetColIndex(astrLabelCol)

        ' TraceLog if error
        If m_ValueCol = -1 Then CTraceLog.TraceError("Column {0} not defined in table {1}", astrValueCol, aDependTable.Name)
        If m_LabelCol = -1 Then CTraceLog.TraceError("Column {0} not defined in table {1}", astrLabelCol, aDependTable.Name)
        If m_ValueCol = -1 OrElse m_LabelCol = -1 Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Creates a parser from the provider and parses the named table; Completed runs in Finally, so
    ''' the provider is handed the parser back even when ParseTable throws, and the exception still
    ''' propagates.
    ''' </summary>
    Protected Function JitParse(ByVal astrTableName As String) As CZenvitecDependTable
        ' Handle a jit depend connected to another parameter class
        If m_ParseProvider Is Nothing Then Return Nothing

        ' Is there a defined parse provider
        Dim lParser As CZenvitecDependParser = m_ParseProvider.Create()
        If lParser Is Nothing Then Return Nothing

        ' Try to parse depend table
        Try
            Return lParser.ParseTable(astrTableName, String.Empty, True)
        Finally
            ' This resets the parameter provider to a consistent state
            m_ParseProvider.Completed(lParser)
        End Try
    End Function

    ''' <summary>
    ''' Fills the caller's arrays in row order with rows whose value cell passes aRange.IsBetween,
    ''' returning the count; the arrays must hold RowCount entries. For example, with row values 1,
    ''' 5 and 9 and a range that accepts only 1 and 5, it stores 1 and 5 with their label depends
    ''' and returns 2.
    ''' </summary>
    Protected Overridable Function GetSelectTable(ByVal aRange As CProcessRange, ByRef aRawValues() As CProcessValue, ByRef aDisplayValues() As CProcessDepend) As Integer
        If m_DependTable Is Nothing Then Return 0
        Dim liTarget As Integer = 0
        Dim lValue As CProcessValue
        Dim lDepend As CProcessDepend
        For liRow As Integer = 0 To m_DependTable.RowCount - 1
            lDepend = m_DependTable.GetDepend(liRow, m_ValueCol)
            lValue = lDepend.Value
            If (aRange.IsBetween(lValue)) Then
                aRawValues(liTarget) = lValue
                aDisplayValues(liTarget) = m_DependTable.GetDepend(liRow, m_LabelCol)
                liTarget += 1
            End If
        Next liRow
        ' Return number of found entries
        Return liTarget
    End Function

    ''' <summary>
    ''' Returns column name to invariant-culture text for the first row whose value column matches
    ''' aValue; cells that are Nothing are left out, and no table or no match gives Nothing.
    ''' </summary>
    Public Overridable Function GetSelectedRow(ByVal aValue As CProcessValue) As Hashtable
        If m_DependTable Is Nothing Then Return Nothing
        Dim lRow As Integer = m_DependTable.FindValue(m_ValueCol, aValue)
        If lRow < 0 Then Return Nothing
        Dim lTable As New Hashtable
        For liCol As Integer = 0 To m_DependTable.ColCount - 1
            Dim lDepend As CProcessDepend = m_DependTable.GetDepend(lRow, liCol)
            If Not lDepend Is Nothing Then
                lTable(m_DependTable.GetColName(liCol)) = lDepend.Value.ToString(Globalization.CultureInfo.InvariantCulture)
            End If
        Next liCol
        Return lTable
    End Function

#End Region

#Region " Properties "

    ''' <summary>
    ''' Resolves view properties first for view-property tables, then returns the table depend for
    ''' the current tag value in the value and label columns.
    ''' </summary>
    Protected Overrides Function GetDepend(ByVal aPrecDepend As CProcessDepend) As CProcessDepend
        ' Resolve table with a reference counting on the number of connection
        If m_DependTable Is Nothing Then Return CInvalidDepend.Exemplar
        If m_DependTable.IsViewProperty Then
            ResolveViewProperties()
        End If
        Return m_DependTable.GetDepend(m_ProcessTag.Value, m_ValueCol, m_LabelCol)
    End Function

    Protected Overrides ReadOnly Property ClassName() As String
        Get
            Return "PARAMLIST"
        End Get
    End Property

    ''' <summary>
    ''' Nonzero only for an attached view-property table, keyed by the current tag value in the
    ''' value column.
    ''' </summary>
    Protected Overrides Function ResolveViewProperties() As Integer
        If m_DependTable Is Nothing OrElse Not m_DependTable.IsViewProperty Then Return 0
        Return m_DependTable.ResolveViewProperties(m_ProcessTag.Value, m_ValueCol)
    End Function

    ''' <summary>
    ''' Shadows rather than overrides the base TryCast, so the type a caller gets depends on which
    ''' class name the call uses.
    ''' </summary>
    Public Shared Shadows Function [TryCast](ByVal aDepend As CProcessDepend) As CParamListClass
        If TypeOf aDepend Is CParamListClass Then Return DirectCast(aDepend, CParamListClass)
        Return Nothing
    End Function

    ''' <summary>
    ''' Ignores the format string and returns the label whose raw value has the same text as aValue,
    ''' for example "On" for 1 when the rows are 0/Off and 1/On; no list or no match gives "".
    ''' </summary>
    Public Overrides Function Format(ByVal aValue As CProcessValue, ByVal aParameter As CParameter) As String
        Dim lValueList() As CProcessValue = Nothing
        Dim lTextList() As String = Nothing
        If Not GetRawDispValues(aParameter.Range, lValueList, lTextList) Then Return String.Empty
        Dim lMatchValue As String = aValue.ToString()
        For liSelect As Integer = 0 To lValueList.Length - 1
            If lValueList(liSelect).ToString = lMatchValue Then Return lTextList(liSelect)
        Next liSelect
        Return String.Empty
    End Function

    ''' <summary>
    ''' Uses this depend's own Value as text, not the tag value routed through Format(aValue,
    ''' aParameter).
    ''' </summary>
    Public Overrides Function Format(ByVal aParameter As CParameter) As String
        ' Return display value in table
        Return Value.ToString()
    End Function

    ''' <summary>
    ''' Needs an exact, case-sensitive match of a label. For example "On" becomes raw value 1
    ''' converted to the parameter's data type, while "on" or an unknown text gives Empty.
    ''' </summary>
    Public Overrides Function Parse(ByVal astrValue As String, ByVal aParameter As CParameter) As CProcessValue
        Dim lValueList() As CProcessValue = Nothing
        Dim lTextList() As String = Nothing
        If Not GetRawDispValues(aParameter.Range, lValueList, lTextList) Then Return CProcessValue.Empty
        For liSelect As Integer = 0 To lValueList.Length - 1
            If astrValue = lTextList(liSelect) Then
                Dim lValue As New CProcessValue(aParameter.DataType)
                lValue.SetConvertValue(lValueList(liSelect))
                Return lValue
            End If
        Next liSelect
        Return CProcessValue.Empty
    End Function

    ''' <summary>
    ''' Builds scratch arrays of RowCount entries, lets GetSelectTable filter them, then copies only
    ''' the matching count out and turns each label depend into text. With no rows in range it
    ''' returns False and leaves the outputs untouched.
    ''' </summary>
    Public Overrides Function GetRawDispValues(ByVal aRange As CProcessRange, ByRef aRawValues() As CProcessValue, ByRef aDisplayValues() As String) As Boolean
        If m_DependTable Is Nothing Then Return False
        Dim lValueList(m_DependTable.RowCount - 1) As CProcessValue
        Dim lDependList(m_DependTable.RowCount - 1) As CProcessDepend
        Dim liSelect As Integer = GetSelectTable(aRange, lValueList, lDependList)
        If liSelect <= 0 Then Return False
        ReDim aRawValues(liSelect - 1)
        ReDim aDisplayValues(liSelect - 1)
        For liIndex As Integer = 0 To liSelect - 1
            aRawValues(liIndex) = lValueList(liIndex)
            aDisplayValues(liIndex) = lDependList(liIndex).Value.ToString()
        Next liIndex
        Return True
    End Function

    ''' <summary>
    ''' Looks up the ICON column for the row matching the current tag value; no table, no ICON
    ''' column, or a cell that resolves to the invalid exemplar each give -1.
    ''' </summary>
    Public Overrides ReadOnly Property ValueIconIndex() As Integer
        Get
            If m_DependTable Is Nothing Then Return -1
            Dim liCol As Integer = m_DependTable.GetColIndex("ICON")
            If liCol < 0 Then Return -1
            Dim lIconDepend As CProcessDepend = m_DependTable.GetDepend(m_ProcessTag.Value, m_ValueCol, liCol)
            lIconDepend = lIconDepend.Resolve(Nothing)
            If lIconDepend Is CInvalidDepend.Exemplar Then Return -1
            Dim liIconIndex As Integer = -1
            lIconDepend.Value.GetConvertValue(liIconIndex)
            Return liIconIndex
        End Get
    End Property

    ''' <summary>
    ''' The conversion string must split into exactly two names, for example "VAL,TEXT". "VAL" or
    ''' "A,B,C" return False without attaching anything, and the names are not trimmed, so "VAL,
    ''' TEXT" looks for " TEXT".
    ''' </summary>
    Public Overridable Function Attach(ByVal aDependTable As CZenvitecDependTable) As Boolean
        Dim lstrConv() As String = m_ConvDepend.ValueIfString.Split(","c)
        If lstrConv.Length <> 2 Then Return False
        Return AttachTable(aDependTable, lstrConv(0), lstrConv(1))
    End Function
#End Region

#Region " Interface ICloneable "

    Public Overrides Function SelfClone(ByVal aProvider As ICloneProvider) As ICloneSource
        Return New CParamListClass(Me, aProvider)
    End Function

#End Region

End Class

#End Region

#Region " CParamListDependClass "

''' <summary>
''' A list whose table name is read from the edit depend on each access, so changing that value
''' switches tables without building a new instance.
''' </summary>
Public Class CParamListDependClass
    Inherits CParamListClass

#Region " Member Variables "

    ' Depend tables defined from the project
    Private m_DependTables As Dictionary(Of String, CZenvitecDependTable) = Nothing

#End Region

#Region " Construction / Destruction "

    ''' <summary>
    ''' aLabelTables holds the project's predefined tables keyed by name; names not found there are
    ''' parsed through aParser.
    ''' </summary>
    Public Sub New(ByVal aParam As CParameter, ByVal astrProperty As String, ByVal aEdit As CProcessDepend, ByVal aConv As CProcessDepend, ByVal aLabelTables As Dictionary(Of String, CZenvitecDependTable), ByVal aParser As IDependParseProvider)
        MyBase.New(aParam, astrProperty, aEdit, aConv, aParser)

        ' Store dependency resolved through the parser classes
        m_DependTables = aLabelTables
    End Sub

    ' Copy constructor
    Protected Sub New(ByVal aDepend As CParamListDependClass, ByVal aProvider As ICloneProvider)
        MyBase.New(aDepend, aProvider)

        ' The dictionary of tables goes through the generic tables clone provider, so the copy
        ' keeps the same set of table names.
        m_DependTables = CCloneDependTablesProvider(Of CZenvitecDependTable).SelfCloneOf(aProvider, aDepend.m_DependTables)
    End Sub

#End Region

#Region " Methods "
    ''' <summary>
    ''' Runs before every table access. It keeps the attached table when its name matches, takes a
    ''' new name from the dictionary or else from JitParse, and re-attaches when only the column
    ''' names differ. For example a table attached as VAL,TEXT whose conversion string becomes
    ''' "VAL,LABEL" is reindexed in place.
    ''' </summary>
    Private Function ResolveDependTable() As Boolean
        ' Use defined table otherwise parse
        Dim lstrTable As String = m_EditDepend.ValueIfString
        If lstrTable = String.Empty Then Return False

        Dim lstrConv() As String = m_ConvDepend.ValueIfString.Split(","c)
        ' Checked before any table lookup, so a malformed column pair never attaches a table.
        If lstrConv.Length <> 2 Then Return False

        ' Find depend table with unique depend name 
        Dim lbJitParse As Boolean = m_DependTable Is Nothing OrElse m_DependTable.Name <> lstrTable
        Dim lDependTable As CZenvitecDependTable = m_DependTable
        If lbJitParse Then
            ' New dependency table
            If m_DependTables.ContainsKey(lstrTable) Then
                lDependTable = m_DependTables.Item(lstrTable)
            Else
                lDependTable = JitParse(lstrTable)
            End If
        ElseIf m_DependTable.GetColName(m_ValueCol) <> lstrConv(0) OrElse m_DependTable.GetColName(m_LabelCol) <> lstrConv(1) Then
            ' Here the flag only means "attach again"; the current table is kept and just
            ' reindexed.
            lbJitParse = True
        End If

        ' Covers both a name missing from the dictionary that JitParse could not produce and a
        ' provider that returned no parser.
        If lDependTable Is Nothing Then Return False
        If lbJitParse Then AttachTable(lDependTable, lstrConv(0), lstrConv(1))
        Return True
    End Function

    ''' <summary>
    ''' The table is chosen before the base lookup, so the base always reads the table named by the
    ''' current edit value.
    ''' </summary>
    Protected Overloads Overrides Function GetDepend(ByVal aPrecDepend As CProcessDepend) As CProcessDepend
        ' Resolve table with a reference counting on the number of connection
        If Not ResolveDependTable() Then Return CInvalidDepend.Exemplar
        Return MyBase.GetDepend(aPrecDepend)
    End Function

    ''' <summary>
    ''' Resolving the table first lets the base test IsViewProperty on the table currently named by
    ''' the edit value.
    ''' </summary>
    Protected Overloads Overrides Function ResolveViewProperties() As Integer
        If Not ResolveDependTable() Then Return 0
        Return MyBase.ResolveViewProperties()
    End Function

    ' Parser has already complete dependency table
    Public Overloads Overrides Function Attach(ByVal aDependTable As CZenvitecDependTable) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Returns False, leaving the lists untouched, when no table could be resolved for the current
    ''' edit value.
    ''' </summary>
    Public Overrides Function GetRawDispValues(ByVal aRange As CProcessRange, ByRef aValueList() As CProcessValue, ByRef aLabelList() As String) As Boolean
        If Not ResolveDependTable() Then Return False
        Return MyBase.GetRawDispValues(aRange, aValueList, aLabelList)
    End Function

    ''' <summary>
    ''' Resolving the table first lets the base read the ICON column from the table currently named,
    ''' and gives -1 when none resolves.
    ''' </summary>
    Public Overrides ReadOnly Property ValueIconIndex() As Integer
        Get
            If Not ResolveDependTable() Then Return -1
            Return MyBase.ValueIconIndex
        End Get
    End Property
#End Region

#Region " Interface ICloneable "

    Public Overrides Function SelfClone(ByVal aProvider As ICloneProvider) As ICloneSource
        Return New CParamListDependClass(Me, aProvider)
    End Function

#End Region

End Class
#End Region

#Region " CParamPropDepend "
''' <summary>
''' Exposes one fixed depend under a property name of a parameter's tag; GetDepend hands back that
''' depend, or the invalid exemplar when none was given.
''' </summary>
Public Class CParamPropDepend
    Inherits CProcessTagDepend

#Region " Member variables "

    Private m_strProperty As String = String.Empty
    Private m_Depend As CProcessDepend = Nothing

#End Region

#Region " Construction / Destruction "

    Public Sub New(ByVal astrProperty As String, ByVal aParam As CParameter, ByVal aDepend As CProcessDepend)
        MyBase.New(aParam)

        ' Store dependency
        m_strProperty = astrProperty
        m_Depend = aDepend
    End Sub

    ' Copy constructor
    Protected Sub New(ByVal aDepend As CParamPropDepend, ByVal aProvider As ICloneProvider)
        MyBase.New(aDepend, aProvider)

        m_strProperty = aDepend.m_strProperty
        m_Depend = CCloneDependProvider.SelfCloneOf(aProvider, aDepend.m_Depend)
    End Sub

#End Region

#Region " Properties "

    ''' <summary>
    ''' Ignores aPrecDepend; the result depends only on the depend supplied at construction.
    ''' </summary>
    Protected Overrides Function GetDepend(ByVal aPrecDepend As CProcessDepend) As CProcessDepend
        If m_Depend Is Nothing Then Return CInvalidDepend.Exemplar
        Return m_Depend
    End Function

    ''' <summary>
    ''' For example tag "T1" and property "Unit" give "[Property]T1.Unit".
    ''' </summary>
    Public Overrides ReadOnly Property Name() As String
        Get
            Return String.Format("[Property]{0}.{1}", m_ProcessTag.Name, m_strProperty)
        End Get
    End Property
#End Region

#Region " Interface ICloneable "

    ''' <summary>
    ''' Copies the property name and clones the held depend through the same provider.
    ''' </summary>
    Public Overrides Function SelfClone(ByVal aProvider As ICloneProvider) As ICloneSource
        Return New CParamPropDepend(Me, aProvider)
    End Function

#End Region
End Class

#End Region
