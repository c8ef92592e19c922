' Turns relation strings from model tables into CProcessDepend objects for blocks, parameters,
' groups and other tables. Each relation is routed through a static dispatch table of prefix or
' name keys to a Create* delegate, and that delegate calls the matching instance Parse* method.
' Results are cached in m_Dependences under keys built from the current block name and the calling
' parameter, so repeated relations resolve to one object. Parsing reads mutable context in
' m_Block, m_Parameter and m_ParamTable; the public entry points (ParseBlock, ParseGroups,
' ParseTable, JitParse and others) set this context up and clear it around their work. Create must
' be called first so that the group list, block list and device block key are available.
Imports ICS.Libraries.Core
Imports ICS.Libraries.EventLog
Imports ICS.Libraries.VirtDatabase
Imports ICS.Libraries.ProcessModel
Imports ICS.Libraries.MathParser
Imports System.Collections.Generic
Imports ICS.Libraries.CAnsiCFormatter

Public Class CZenvitecDependParser : Implements IJitDependCreator

#Region " Types "

    ''' <summary>
    ''' Prefix markers recognised at the start of relation strings. GetCreator matches the basic
    ''' table by ordinal StartsWith in array order. The longer markers that share a leading
    ''' character ("&amp;T", "&amp;C" and "&amp;VER." with "&amp;"; "=&amp;M" with "=") only win
    ''' because the static constructor lists them before the shorter one.
    ''' </summary>
    Protected Const PARAMREF As String = "&"
    Protected Const FUNCREF As String = "="
    Protected Const TREEREF As String = "&T"
    Protected Const CONDITIONREF As String = "&C"
    Protected Const MATHFUNCREF As String = "=&M"
    Protected Const VERREF As String = "&VER."
    Protected Const STRUCT As String = "STRUCT_"
    ''' <summary>
    ''' Placeholder replaced by "&amp;" plus the name of the context's initial parameter.
    ''' GetUniqueKey replaces it anywhere in a cache key; SubstRelation replaces it in the relation
    ''' itself only when the relation starts with it.
    ''' </summary>
    Protected Const CALLER As String = "&CALLER"

    ''' <summary>
    ''' Keys of m_gSubstParamRefs: SubstRelation rewrites a relation exactly equal to one of these
    ''' into another relation before dispatch.
    ''' </summary>
    Public Const ALL_PARAMETERS As String = "&ALL_PARAMETERS"
    Public Const D_PARAMETERS As String = "&D_PARAMETERS"

    ''' <summary>
    ''' Names of the four dispatch tables. FindMapTable compares them with TTable.m_strType, so
    ''' AddCreators must be given one of these exact strings.
    ''' </summary>
    Protected Const BASIC As String = "Basic"
    Protected Const [PROPERTY] As String = "Property"
    Protected Const [CLASS] As String = "Class"
    Protected Const [VARIANT] As String = "Variant"

    Private Shared ReadOnly RANGEREF As Char() = {PARAMREF.Chars(0)}

    Protected Const CCONTROL As String = "CONTROL"

    ''' <summary>
    ''' Key that the view-property overload of ParseProperty looks up in the variant table to reach
    ''' CreateViewProperty.
    ''' </summary>
    Protected Const VIEWPROPERTY As String = "VIEWPROPERTY"

    Protected Shared ReadOnly CFUNCFLAGS As Char() = {"["c, "]"c, ","c}

    ''' <summary>
    ''' Fallback pair of column names that ParseListClass uses when a conversion value does not
    ''' split into exactly two comma-separated columns.
    ''' </summary>
    Private Const PLDFLTCONVERSION As String = "Value,Name"

    ''' <summary>
    ''' Common signature of every creator: the parser instance, the split arguments, the parameter
    ''' being parsed, the property (column) name, and already-built depends that only the
    ''' variant-table creators read. Creators report bad input by returning CInvalidDepend.Exemplar
    ''' rather than throwing.
    ''' </summary>
    Public Delegate Function CreatorDelegate(ByVal aParser As CZenvitecDependParser, ByVal astrArgs As String(), ByVal aParam As CParameter, ByVal astrProperty As String, ByVal aDependences As CProcessDepend()) As CProcessDepend

    ''' <summary>
    ''' Match rule of a table: the first argument is the key under test, the second is the table
    ''' entry's key.
    ''' </summary>
    Private Delegate Function CompareDelegate(ByVal strKey1 As String, ByVal strKey2 As String) As Boolean

    ''' <summary>
    ''' One dispatch entry. Because it is a structure, AddCreators changes a creator by assigning
    ''' through the array element, which updates the stored copy in place.
    ''' </summary>
    Protected Structure TItem
        Public strKey As String
        Public pCreator As CreatorDelegate

        Public Sub New(ByVal astrKey As String, ByVal pCreator As CreatorDelegate)
            strKey = astrKey
            Me.pCreator = pCreator
        End Sub
    End Structure

    ''' <summary>
    ''' A dispatch table made of ordered items, the match rule, and the creator that GetCreator
    ''' returns when no item matches.
    ''' </summary>
    Private Class TTable
        Public m_strType As String
        Public m_Items As TItem()
        Public m_pCreateDefault As CreatorDelegate
        Public m_pCompare As CompareDelegate

        Public Sub New(ByVal astrType As String, _
            ByVal items As TItem(), _
            ByVal pDefault As CreatorDelegate, _
            ByVal pCompare As CompareDelegate)

            m_strType = astrType
            m_Items = items
            m_pCreateDefault = pDefault
            m_pCompare = pCompare
        End Sub
    End Class

#End Region

#Region " Members "

    ''' <summary>
    ''' Returned by GetCreator when the table lookup throws, so callers always receive a callable
    ''' delegate.
    ''' </summary>
    Private Shared m_gCreateInvalid As CreatorDelegate

    Private Shared m_gBasicTable As TTable
    Private Shared m_gPropTable As TTable
    Private Shared m_gClassTable As TTable
    Private Shared m_gVariantTable As TTable

    ''' <summary>
    ''' Searched by type name in FindMapTable, which is how AddCreators reaches a table.
    ''' </summary>
    Private Shared m_gMapTables As TTable()

    ' Rel-key, substituted rel-key
    Private Shared m_gSubstParamRefs As Hashtable

    ''' <summary>
    ''' Error and warning sink and parse stack. It tracks sub-parses, the relation stack used for
    ''' cycle detection, the source stack, and the initial parameter that &amp;CALLER refers to.
    ''' </summary>
    Private m_Context As CParserContext

    Private m_ModelDatabase As CZenvitecModelDatabase
    ''' <summary>
    ''' Parameter table of the current block. It is reopened through OpenContextFreeParamTable
    ''' whenever the block context changes. ParseParamClass, ParseParamListClass, ParseParamProp and
    ''' ParseRange read it and return invalid when it is not open.
    ''' </summary>
    Private m_ParamTable As CZenvitecContextFreeParamTable

    Private m_Groups As CProcessGroupList
    Private m_Blocks As CProcessBlockList
    ''' <summary>
    ''' Key of the device block. GetDeviceBlock uses it when an entry point has no block context; it
    ''' is assigned in Create.
    ''' </summary>
    Private m_DevBlockName As CProcessKey

    ' Parser context
    Private m_Group As CGroup
    ''' <summary>
    ''' Current block context. The instance GetUniqueKey reads m_Block.Name, so every caching Parse*
    ''' method needs an entry point to have set it.
    ''' </summary>
    Private m_Block As CBlock
    ''' <summary>
    ''' Current parameter. ParseProperty passes it to creators and tests it before range detection.
    ''' ParseParamRef switches it temporarily to the referenced parameter.
    ''' </summary>
    Private m_Parameter As CParameter

    ''' <summary>
    ''' Cache of every created depend, keyed by GetUniqueKey strings or table names, so repeated or
    ''' shared relations resolve to the same object.
    ''' </summary>
    Private m_Dependences As New CParserCollection
    Private m_GlobalData As IMirrorGlobalData

    ''' <summary>
    ''' Created on the first math relation and then shared by every later CMathDepend parse of this
    ''' parser.
    ''' </summary>
    Private m_MathParser As CMathParser
    Private m_ParseProvider As IDependParseProvider

    Private m_JitParseRefs As String() = New String() {}

#End Region

#Region " Construction "

    ''' <summary>
    ''' Base constructor for derived parsers. It only sets up the dependency cache and the parser
    ''' context with its event log.
    ''' </summary>
    Protected Sub New(ByVal aEventLog As IEventLog)
        m_Dependences = New CParserCollection()
        m_Context = New CParserContext(aEventLog)
    End Sub

    Public Sub New(ByVal aModelDatabase As CZenvitecModelDatabase, _
        ByVal aEventLog As IEventLog)
        Me.New(aEventLog)

        m_ModelDatabase = aModelDatabase
    End Sub

    ''' <summary>
    ''' The parse provider is handed on to list-class and JIT depends built by this parser.
    ''' </summary>
    Public Sub New(ByVal aModelDatabase As CZenvitecModelDatabase, _
        ByVal aParseProvider As IDependParseProvider, _
        ByVal aEventLog As IEventLog)
        Me.New(aEventLog)

        m_ModelDatabase = aModelDatabase
        m_ParseProvider = aParseProvider
    End Sub

#End Region

#Region " Functions "

    ''' <summary>
    ''' Match rule of the property, class and variant tables: exact, case-sensitive key equality.
    ''' </summary>
    Private Shared Function CompareEqual(ByVal astrKey1 As String, ByVal astrKey2 As String) As Boolean
        Return (astrKey1 = astrKey2)
    End Function

    ''' <summary>
    ''' Match rule of the basic table: the relation only has to begin with the key, compared
    ''' ordinally.
    ''' </summary>
    Private Shared Function CompareStartsWith(ByVal astrKey1 As String, _
        ByVal astrKey2 As String) As Boolean

        Return astrKey1.StartsWith(astrKey2, StringComparison.Ordinal)
    End Function

    ''' <summary>
    ''' Linear search by type name; returns -1 when no table has that name.
    ''' </summary>
    Private Shared Function FindMapTable(ByVal astrType As String) As Integer
        For i As Integer = 0 To m_gMapTables.Length - 1
            If m_gMapTables(i).m_strType = astrType Then
                Return i
            End If
        Next

        Return -1
    End Function

    ''' <summary>
    ''' Every failing creator returns this one exemplar instance, and callers detect failure by
    ''' reference with Is.
    ''' </summary>
    Private Shared Function CreateInvalid(ByVal aParser As CZenvitecDependParser, _
        ByVal astrArgs() As String, ByVal aParam As CParameter, ByVal astrProperty As String, _
        ByVal aDependences As CProcessDepend()) As CProcessDepend

        Return CInvalidDepend.Exemplar
    End Function

    ''' <summary>
    ''' Builds a constant from exactly one argument. Trim removes every leading and trailing double
    ''' quote, so a value written as "abc" with quotes becomes abc, and repeated quotes at either
    ''' end are all removed.
    ''' </summary>
    Private Shared Function CreateConstant(ByVal aParser As CZenvitecDependParser, _
        ByVal astrArgs() As String, ByVal aParam As CParameter, ByVal astrProperty As String, _
        ByVal aDependences As CProcessDepend()) As CProcessDepend

        If (astrArgs.Length <> 1) Then
            Return CInvalidDepend.Exemplar
        End If

        Dim strValue As String = astrArgs(0).Trim(""""c)
        Return New CConstValueDepend(strValue)
    End Function

    ''' <summary>
    ''' Cuts the JITDEPEND prefix off the argument and hands the rest to the interface
    ''' implementation. The depend is named after the calling parameter, or gets an empty name when
    ''' there is none.
    ''' </summary>
    Private Shared Function CreateJitDepend(ByVal aParser As CZenvitecDependParser, _
        ByVal astrArgs() As String, ByVal aParam As CParameter, ByVal astrProperty As String, _
        ByVal aDepends As CProcessDepend()) As CProcessDepend

        If (astrArgs.Length <> 1) OrElse (astrArgs(0) = String.Empty) Then Return CInvalidDepend.Exemplar

        Dim strName As String = String.Empty
        If (Not aParam Is Nothing) Then
            strName = aParam.Name
        End If
        Return aParser.CreateJitDepend(strName, astrProperty, astrArgs(0).Substring(JITDEPEND.Length))
    End Function

    Private Shared Function CreateLanguageRef(ByVal aParser As CZenvitecDependParser, _
        ByVal astrArgs() As String, ByVal aParam As CParameter, ByVal astrProperty As String, _
        ByVal aDepends As CProcessDepend()) As CProcessDepend

        If (astrArgs.Length <> 1) OrElse (astrArgs(0) = String.Empty) Then Return CInvalidDepend.Exemplar

        Return aParser.ParseLanguageRef(aParam, astrProperty, astrArgs(0))
    End Function

    ''' <summary>
    ''' Forwards the whole relation including its prefix. ParseTreeRef, ParseConditionRef,
    ''' ParseVersionRef and ParseStructure interpret the prefix themselves.
    ''' </summary>
    Private Shared Function CreateTreeRef( _
        ByVal aParser As CZenvitecDependParser, _
        ByVal astrArgs As String(), ByVal aParam As CParameter, _
        ByVal astrProperty As String, ByVal aDepends As CProcessDepend()) As CProcessDepend

        Return aParser.ParseTreeRef(aParam, astrProperty, astrArgs(0))
    End Function

    Private Shared Function CreateConditionRef( _
        ByVal aParser As CZenvitecDependParser, _
        ByVal astrArgs As String(), ByVal aParam As CParameter, _
        ByVal astrProperty As String, ByVal aDepends As CProcessDepend()) As CProcessDepend

        Return aParser.ParseConditionRef(aParam, astrProperty, astrArgs(0))
    End Function

    ''' <summary>
    ''' The relation arrives from ParseProperty after SubstRelation, so a leading &amp;CALLER has
    ''' already been replaced.
    ''' </summary>
    Private Shared Function CreateParamRef(ByVal aParser As CZenvitecDependParser, _
        ByVal astrArgs() As String, ByVal aParam As CParameter, ByVal astrProperty As String, _
        ByVal aDependences As CProcessDepend()) As CProcessDepend

        Return aParser.ParseParamRef(aParam, astrProperty, astrArgs(0))
    End Function

    Private Shared Function CreateFunction(ByVal aParser As CZenvitecDependParser, _
        ByVal astrArgs() As String, ByVal aParam As CParameter, ByVal astrProperty As String, _
        ByVal aDependences As CProcessDepend()) As CProcessDepend

        If (astrArgs.Length <> 1) OrElse (astrArgs(0) = String.Empty) Then Return CInvalidDepend.Exemplar

        Return aParser.ParseFunction(aParam, astrProperty, astrArgs(0))
    End Function

    Private Shared Function CreateMathFunction(ByVal aParser As CZenvitecDependParser, _
        ByVal astrArgs() As String, ByVal aParam As CParameter, ByVal astrProperty As String, _
        ByVal aDependences As CProcessDepend()) As CProcessDepend

        If (astrArgs.Length <> 1) OrElse (astrArgs(0) = String.Empty) Then Return CInvalidDepend.Exemplar

        Return aParser.ParseMathFunction(aParam, astrProperty, astrArgs(0))
    End Function

    Private Shared Function CreateVersionRef( _
        ByVal aParser As CZenvitecDependParser, _
        ByVal astrArgs As String(), ByVal aParam As CParameter, _
        ByVal astrProperty As String, ByVal aDependences As CProcessDepend()) As CProcessDepend

        Return aParser.ParseVersionRef(aParam, astrProperty, astrArgs(0))
    End Function

    Private Shared Function CreateStructure( _
        ByVal aParser As CZenvitecDependParser, _
        ByVal astrArgs As String(), ByVal aParam As CParameter, _
        ByVal astrProperty As String, ByVal aDependences As CProcessDepend()) As CProcessDepend

        Return aParser.ParseStructure(aParam, astrProperty, astrArgs(0))
    End Function

    Private Shared Function CreateSelectParams( _
        ByVal aParser As CZenvitecDependParser, _
        ByVal astrArgs As String(), ByVal aParam As CParameter, _
        ByVal astrProperty As String, ByVal aDepends As CProcessDepend()) As CProcessDepend

        Return aParser.ParseSelectParams(aParam, astrProperty, astrArgs(0))
    End Function

    ''' <summary>
    ''' The argument order is fixed by ParseClass: class, edit, conversion, dependence. Only the
    ''' edit string is trimmed.
    ''' </summary>
    Private Shared Function CreateValueClass(ByVal aParser As CZenvitecDependParser, _
        ByVal astrArgs() As String, ByVal aParam As CParameter, ByVal astrProperty As String, _
        ByVal aDependences As CProcessDepend()) As CProcessDepend

        If (astrArgs.Length <> 4) Then
            Return CInvalidDepend.Exemplar
        End If

        Dim strClass As String = astrArgs(0)
        Dim strEdit As String = astrArgs(1).Trim()
        Dim strConvert As String = astrArgs(2)
        Dim strDependence As String = astrArgs(3)
        Return aParser.ParseValueClass(aParam, strClass, strEdit, strConvert, strDependence)
    End Function

    Private Shared Function CreateStringClass(ByVal aParser As CZenvitecDependParser, _
        ByVal astrArgs() As String, ByVal aParam As CParameter, ByVal astrProperty As String, _
        ByVal aDependences As CProcessDepend()) As CProcessDepend

        If (astrArgs.Length <> 4) Then
            Return CInvalidDepend.Exemplar
        End If

        Dim strClass As String = astrArgs(0)
        Dim strEdit As String = astrArgs(1).Trim()
        Dim strConvert As String = astrArgs(2)
        Dim strDependence As String = astrArgs(3)
        Return aParser.ParseStringClass(aParam, strClass, strEdit, strConvert, strDependence)
    End Function

    ''' <summary>
    ''' Both the CLIST and BITLIST class entries land here. The dependence (fourth argument) names
    ''' the source table, so an empty one is reported as a missing table. The edit argument is not
    ''' passed on.
    ''' </summary>
    Private Shared Function CreateListClass(ByVal aParser As CZenvitecDependParser, _
        ByVal astrArgs() As String, ByVal aParam As CParameter, ByVal astrProperty As String, _
        ByVal aDependences As CProcessDepend()) As CProcessDepend

        If (astrArgs.Length <> 4) OrElse (astrArgs(3) = String.Empty) Then
            Dim strError As String = _
                String.Format("No table defined (see edit column)")
            aParser.m_Context.TraceError(aParam, astrProperty, strError)
            Return CInvalidDepend.Exemplar
        End If
        Return aParser.ParseListClass(aParam, astrProperty, astrArgs(0), astrArgs(2), astrArgs(3))
    End Function

    ''' <summary>
    ''' Only the dependence argument is used. ParseControlClass requires it to resolve to a function
    ''' depend that returns a control.
    ''' </summary>
    Private Shared Function CreateControlClass(ByVal aParser As CZenvitecDependParser, _
        ByVal astrArgs() As String, ByVal aParam As CParameter, ByVal astrProperty As String, _
        ByVal aDependences As CProcessDepend()) As CProcessDepend

        If (astrArgs.Length <> 4) OrElse (astrArgs(3) = String.Empty) Then
            Dim strError As String = _
                String.Format("no function defined (see edit column)")
            aParser.m_Context.TraceError(aParam, astrProperty, strError)
            Return CInvalidDepend.Exemplar
        End If

        Dim strDependence As String = astrArgs(3)

        Return aParser.ParseControlClass(aParam, astrProperty, strDependence)
    End Function

    ''' <summary>
    ''' Default creator of the basic table. A relation that matches no prefix is treated as the name
    ''' of another property of the same parameter, so a cell holding a column name reads that column
    ''' of this parameter's row. A valid result is wrapped together with the property currently
    ''' being parsed.
    ''' </summary>
    Private Shared Function CreateParamProp(ByVal aParser As CZenvitecDependParser, _
        ByVal astrArgs() As String, ByVal aParam As CParameter, ByVal astrProperty As String, _
        ByVal aDependences As CProcessDepend()) As CProcessDepend

        If (astrArgs.Length <> 1) OrElse (astrArgs(0) = String.Empty) Then
            Return CInvalidDepend.Exemplar
        End If

        Dim dependProperty As CProcessDepend = aParser.ParseParamProp(aParam, astrArgs(0))
        If dependProperty Is CInvalidDepend.Exemplar Then Return dependProperty
        Return New CParamPropDepend(astrProperty, aParam, dependProperty)
    End Function

    ''' <summary>
    ''' Reached through ParseParamRef when the referenced property matches PARAMVALUE; the arguments
    ''' are ignored.
    ''' </summary>
    Private Shared Function CreateParamValue(ByVal aParser As CZenvitecDependParser, _
        ByVal astrArgs() As String, ByVal aParam As CParameter, ByVal astrProperty As String, _
        ByVal aDependences As CProcessDepend()) As CProcessDepend

        Return New CParamValueDepend(aParam)
    End Function

    ''' <summary>
    ''' The argument only has to be non-empty. The class itself is always read from the parameter
    ''' table row.
    ''' </summary>
    Private Shared Function CreateParamClass(ByVal aParser As CZenvitecDependParser, _
    ByVal astrArgs() As String, ByVal aParam As CParameter, ByVal astrProperty As String, _
    ByVal aDependences As CProcessDepend()) As CProcessDepend

        If (astrArgs.Length <> 1) OrElse (astrArgs(0) = String.Empty) Then
            Return CInvalidDepend.Exemplar
        End If

        Dim dependClass As CProcessDepend = aParser.ParseParamClass(aParam)
        If dependClass Is CInvalidDepend.Exemplar Then Return dependClass
        Return New CParamPropDepend(astrProperty, aParam, dependClass)
    End Function

    Private Shared Function CreateParamListClass(ByVal aParser As CZenvitecDependParser, _
    ByVal astrArgs() As String, ByVal aParam As CParameter, ByVal astrProperty As String, _
    ByVal aDependences As CProcessDepend()) As CProcessDepend

        If (astrArgs.Length <> 1) OrElse (astrArgs(0) = String.Empty) Then
            Return CInvalidDepend.Exemplar
        End If

        Return aParser.ParseParamListClass(aParam, astrProperty, astrArgs(0))
    End Function

    Private Shared Function CreateCommParam(ByVal aParser As CZenvitecDependParser, _
    ByVal astrArgs() As String, ByVal aParam As CParameter, ByVal astrProperty As String, _
    ByVal aDependences As CProcessDepend()) As CProcessDepend

        Return New CCommDepend(aParam)
    End Function

    Private Shared Function CreateViewProperty(ByVal aParser As CZenvitecDependParser, _
        ByVal astrArgs() As String, ByVal aParam As CParameter, ByVal astrProperty As String, _
        ByVal aDependences As CProcessDepend()) As CProcessDepend

        Return aParser.ParseViewProperty(astrProperty, astrArgs(0))
    End Function

    ''' <summary>
    ''' Variant-table creators receive their inputs from ParseListClass: aDependences(0) is the edit
    ''' depend and aDependences(1) the conversion depend.
    ''' </summary>
    Private Shared Function CreateParamComboBox(ByVal aParser As CZenvitecDependParser, _
        ByVal astrArgs() As String, ByVal aParam As CParameter, ByVal astrProperty As String, _
        ByVal aDependences As CProcessDepend()) As CProcessDepend

        Return New CParamListClass(aParam, astrProperty, aDependences(0), aDependences(1))
    End Function

    Private Shared Function CreateParamBitList(ByVal aParser As CZenvitecDependParser, _
        ByVal astrArgs() As String, ByVal aParam As CParameter, ByVal astrProperty As String, _
        ByVal aDependences As CProcessDepend()) As CProcessDepend

        Return New CParamBitListClass(aParam, astrProperty, aDependences(0), aDependences(1))
    End Function

    '=== GetUniqueKey ===
    Private Shared Function GetUniqueKey(ByVal astrSource As String, _
        ByVal astrRelation As String) As String

        Return (astrSource + ":" + astrRelation)
    End Function

    '=== GetUniqueKey ===
    Private Function GetUniqueKey(ByVal astrRelation As String, _
        ByVal aInitialParam As CParameter) As String
        If (Not aInitialParam Is Nothing) AndAlso _
            (astrRelation.IndexOf(CALLER, StringComparison.Ordinal) <> -1) Then

            astrRelation = astrRelation.Replace(CALLER, "&" + aInitialParam.Name)
        End If

        Return GetUniqueKey(m_Block.Name, astrRelation)
    End Function

    '=== SubstRelation ===
    Private Function SubstRelation(ByVal astrRelation As String) As String
        If Not IsParamRef(astrRelation) Then
            Return astrRelation
        End If

        Dim bIsCaller As Boolean = astrRelation.StartsWith(CALLER, StringComparison.Ordinal)
        If bIsCaller Then
            Dim initialParam As CParameter = m_Context.InitialParameter
            If (initialParam Is Nothing) Then Return astrRelation

            Return astrRelation.Replace(CALLER, "&" + initialParam.Name)
        End If

        If Not m_gSubstParamRefs.Contains(astrRelation) Then
            Return astrRelation
        End If

        Return CStr(m_gSubstParamRefs(astrRelation))
    End Function

    ''' <summary>
    ''' Looks up a block by name in a group. An empty group gives a warning, a missing block gives
    ''' an error, and exceptions are traced; each of these cases returns Nothing.
    ''' </summary>
    Private Function GetBlock(ByVal aGroup As CProcessGroup, _
        ByVal astrName As String) As CBlock

        Try
            If aGroup.Blocks.Count = 0 Then
                Dim strWarning As String = String.Format("group {0} is empty (no paramters assigned)", aGroup.Id)
                m_Context.TraceWarning(strWarning)
                Return Nothing
            End If

            Dim block As CBlock = CType(aGroup.Blocks.GetBlock(New CProcessKey(astrName)), CBlock)
            If (block Is Nothing) Then
                Dim strError As String = _
                    String.Format("block {0} not found in group {1}", _
                    astrName, aGroup.Id)
                m_Context.TraceError(strError)
                Return Nothing
            End If

            Return block
        Catch ex As Exception
            m_Context.TraceException(ex)
        End Try

        Return Nothing
    End Function

    Private Function GetDeviceBlock() As CBlock
        Dim block As CBlock = CType( _
            m_Blocks.GetBlock(m_DevBlockName), CBlock)

        Return block
    End Function

    ''' <summary>
    ''' A Nothing block returns Nothing without tracing, so a missing block context only shows up as
    ''' an invalid depend from the caller.
    ''' </summary>
    Private Function GetParameter(ByVal aBlock As CProcessBlock, _
        ByVal astrName As String) As CParameter
        Try
            If (aBlock Is Nothing) Then Return Nothing

            Dim param As CParameter = CType(aBlock.GetTag(astrName), CParameter)
            If (param Is Nothing) Then
                Dim strError As String = _
                    String.Format("parameter {0} not found in block {1}", _
                    astrName, aBlock.Name)
                m_Context.TraceError(Nothing, String.Empty, strError)
                Return Nothing
            End If

            Return param
        Catch ex As Exception
            m_Context.TraceException(ex)
        End Try

        Return Nothing
    End Function

    '=== GetCreator ===
    Private Function GetCreator(ByVal astrKey As String, _
        ByVal aTable As TTable, _
        ByRef astrRelKey As String) As CZenvitecDependParser.CreatorDelegate

        Try
            astrRelKey = String.Empty

            For i As Integer = 0 To aTable.m_Items.Length - 1
                Dim item As TItem = aTable.m_Items(i)
                If aTable.m_pCompare(astrKey, item.strKey) Then
                    astrRelKey = item.strKey
                    Return item.pCreator
                End If
            Next

            Return aTable.m_pCreateDefault
        Catch ex As Exception
            ' Do Nothing
        End Try

        Return m_gCreateInvalid
    End Function

    ''' <summary>
    ''' Reuses the open parameter table when it already belongs to the named block; otherwise it
    ''' opens a new one.
    ''' </summary>
    Private Function OpenContextFreeParamTable(ByVal astrName As String) As CZenvitecContextFreeParamTable
        If (Not m_ParamTable Is Nothing) AndAlso _
            CZenvitecTable.IsContextFreeOf(m_ParamTable, astrName) Then

            Return m_ParamTable
        End If

        Return CZenvitecContextFreeParamTable.Create( _
            m_ModelDatabase, astrName)
    End Function

    ''' <summary>
    ''' Parses a whole table (when the column is empty) or a single column into a
    ''' CZenvitecDependTable, cached by table name. The new table is registered before parsing, so a
    ''' relation that refers back to the same table during the parse gets this instance rather than
    ''' starting over. Exceptions are swallowed, and SubParseCompleted runs whether or not parsing
    ''' threw.
    ''' </summary>
    Private Function ParseTable(ByVal aTable As CZenvitecTable, _
      ByVal astrColumn As String, ByVal abIsViewProperty As Boolean, _
      ByVal abIgnoreError As Boolean) As CZenvitecDependTable

        If (aTable Is Nothing) OrElse (Not aTable.IsOpen) Then Return Nothing

        Dim depend As CZenvitecDependTable = m_Dependences.GetDependTable(aTable.TableName)
        If Not depend Is Nothing Then Return depend

        Try
            m_Context.StartSubParse(aTable.TableName)
            depend = New CZenvitecDependTable()
            m_Dependences.AddDepend(aTable.TableName, depend)

            Dim bIsDependCreated As Boolean = False
            If (astrColumn = String.Empty) Then
                bIsDependCreated = depend.Parse(Me, aTable, abIsViewProperty)
            Else
                bIsDependCreated = depend.ParseColumn(Me, aTable, astrColumn)
            End If
            ' Without abIgnoreError, a failed parse is taken out of the cache again, so a later
            ' call parses the table anew.
            If (Not bIsDependCreated) AndAlso (Not abIgnoreError) Then
                m_Dependences.RemoveTable(aTable.TableName)
                depend = Nothing
            End If
        Catch ex As Exception
        End Try
        m_Context.SubParseCompleted(aTable.TableName)
        Return depend
    End Function

    ''' <summary>
    ''' Merges creators into the named table. An entry whose key already exists has its creator
    ''' replaced in place, and new keys are appended after the existing ones. In the prefix-matched
    ''' basic table, an appended key is therefore tried last and is hidden by any earlier key that
    ''' is a prefix of it. Returns False for an unknown type or on an exception.
    ''' </summary>
    Protected Shared Function AddCreators(ByVal astrType As String, _
        ByVal aItems As TItem()) As Boolean

        If aItems.Length = 0 Then Return True

        Try
            Dim i As Integer = FindMapTable(astrType)
            If (i = -1) Then Return False

            Dim items As TItem() = m_gMapTables(i).m_Items

            ' n counts the genuinely new items collected in newitems; only the first n of them are
            ' copied.
            Dim n As Integer = 0
            Dim newitems(aItems.Length - 1) As TItem

            For j As Integer = 0 To aItems.Length - 1
                Dim strKey As String = aItems(j).strKey
                Dim bInserted As Boolean = False

                For k As Integer = 0 To items.Length - 1
                    If items(k).strKey = strKey Then
                        items(k).pCreator = aItems(j).pCreator
                        bInserted = True
                        Exit For
                    End If
                Next

                If Not bInserted Then
                    newitems(n) = aItems(j)
                    n += 1
                End If
            Next

            ' The upper bound items.Length + n - 1 gives exactly items.Length + n slots, so 11 old
            ' items and 2 new ones make 13.
            Dim newtable As TItem() = New TItem(items.Length + n - 1) {}
            Array.Copy(items, newtable, items.Length)
            Array.Copy(newitems, 0, newtable, items.Length, n)

            m_gMapTables(i).m_Items = newtable
            Return True
        Catch ex As Exception
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Language depends are cached under the bare key, so the same key resolves to one object
    ''' across blocks and parameters. A key missing from the language table is traced and not
    ''' cached.
    ''' </summary>
    Protected Overridable Function ParseLanguageRef( _
      ByVal aParam As CParameter, _
      ByVal astrProperty As String, _
      ByVal astrKey As String) As CProcessDepend

        Dim languageDepend As CLangDepend = m_Dependences.GetLangDepend(astrKey)
        If languageDepend Is Nothing Then
            Dim languageTable As CLanguageTable = m_ModelDatabase.LanguageTable
            If (languageTable Is Nothing) Then Return CInvalidDepend.Exemplar
            languageDepend = New CLangDepend()
            If Not languageDepend.Parse(astrKey, languageTable) Then
                Dim strError As String = _
                    String.Format("language key {0} not found", astrKey)
                m_Context.TraceError(aParam, astrProperty, strError)
                Return CInvalidDepend.Exemplar
            End If
            m_Dependences.AddDepend(astrKey, languageDepend)
        End If

        Return languageDepend
    End Function

    ''' <summary>
    ''' Tree references are cached per block and caller. The item ID after &amp;T is looked up in
    ''' the joined tree table. A directory row is a group itself; any other row belongs to the group
    ''' named by its parent ID and becomes a separator or parameter item depend.
    ''' </summary>
    Protected Overridable Function ParseTreeRef(ByVal aParam As CParameter, _
        ByVal astrProperty As String, _
        ByVal astrRelation As String) As CProcessDepend

        Dim strUniqueKey As String = _
            Me.GetUniqueKey(astrRelation, m_Context.InitialParameter)
        Dim depend As CProcessDepend = m_Dependences.GetDepend(strUniqueKey)
        If Not depend Is Nothing Then Return depend

        ' Substring(TREEREF.Length) drops the "&T" prefix.
        Dim strItemID As String = astrRelation.Substring(TREEREF.Length)
        ' Tree references need Create to have set both the group list and the block list.
        If (m_Groups Is Nothing) OrElse (m_Blocks Is Nothing) Then Return CInvalidDepend.Exemplar

        Dim treeTable As New CZenvitecJoinedTreeTable
        If Not treeTable.Open(m_ModelDatabase.Database) Then Return CInvalidDepend.Exemplar

        ' A row of -1 means the ID is unknown; the result is invalid without a trace.
        Dim row As Integer = treeTable.Find("ID", strItemID, 0)
        If (row = -1) Then Return CInvalidDepend.Exemplar

        Dim bIsDirectory As Boolean = _
            (treeTable.GetFromTable(row) = "_DIRECTORY")

        Dim strGrpID As String = strItemID
        If Not bIsDirectory Then
            strGrpID = treeTable.GetParentID(row)
        End If

        Dim groupKey As New CProcessKey(strGrpID, String.Empty, String.Empty)
        Dim group As CGroup = CType(m_Groups.GetGroup(groupKey), CGroup)
        If group Is Nothing Then
            Dim strError As String = _
                String.Format("group {0} not found", strGrpID)
            m_Context.TraceError(aParam, astrProperty, strError)

            Return CInvalidDepend.Exemplar
        End If

        If bIsDirectory Then
            depend = New CGroupDepend(group)
        Else
            ' The ID is re-read from the row before the item is looked up inside the group.
            strItemID = treeTable.GetID(row)
            Dim item As CGroupItem = group.GetItem(strItemID)
            If item Is Nothing Then
                Return CInvalidDepend.Exemplar
            End If

            Dim treedepend As CGroupItemDepend = Nothing
            If item.Type = "_SEPARATOR" Then
                treedepend = New CGroupSeparatorDepend(item)
            Else
                treedepend = New CGroupParamDepend(item)
            End If

            If Not treedepend.IsValidArgument Then
                Return CInvalidDepend.Exemplar
            End If
            depend = treedepend
        End If

        m_Dependences.AddDepend(strUniqueKey, depend)
        Return depend
    End Function

    ''' <summary>
    ''' Resolves &amp;Param or &amp;Param.Property. The text before the first dot is a parameter
    ''' name in the current block, and the rest is an exact property-table key; for example,
    ''' &amp;Speed.X gives parameter Speed and property X. A property name with no entry in that
    ''' table gets CreateInvalid. The relation is pushed for cycle detection, so A referring to B
    ''' referring back to A is reported instead of recursing.
    ''' </summary>
    Protected Overridable Function ParseParamRef(ByVal aParam As CParameter, _
        ByVal astrProperty As String, ByVal astrRelation As String) As CProcessDepend

        '' recursion check
        If Not m_Context.TryPushRelation(astrRelation) Then
            Dim strError As String = _
                String.Format("cyclic dependency found {0}, currently parsed {1}", _
                astrRelation, m_Context.CallStack)
            m_Context.TraceError(aParam, astrProperty, strError)
            Return CInvalidDepend.Exemplar
        End If

        '' retrieve parameter and property
        Dim strParam As String = String.Empty
        Dim strProperty As String = String.Empty
        Dim nDotIndex As Integer = astrRelation.IndexOf("."c)
        If (nDotIndex = -1) Then
            strParam = astrRelation.Substring(1).Trim()
            strProperty = String.Empty
        Else
            strParam = astrRelation.Substring(1, nDotIndex - 1).Trim()
            strProperty = astrRelation.Substring(nDotIndex + 1).Trim()
        End If

        Dim strNewProp As String = String.Empty
        Dim creator As CreatorDelegate = _
            GetCreator(strProperty, m_gPropTable, strNewProp)
        Dim depend As CProcessDepend = CInvalidDepend.Exemplar

        ''parse relations
        Dim callerParam As CParameter = m_Parameter
        m_Context.PushSource(m_ParamTable, astrProperty, m_Parameter)

        Try
            Dim param As CParameter = GetParameter(m_Block, strParam)
            If param Is Nothing Then
                depend = CInvalidDepend.Exemplar
                Exit Try
            End If

            m_Parameter = param
            depend = creator(Me, New String() {strProperty}, param, astrProperty, Nothing)
        Catch ex As Exception
            m_Context.TraceException(ex)
        End Try

        m_Parameter = callerParam
        m_Context.PopSource()

        m_Context.PopRelation()
        Return depend
    End Function

    ''' <summary>
    ''' Function relations are cached per block and caller. An optional trailing [Type] sets the
    ''' return type, cut at the first "[": =F[Int32] gives index 2, count 7, type Int32 and relation
    ''' =F. Without the suffix, the return type comes from the context for the property being
    ''' parsed.
    ''' </summary>
    Protected Overridable Function ParseFunction(ByVal aParam As CParameter, _
        ByVal astrProperty As String, ByVal astrRelation As String) As CProcessDepend

        Dim strUniqueKey As String = Me.GetUniqueKey(astrRelation, m_Context.InitialParameter)
        Dim function_depend As CFunctionDepend = m_Dependences.GetFunctionDepend(strUniqueKey)
        If Not function_depend Is Nothing Then Return function_depend

        Dim strRetType As String = String.Empty
        Dim index As Integer = 0
        If astrRelation.EndsWith("]", StringComparison.Ordinal) Then
            index = astrRelation.IndexOf("["c)
            Dim count As Integer = astrRelation.Length - index
            strRetType = astrRelation.Substring(index + 1, count - 2)
            astrRelation = astrRelation.Substring(0, index)
        End If

        Dim retType As TypeCode = TypeCode.Empty
        If strRetType = String.Empty Then
            retType = m_Context.GetReturnType(astrProperty)
        Else
            retType = CVariantValue.StringToType(strRetType)
        End If

        function_depend = New CFunctionDepend(m_GlobalData)
        If Not function_depend.Parse(Me, aParam, astrRelation, astrProperty, retType) Then
            Return CInvalidDepend.Exemplar
        End If

        m_Dependences.AddDepend(strUniqueKey, function_depend)
        Return function_depend
    End Function

    ''' <summary>
    ''' Math relations are cached the same way. Parse failures are not cached, so each new attempt
    ''' parses again.
    ''' </summary>
    Protected Overridable Function ParseMathFunction(ByVal aParam As CParameter, _
        ByVal astrProperty As String, ByVal astrRelation As String) As CProcessDepend

        Dim strUniqueKey As String = Me.GetUniqueKey(astrRelation, m_Context.InitialParameter)
        Dim depend As CMathDepend = m_Dependences.GetMathDepend(strUniqueKey)
        If Not depend Is Nothing Then Return depend

        If m_MathParser Is Nothing Then
            m_MathParser = New CMathParser()
        End If

        depend = New CMathDepend()
        If Not depend.Parse(Me, m_MathParser, aParam, astrRelation, astrProperty) Then
            Return CInvalidDepend.Exemplar
        End If

        m_Dependences.AddDepend(strUniqueKey, depend)
        Return depend
    End Function

    ''' <summary>
    ''' For &amp;VER.Col, the text after the prefix names a version table column. That column's
    ''' string is parsed as an ordinary relation for the same property and wrapped in a
    ''' CVersionDepend. The column is looked up before the cache is checked, so a missing column is
    ''' traced on every call.
    ''' </summary>
    Protected Overridable Function ParseVersionRef(ByVal aParam As CParameter, _
        ByVal astrProperty As String, ByVal astrRelation As String) As CProcessDepend

        Dim strColumn As String = astrRelation.Substring(VERREF.Length)
        Dim versionTable As CZenvitecVersionTable = _
            m_ModelDatabase.Database.GetThisVersionTable()
        If (versionTable Is Nothing) Then Return CInvalidDepend.Exemplar

        Dim strVersion As String = String.Empty
        Dim bIsVersionExist As Boolean = versionTable.GetVersionString(strColumn, strVersion)
        If Not bIsVersionExist Then
            Dim strError As String = _
                String.Format("column {0} not found in version table", strColumn)
            Me.m_Context.TraceError(aParam, astrProperty, strError)
            Return CInvalidDepend.Exemplar
        End If

        Dim strUniqueKey As String = GetUniqueKey(astrRelation, m_Context.InitialParameter)
        Dim depend As CProcessDepend = Me.m_Dependences.GetDepend(strUniqueKey)
        If depend IsNot Nothing Then Return depend

        Dim baseDepend As CProcessDepend = ParseProperty(astrProperty, strVersion)
        If (baseDepend Is CInvalidDepend.Exemplar) Then Return baseDepend

        depend = New CVersionDepend(astrRelation, baseDepend)
        Me.m_Dependences.AddDepend(strUniqueKey, depend)
        Return depend
    End Function

    ''' <summary>
    ''' On a cache hit, the new controlling parameter is added to the shared condition depend, so
    ''' one condition object collects every parameter whose property uses it.
    ''' </summary>
    Protected Overridable Function ParseConditionRef( _
      ByVal aCtrlParam As CParameter, _
      ByVal astrCtrlProperty As String, _
      ByVal astrRelation As String) As CProcessDepend

        Dim strUniqueKey As String = Me.GetUniqueKey(astrRelation, m_Context.InitialParameter)
        Dim depend As CConditionDepend = m_Dependences.GetConditionDepend(strUniqueKey)
        If Not depend Is Nothing Then
            depend.AddCtrlParam(aCtrlParam)
            Return depend
        End If

        depend = New CConditionDepend()
        If Not depend.Parse( _
            Me, aCtrlParam, astrRelation, astrCtrlProperty) Then

            Return CInvalidDepend.Exemplar
        End If

        m_Dependences.AddDepend(strUniqueKey, depend)
        Return depend
    End Function

    ''' <summary>
    ''' Only relations that begin with STRUCT_ are accepted; they arrive here through the basic
    ''' table's prefix match.
    ''' </summary>
    Protected Overridable Function ParseStructure( _
      ByVal aCtrlParam As CParameter, _
      ByVal astrCtrlProperty As String, _
      ByVal astrRelation As String) As CProcessDepend

        If Not astrRelation.StartsWith(STRUCT, StringComparison.Ordinal) Then Return CInvalidDepend.Exemplar

        Dim strUniqueKey As String = Me.GetUniqueKey(astrRelation, m_Context.InitialParameter)
        Dim depend As CStructDepend = m_Dependences.GetStructDepend(strUniqueKey)
        If Not depend Is Nothing Then Return depend

        depend = New CStructDepend()
        If Not depend.Parse( _
            Me, aCtrlParam, astrRelation, astrCtrlProperty) Then

            Return CInvalidDepend.Exemplar
        End If

        m_Dependences.AddDepend(strUniqueKey, depend)
        Return depend
    End Function

    ''' <summary>
    ''' The depend is bound to the current block, so m_Block must be set.
    ''' </summary>
    Protected Overridable Function ParseSelectParams( _
        ByVal aCtrlParam As CParameter, _
        ByVal astrCtrlProperty As String, _
        ByVal astrRelation As String) As CProcessDepend

        Dim strUniqueKey As String = Me.GetUniqueKey(astrRelation, m_Context.InitialParameter)
        Dim depend As CSelectParamsDepend = m_Dependences.GetSelectParamsDepend(strUniqueKey)
        If Not depend Is Nothing Then Return depend

        depend = New CSelectParamsDepend(m_Block)
        If Not depend.Parse(astrRelation) Then Return CInvalidDepend.Exemplar

        m_Dependences.AddDepend(strUniqueKey, depend)
        Return depend
    End Function

    ''' <summary>
    ''' Builds the edit and conversion depends for value and string classes. An empty edit uses the
    ''' dependence relation, or an empty constant when that is empty too. A non-empty edit must
    ''' start with %; otherwise a warning is traced and the edit becomes an empty format constant.
    ''' An empty conversion gives CNullDepend.
    ''' </summary>
    Protected Function ParseEditConversion(ByVal aParam As CParameter, _
        ByVal astrClass As String, ByVal astrEdit As String, ByVal astrConvert As String, _
        ByVal astrDependence As String, ByRef aEditDepend As CProcessDepend, _
        ByRef aConvDepend As CProcessDepend) As Boolean

        Dim dblDefault As Double = 0.0
        If astrEdit = String.Empty Then
            If astrDependence = String.Empty Then
                aEditDepend = New CConstDepend(astrEdit)
            Else
                aEditDepend = ParseProperty(astrClass, astrDependence)
            End If
        Else
            Dim strFormat As String = String.Empty
            Dim bIsValidFormat As Boolean = astrEdit.StartsWith("%", StringComparison.Ordinal)
            If Not bIsValidFormat Then
                Dim strError As String = _
                    String.Format("invalid format string defined (see edit column)")
                m_Context.TraceWarning(aParam, astrClass, strError)
            Else
                ' ParseValuePrecision writes the format into strFormat; on the warning path
                ' strFormat stays empty.
                dblDefault = CZenvitecParameterTable.ParseValuePrecision(astrEdit, strFormat)
            End If
            aEditDepend = New CConstDepend(strFormat)
        End If

        If astrConvert <> String.Empty Then
            aConvDepend = ParseProperty(astrClass, astrConvert)
        Else
            aConvDepend = CNullDepend.Exemplar
        End If

        Return True
    End Function

    Protected Overridable Function ParseValueClass(ByVal aParam As CParameter, _
        ByVal astrClass As String, ByVal astrEdit As String, ByVal astrConvert As String, _
        ByVal astrDependence As String) As CProcessDepend

        Dim editDepend As CProcessDepend = CNullDepend.Exemplar
        Dim convertionDepend As CProcessDepend = CNullDepend.Exemplar
        If Not ParseEditConversion(aParam, astrClass, astrEdit, astrConvert, _
               astrDependence, editDepend, convertionDepend) Then

            Return CInvalidDepend.Exemplar
        End If

        Return New CParamValueClass(aParam, astrClass, editDepend, convertionDepend)
    End Function

    Protected Overridable Function ParseStringClass(ByVal aParam As CParameter, _
        ByVal astrClass As String, ByVal astrEdit As String, ByVal astrConvert As String, _
        ByVal astrDependence As String) As CProcessDepend

        Dim editDepend As CProcessDepend = CNullDepend.Exemplar
        Dim convertionDepend As CProcessDepend = CNullDepend.Exemplar
        If Not ParseEditConversion(aParam, astrClass, astrEdit, astrConvert, _
               astrDependence, editDepend, convertionDepend) Then

            Return CInvalidDepend.Exemplar
        End If

        Return New CParamStringClass(aParam, astrClass, editDepend, convertionDepend)
    End Function

    ''' <summary>
    ''' When both the edit and conversion depends are independent, the list is built now: the edit
    ''' value names a view-property table, which is parsed and attached, and the class picks a
    ''' variant-table creator. Otherwise a CParamListDependClass is returned that keeps the depends,
    ''' the parser's dependence tables and the parse provider.
    ''' </summary>
    Protected Overridable Function ParseListClass(ByVal aParam As CParameter, _
        ByVal astrProperty As String, ByVal astrClass As String, ByVal astrConversion As String, _
        ByVal astrDependence As String) As CProcessDepend

        Dim editDepend As CProcessDepend = ParseProperty(astrProperty, astrDependence)
        Dim convertionDepend As CProcessDepend = ParseProperty(astrProperty, astrConversion)

        Dim paramList As CParamListClass = Nothing
        If editDepend.IsIndepend AndAlso convertionDepend.IsIndepend Then
            ' The conversion must name exactly two columns. For example, Value,Name,Extra splits
            ' into three parts, so it is replaced by the default pair with a warning.
            Dim columns As String() = astrConversion.Split(","c)
            If columns.Length <> 2 Then
                Dim strWarning As String = _
                    String.Format("invalid value {0} of property conversion. The value should define two columns. Using {1} instead", astrConversion, PLDFLTCONVERSION)
                m_Context.TraceWarning(aParam, astrProperty, strWarning)

                convertionDepend = New CConstDepend(PLDFLTCONVERSION)
                columns = PLDFLTCONVERSION.Split(","c)
            End If

            Dim strNewProp As String = String.Empty
            Dim creator As CreatorDelegate = GetCreator(astrClass, m_gVariantTable, strNewProp)

            Dim depend As CZenvitecDependTable = Me.ParseViewPropertyTable(editDepend.ValueIfString)
            If (depend Is Nothing) Then
                Dim strError As String = _
                    String.Format("dependency table {0} not created", astrDependence)
                Me.m_Context.TraceError(aParam, astrProperty, strError)

                Return CInvalidDepend.Exemplar
            End If

            paramList = CParamListClass.TryCast( _
                creator(Me, Nothing, aParam, astrProperty, New CProcessDepend() {editDepend, convertionDepend}))
            ' Attach fails when the conversion columns are missing from the table; the error then
            ' names the dependence and conversion strings.
            If Not paramList.Attach(depend) Then
                Dim strError As String = _
                    String.Format("columns {1} not found in dependency table {0}", _
                    astrDependence, astrConversion)
                Me.m_Context.TraceError(aParam, astrProperty, strError)
                Return CInvalidDepend.Exemplar
            End If
        Else
            paramList = New CParamListDependClass(aParam, astrProperty, editDepend, convertionDepend, Me.m_Dependences.DependenceTables, m_ParseProvider)
        End If

        Return paramList
    End Function

    ''' <summary>
    ''' The dependence must parse to a CFunctionDepend whose IsControl is set; anything else is
    ''' traced and returns invalid.
    ''' </summary>
    Protected Overridable Function ParseControlClass(ByVal aParam As CParameter, _
        ByVal astrProperty As String, ByVal astrDependence As String) As CProcessDepend

        Dim depend As CProcessDepend = ParseProperty(astrProperty, astrDependence)
        If (depend Is CInvalidDepend.Exemplar) Then Return CInvalidDepend.Exemplar

        If Not TypeOf (depend) Is CFunctionDepend Then
            Dim strError As String = _
                String.Format("No function defined in edit column")
            m_Context.TraceError(aParam, astrProperty, strError)
            Return CInvalidDepend.Exemplar
        End If

        Dim funcDepend As CFunctionDepend = CType(depend, CFunctionDepend)
        If Not funcDepend.IsControl Then
            Dim strError As String = _
              String.Format("function in edit column has an invalid return type")
            m_Context.TraceError(aParam, astrProperty, strError)
            Return CInvalidDepend.Exemplar
        End If

        Return New CParamControlClass(aParam, astrProperty, funcDepend)
    End Function

    ''' <summary>
    ''' Builds or reuses a parameter class depend, and the class name must exactly match a
    ''' class-table key. The cache key joins parameter name, edit, conversion and dependence with ;
    ''' and then adds block and caller: P1, %.2f and two empty values in block B1 give B1:P1;%.2f;;.
    ''' A cached invalid depend is reported as an error, a cached parameter class is returned, and
    ''' only valid new results are stored.
    ''' </summary>
    Protected Function ParseClass(ByVal aParam As CParameter, _
        ByVal astrClass As String, ByVal astrEdit As String, ByVal astrConvert As String, _
        ByVal astrDependence As String) As CProcessDepend

        Dim strNewProp As String = String.Empty
        Dim creator As CreatorDelegate = GetCreator(astrClass, m_gClassTable, strNewProp)
        If String.IsNullOrEmpty(strNewProp) Then
            Dim strError As String = _
                String.Format("parameter class {0} not supported", astrClass)
            m_Context.TraceError(aParam, "PARAMCLASS", strError)
            Return CInvalidDepend.Exemplar
        End If

        Dim depend As CProcessDepend = CInvalidDepend.Exemplar

        Dim dependClass As CParameterClass = Nothing
        Dim dependBase As CProcessDepend = Nothing
        Try
            Dim strKey As String = String.Join(";", New String() {aParam.Name, astrEdit, astrConvert, astrDependence})
            strKey = GetUniqueKey(strKey, m_Context.InitialParameter)
            dependBase = m_Dependences.GetDepend(strKey)
            If dependBase Is CInvalidDepend.Exemplar Then
                Dim strError As String = _
                    String.Format("invalid dependence {0} - {1} - {2}", astrClass, astrEdit, astrConvert)
                m_Context.TraceError(aParam, "PARAMCLASS", strError)
                Return CInvalidDepend.Exemplar
            End If

            dependClass = CParameterClass.TryCast(dependBase)
            If Not dependClass Is Nothing Then Return dependClass

            Dim args As String() = _
                New String() {astrClass, astrEdit, astrConvert, astrDependence}

            depend = creator(Me, args, aParam, astrClass, Nothing)
            If Not depend Is CInvalidDepend.Exemplar Then
                m_Dependences.AddDepend(strKey, depend)
            End If
        Catch ex As Exception
            m_Context.TraceException(ex)
        End Try

        Return depend
    End Function

    ''' <summary>
    ''' Reads the class, edit, conversion and PARAMCLASS columns from the parameter's row. A
    ''' function reference in PARAMCLASS overrides the class with CONTROL, so that function is
    ''' parsed as a control class.
    ''' </summary>
    Protected Overridable Function ParseParamClass(ByVal aParam As CParameter) As CProcessDepend

        If Not m_ParamTable.IsOpen Then Return CInvalidDepend.Exemplar

        Dim row As Integer = m_ParamTable.Find( _
            "ID", aParam.Name, 0)
        Dim strClass As String = m_ParamTable.GetClass(row)
        If strClass = String.Empty Then Return CInvalidDepend.Exemplar

        Dim strProperty As String = m_ParamTable.GetItemString(row, "PARAMCLASS")
        If IsFuncRef(strProperty) Then
            strClass = CCONTROL
        End If

        Dim strEdit As String = m_ParamTable.GetEdit(row)
        Dim strConversion As String = m_ParamTable.GetConversion(row)
        Return ParseClass(aParam, strClass, strEdit, strConversion, strProperty)
    End Function

    ''' <summary>
    ''' Builds a list class with a chosen display column. The row must hold a list class and a
    ''' two-column conversion. For list-class properties, every cell of that column in the class
    ''' table is pre-parsed as a view-property table name, which fills the cache. The second
    ''' conversion column is then swapped for astrColumn, so Value,Name with column Text becomes
    ''' Value,Text.
    ''' </summary>
    Protected Overridable Function ParseParamListClass(ByVal aParam As CParameter, _
        ByVal astrProperty As String, ByVal astrColumn As String) As CProcessDepend

        If Not m_ParamTable.IsOpen Then Return CInvalidDepend.Exemplar

        Dim row As Integer = m_ParamTable.Find( _
            "ID", aParam.Name, 0)
        If Not m_ParamTable.IsListClass(row) Then
            Dim strError As String = String.Format("invalid class {0}", m_ParamTable.GetClass(row))
            m_Context.TraceError(aParam, astrProperty, strError)
            Return CInvalidDepend.Exemplar
        End If

        Dim columns As String() = m_ParamTable.GetConversion(row).Split(","c)
        If (columns.Length <> 2) Then
            Dim strError As String = _
                String.Format("invalid value {0} of property conversion", m_ParamTable.GetConversion(row))
            m_Context.TraceError(aParam, astrProperty, strError)
            Return CInvalidDepend.Exemplar
        End If

        If CZenvitecParameterTable.IsListClass(astrProperty) Then
            Dim table As New CZenvitecTable()
            Dim bIsOpen As Boolean = table.Open(m_ModelDatabase, _
                m_ParamTable.GetParamClass(row))
            If (Not bIsOpen) OrElse (Not table.ColExists(astrColumn)) Then
                Dim strError As String = _
                String.Format("table {0} or column {1} not found", _
                m_ParamTable.GetParamClass(row), astrColumn)
                m_Context.TraceError(aParam, astrProperty, strError)
                Return CInvalidDepend.Exemplar
            End If
            For i As Integer = 0 To table.RowCount - 1
                Dim strData As String = table.GetItemString(i, astrColumn)
                Me.ParseViewPropertyTable(strData)
            Next
        End If

        Dim strClass As String = m_ParamTable.GetClass(row)
        Dim strEdit As String = m_ParamTable.GetEdit(row)
        Dim strDependence As String = m_ParamTable.GetItemString(row, "PARAMCLASS")
        columns(1) = astrColumn
        Return ParseClass(aParam, strClass, strEdit, _
            String.Join(",", columns), strDependence)
    End Function

    Protected Overridable Function ParseViewProperty(ByVal astrProperty As String, _
        ByVal astrRelation As String) As CProcessDepend

        Dim viewProp As New CViewPropertyDepend()
        If Not viewProp.Parse(Me, astrProperty, astrRelation) Then
            Return CInvalidDepend.Exemplar
        End If

        Return viewProp
    End Function

    ''' <summary>
    ''' Splits on commas outside double quotes, keeping the quotes and any spaces in each field. For
    ''' a,"b,c",d the quote at index 2 opens a field and the one at index 6 closes it because a
    ''' comma follows, giving a, "b,c" and d. An empty string yields one empty field. A doubled
    ''' quote inside an open field sets isAllQote, so the second quote is skipped instead of closing
    ''' the field.
    ''' </summary>
    Public Shared Function CSVSplit(ByVal strExpression As String) As String()
        Dim vValues As List(Of String) = New List(Of String)
        Dim isOpen As Boolean = False
        Dim isAllQote As Boolean = False
        Dim openIndex As Integer = 0

        isOpen = False
        isAllQote = False

        For i As Integer = 0 To strExpression.Length - 1
            Dim curChar As Char = strExpression(i)
            If curChar = """"c Then
                If isAllQote Then
                    isAllQote = False
                Else
                    If isOpen Then
                        Dim nextValue As Char = " "c
                        If i < strExpression.Length - 2 Then
                            nextValue = strExpression(i + 1)
                        End If

                        If nextValue = """"c Then
                            isAllQote = True
                        Else
                            isOpen = False
                        End If
                    Else
                        isOpen = True
                    End If
                End If
            End If

            If (Not isOpen) AndAlso (curChar = ","c) Then
                vValues.Add(strExpression.Substring(openIndex, i - openIndex))
                openIndex = i + 1
            End If
        Next

        vValues.Add(strExpression.Substring(openIndex))
        Return vValues.ToArray
    End Function

    ''' <summary>
    ''' Wraps an item as a math reference, so x+1 becomes =&amp;M(x+1).
    ''' </summary>
    Public Shared Function ToMathFunction(ByVal astrItem As String) As String
        Return MATHFUNCREF + "(" + astrItem + ")"
    End Function

    Public Shared Function IsParamRef(ByVal astrItem As String) As Boolean
        Return astrItem.StartsWith(PARAMREF, StringComparison.Ordinal)
    End Function

    ''' <summary>
    ''' True for relations that start with = but are not math functions: =F(x) is true, =&amp;M(x)
    ''' is false.
    ''' </summary>
    Public Shared Function IsFuncRef(ByVal astrItem As String) As Boolean
        If Not astrItem.StartsWith(FUNCREF, StringComparison.Ordinal) OrElse _
          astrItem.StartsWith(MATHFUNCREF, StringComparison.Ordinal) Then Return False
        Return True
    End Function

    Public Shared Function IsProtocol(ByVal astrItem As String) As Boolean
        Return CZenvitecSDCTable.IsProtocol(astrItem)
    End Function

    ''' <summary>
    ''' A range is unquoted text containing "..", such as 0..100, that is not a function reference.
    ''' </summary>
    Public Shared Function IsRange(ByVal astrItem As String) As Boolean
        If astrItem.StartsWith("""", StringComparison.Ordinal) OrElse IsFuncRef(astrItem) Then Return False
        Return (astrItem.IndexOf("..", StringComparison.Ordinal) <> -1)
    End Function

    ''' <summary>
    ''' Checks the shape of a function reference used as a range. Without "(", the text must contain
    ''' no ")" and no comma. With "(", the last ")" must end the string and come after "(", and no
    ''' comma may precede "(". Spaces are then removed from the arguments, and every argument after
    ''' the first must be non-empty, so =R(1,,2) fails while =R(1, 2) passes.
    ''' </summary>
    Public Shared Function IsRangeFunc(ByVal astrItem As String) As Boolean
        If astrItem.StartsWith("""", StringComparison.Ordinal) Then Return False

        astrItem = astrItem.Trim()
        If Not IsFuncRef(astrItem) Then
            Return False
        End If

        Dim indexLeft As Integer = astrItem.IndexOf("("c)
        Dim indexRight As Integer = astrItem.LastIndexOf(")"c)
        Dim indexComma As Integer = astrItem.IndexOf(","c)

        If (indexLeft = -1) Then
            If (indexRight <> -1) OrElse (indexComma <> -1) Then
                Return False
            Else
                Return True
            End If
        Else
            If (indexRight <> astrItem.Length - 1) OrElse _
              (indexLeft > indexRight) OrElse _
              (indexComma <> -1) AndAlso (indexLeft > indexComma) Then
                Return False
            End If

            astrItem = astrItem.Substring(indexLeft + 1, indexRight - indexLeft - 1)
            astrItem = astrItem.Replace(" ", "")
            Dim items As String() = astrItem.Split(","c)

            For j As Integer = 1 To items.Length - 1
                If items(j) = String.Empty Then Return False
            Next
        End If

        Return True
    End Function

    ''' <summary>
    ''' Drops the first character, the reference marker, so &amp;Speed gives Speed.
    ''' </summary>
    Public Shared Function GetNameFromRef(ByVal astrItem As String) As String
        Return astrItem.Substring(1)
    End Function

    Public Shared Function MakeConstantString(ByVal astrProperty As String) As String
        Return """" + astrProperty + """"
    End Function

#End Region

#Region " Properties "

    Public WriteOnly Property JitParseRefs() As String()
        Set(ByVal value As String())
            m_JitParseRefs = value
        End Set
    End Property

    Public ReadOnly Property Database() As CZenvitecDatabase
        Get
            Return m_ModelDatabase.Database
        End Get
    End Property

#End Region

#Region " Methods "

    ''' <summary>
    ''' Accepts a relation as a literal only if it starts with none of the basic-table keys.
    ''' Reference-like text is rejected as invalid instead of becoming a constant.
    ''' </summary>
    Public Function ParseConst(ByVal astrRelation As String) As CProcessDepend
        For i As Integer = 0 To m_gBasicTable.m_Items.Length - 1
            If astrRelation.StartsWith( _
                    m_gBasicTable.m_Items(i).strKey, StringComparison.Ordinal) Then

                Return CInvalidDepend.Exemplar
            End If
        Next

        Return New CConstValueDepend(astrRelation)
    End Function

    ''' <summary>
    ''' Main dispatch for one relation; empty text gives CNullDepend. With a current parameter,
    ''' range-like text such as 0..100 is parsed as a range and falls back to a literal if that
    ''' fails. Otherwise the relation is substituted and sent to the first basic-table creator whose
    ''' key it starts with, or to CreateParamProp when none matches.
    ''' </summary>
    Public Function ParseProperty(ByVal astrProperty As String, _
        ByVal astrRelation As String) As CProcessDepend

        astrRelation = astrRelation.Trim()
        If (astrRelation = String.Empty) Then Return CNullDepend.Exemplar
        Dim depend As CProcessDepend = CInvalidDepend.Exemplar
        If (Not m_Parameter Is Nothing) _
          And IsRange(astrRelation) Then

            depend = ParseRange(m_Parameter, astrRelation, "Range")
            If (depend Is CInvalidDepend.Exemplar) Then
                Return ParseConst(astrRelation)
            End If

            Return depend
        End If
        Dim args As String() = _
            New String() {SubstRelation(astrRelation)}

        Dim strNewProp As String = String.Empty
        Dim creator As CreatorDelegate = _
            GetCreator(args(0), m_gBasicTable, strNewProp)

        ' A creator that throws is traced, and the result stays CInvalidDepend.Exemplar.
        Try
            depend = creator(Me, args, m_Parameter, astrProperty, Nothing)
        Catch ex As Exception
            m_Context.TraceException(ex)
        End Try

        Return depend
    End Function

    ''' <summary>
    ''' View properties apply only when abIsViewProperty is set and CViewProperties contains the
    ''' property. They are cached by property;relation without block or caller, and built through
    ''' the VIEWPROPERTY variant creator with no parameter. Every other property goes through the
    ''' ordinary overload.
    ''' </summary>
    Public Function ParseProperty(ByVal astrProperty As String, _
        ByVal astrRelation As String, ByVal abIsViewProperty As Boolean) As CProcessDepend

        If Not abIsViewProperty OrElse Not CViewProperties.Contains(astrProperty) Then
            Return ParseProperty(astrProperty, astrRelation)
        End If

        If (astrRelation = String.Empty) Then Return CNullDepend.Exemplar

        Dim strUniqueKey As String = String.Join(";", New String() {astrProperty, astrRelation})

        Dim depend As CProcessDepend = m_Dependences.GetViewPropertyDepend(strUniqueKey)
        If Not depend Is Nothing Then Return depend

        Dim strNewProp As String = String.Empty
        Dim creator As CreatorDelegate = GetCreator(VIEWPROPERTY, m_gVariantTable, strNewProp)
        depend = creator(Me, New String() {astrRelation}, Nothing, astrProperty, Nothing)
        If depend Is CInvalidDepend.Exemplar Then Return CInvalidDepend.Exemplar

        m_Dependences.AddDepend(strUniqueKey, depend)
        Return depend
    End Function

    ''' <summary>
    ''' Cached per parameter, range text, property, block and caller. A quoted range or a missing
    ''' parameter is invalid, and an empty range gives CNullDepend. Only the SingleDepend of the
    ''' parsed CParamRangeDepends is cached and returned.
    ''' </summary>
    Public Function ParseRange(ByVal aParam As CParameter, _
        ByVal astrRange As String, ByVal astrProperty As String) As CProcessDepend

        If (aParam Is Nothing) OrElse astrRange.StartsWith("""", StringComparison.Ordinal) Then
            Return CInvalidDepend.Exemplar
        ElseIf (astrRange = String.Empty) Then
            Return CNullDepend.Exemplar
        End If

        Dim strUniqueKey As String = _
            String.Join(";", New String() {aParam.Name, astrRange, astrProperty})
        strUniqueKey = GetUniqueKey(strUniqueKey, m_Context.InitialParameter)

        Dim depend As CProcessDepend = m_Dependences.GetParamRangeDepend(strUniqueKey)
        If Not depend Is Nothing Then Return depend

        Dim rangeDepend As New CParamRangeDepends(aParam)
        If Not rangeDepend.Parse(Me, astrRange, astrProperty) Then
            Dim strError As String = _
                String.Format("invalid item {0}", astrRange)

            m_Context.TraceError(aParam, astrProperty, strError)
            Return CInvalidDepend.Exemplar
        End If

        depend = rangeDepend.SingleDepend
        m_Dependences.AddDepend(strUniqueKey, depend)
        Return depend
    End Function

    ''' <summary>
    ''' Reads the range and class columns from the parameter's row, and lets PrepareRangeToParse
    ''' adjust the range for that class before parsing.
    ''' </summary>
    Public Function ParseRange(ByVal aParam As CParameter, _
        ByVal astrProperty As String) As CProcessDepend

        If Not m_ParamTable.IsOpen Then Return CInvalidDepend.Exemplar

        Dim row As Integer = m_ParamTable.Find( _
            "ID", aParam.Name, 0)
        Dim strRange As String = m_ParamTable.GetRange(row)
        Dim strClass As String = m_ParamTable.GetClass(row)
        strRange = CZenvitecParameterTable.PrepareRangeToParse(strRange, strClass)

        Return ParseRange(aParam, strRange, astrProperty)
    End Function

    ''' <summary>
    ''' Resolves one property of a parameter from its parameter-table row, with dedicated paths for
    ''' PARAMCLASS and range properties. Columns for which IsProtocol holds are taken as literals
    ''' through ParseConst; all others are parsed as relations through ParseProperty. A missing row
    ''' or column is traced and returns invalid.
    ''' </summary>
    Public Function ParseParamProp(ByVal aParam As CParameter, _
        ByVal astrProperty As String) As CProcessDepend

        If Not m_ParamTable.IsOpen Then Return CInvalidDepend.Exemplar

        If (astrProperty = "PARAMCLASS") Then
            Return ParseParamClass(aParam)
        ElseIf CParamRangeDepend.IsRangeProperty(astrProperty) Then
            Return ParseRange(aParam, astrProperty)
        End If

        Dim row As Integer = m_ParamTable.Find( _
            "ID", aParam.Name, 0)
        If (row <> -1) AndAlso m_ParamTable.ColExists(astrProperty) Then
            Dim strRelation As String = m_ParamTable.GetItemString(row, astrProperty)
            If IsProtocol(astrProperty) Then
                Return ParseConst(strRelation)
            Else
                Return ParseProperty(astrProperty, strRelation)
            End If
        End If

        Dim strError As String = _
            String.Format("parameter or property not found")
        m_Context.TraceError(aParam, astrProperty, strError)

        Return CInvalidDepend.Exemplar
    End Function

    ''' <summary>
    ''' Entry point for tables parsed outside a block. Without a block context, the device block and
    ''' its parameter table are used, and m_Block is restored afterward. Errors are ignored, so a
    ''' partly failed table is still cached and returned.
    ''' </summary>
    Public Function ParseTable(ByVal aTable As CZenvitecTable, _
        ByVal astrColumn As String, ByVal abIsViewProperty As Boolean) As CZenvitecDependTable

        Dim savedBlock As CBlock = m_Block
        If (m_Block Is Nothing) Then
            m_Block = GetDeviceBlock()
            If (m_Block Is Nothing) Then Return Nothing
            m_ParamTable = OpenContextFreeParamTable(m_Block.Name)
        End If

        Dim depend As CZenvitecDependTable = ParseTable(aTable, astrColumn, abIsViewProperty, True)
        m_Block = savedBlock

        Return depend
    End Function

    ''' <summary>
    ''' Opens a table by name; an unknown name is traced and returns Nothing.
    ''' </summary>
    Public Function ParseTable(ByVal astrTableName As String, _
        ByVal astrColumn As String, ByVal abIsViewProperty As Boolean) As CZenvitecDependTable

        If astrTableName = String.Empty Then Return Nothing

        Dim table As New CZenvitecTable()
        If Not table.Open(m_ModelDatabase, astrTableName) Then
            Dim strError As String = _
                String.Format("Table {0} not found in database {1}", astrTableName, m_ModelDatabase.Name)
            m_Context.TraceError(strError)
            Return Nothing
        End If

        Return ParseTable(table, astrColumn, abIsViewProperty)
    End Function

    ''' <summary>
    ''' Like ParseTable by name, but always in view-property mode and with the current block context
    ''' left unchanged. ParseListClass and ParseParamListClass use it for list source tables.
    ''' </summary>
    Public Function ParseViewPropertyTable(ByVal astrTableName As String) As CZenvitecDependTable

        If astrTableName = String.Empty Then Return Nothing

        Dim table As New CZenvitecTable()
        If Not table.Open(m_ModelDatabase, astrTableName) Then
            Dim strError As String = _
                String.Format("Table {0} not found in database {1}", astrTableName, m_ModelDatabase.Name)
            m_Context.TraceError(strError)
            Return Nothing
        End If

        Return ParseTable(table, String.Empty, True, True)
    End Function

    ''' <summary>
    ''' Always switches to the device block context and clears m_Block afterward, discarding any
    ''' block that was set before.
    ''' </summary>
    Public Function ParseBlockLinkedTable(ByVal aTable As CZenvitecTable) As CZenvitecDependTable
        If (m_Blocks Is Nothing) Then Return Nothing

        m_Block = GetDeviceBlock()
        If (m_Block Is Nothing) Then Return Nothing
        m_ParamTable = OpenContextFreeParamTable(m_Block.Name)

        Dim depend As CZenvitecDependTable = Nothing
        If m_ParamTable.IsOpen Then
            depend = ParseTable(aTable, String.Empty, False, True)
        End If
        m_Block = Nothing
        Return depend
    End Function

    ''' <summary>
    ''' Parses the joined tree table under the device block context, framed as the "groups"
    ''' sub-parse. Unlike ParseTable, it builds a fresh depend table and does not cache it.
    ''' </summary>
    Public Function ParseGroups() As CZenvitecDependTable
        If (m_Groups Is Nothing) Then Return Nothing

        Dim joinedTree As New CZenvitecJoinedTreeTable()
        If Not joinedTree.Open(m_ModelDatabase.Database) Then
            Return Nothing
        End If
        m_Block = GetDeviceBlock()
        If (m_Block Is Nothing) Then Return Nothing

        m_Context.StartSubParse("groups")
        m_ParamTable = OpenContextFreeParamTable(m_Block.Name)

        Dim depend As New CZenvitecDependTable()
        depend.Parse(Me, joinedTree, False)

        m_Context.SubParseCompleted("groups")
        m_Block = Nothing
        Return depend
    End Function

    ''' <summary>
    ''' Builds the dependency grid for one block: one row per tag and one column per property of the
    ''' block's parameter table, with each cell filled by ParseParamProp. Context.Failed reflects
    ''' the cell just parsed. An exception stops the loop, but the partial grid is still returned
    ''' and the block and parameter context are cleared.
    ''' </summary>
    Public Function ParseBlock(ByVal aBlock As CBlock) As CZenvitecDependTable
        m_ParamTable = OpenContextFreeParamTable(aBlock.Name)
        If Not m_ParamTable.IsOpen Then Return Nothing

        m_Block = aBlock
        Dim properties As String() = m_ParamTable.Properties
        Dim depend As New CZenvitecDependTable()
        depend.Create(m_Block.Tags.Count, properties)

        Dim i As Integer = 0
        Try
            m_Context.StartSubParse(aBlock.Name)
            For i = 0 To depend.RowCount - 1
                ' Tag i matches row i because the grid was created with Tags.Count rows.
                m_Parameter = CType(m_Block.Tags(i), CParameter)
                For j As Integer = 0 To depend.ColCount - 1
                    m_Context.PushSource(m_ParamTable, properties(j), m_Parameter)
                    Dim val As CProcessDepend = ParseParamProp(m_Parameter, properties(j))
                    depend.SetDepend(i, j, val)
                    m_Context.Failed = _
                        (val Is CInvalidDepend.Exemplar)

                    m_Context.PopSource()
                Next
            Next
        Catch ex As Exception
        End Try

        m_Block = Nothing
        m_Parameter = Nothing
        m_Context.SubParseCompleted(aBlock.Name)

        Return depend
    End Function

    ''' <summary>
    ''' Parses one relation under the device block. Returns Nothing, not an invalid depend, when the
    ''' device block is missing.
    ''' </summary>
    Public Function JitParse(ByVal astrProprty As String, ByVal astrRelation As String) As CProcessDepend
        m_Block = Me.GetDeviceBlock()
        If (m_Block Is Nothing) Then Return Nothing

        Dim depend As CProcessDepend = Me.ParseProperty(astrProprty, astrRelation)
        m_Block = Nothing
        Return depend
    End Function

    Public Function ParseSeparators() As CZenvitecDependTable

        Dim table As New CZenvitecSeparatorTable()
        If Not table.Open(Me.Database) Then Return Nothing

        Return Me.ParseTable(table, String.Empty, False)
    End Function

    ''' <summary>
    ''' Must run before any group, tree or device-block parsing. The references are stored even when
    ''' False is returned for a missing group or block list.
    ''' </summary>
    Public Function Create(ByVal aGroups As CProcessGroupList, _
        ByVal aBlocks As CProcessBlockList, ByVal aDevBlockName As CProcessKey, _
        ByVal aGlobalData As IMirrorGlobalData) As Boolean

        m_Groups = aGroups
        m_Blocks = aBlocks
        m_DevBlockName = aDevBlockName
        m_GlobalData = aGlobalData

        If (m_Groups Is Nothing) OrElse (m_Blocks Is Nothing) Then
            Return False
        End If

        Return True
    End Function

    Friend ReadOnly Property Context() As CParserContext
        Get
            Return m_Context
        End Get
    End Property

    ''' <summary>
    ''' Requires Create to have supplied the global data.
    ''' </summary>
    Friend ReadOnly Property AppPath() As String
        Get
            Return m_GlobalData.Environment.AppPath
        End Get
    End Property

    ''' <summary>
    ''' The setter hands in another cache, and every later lookup and addition uses it.
    ''' </summary>
    Public Property Dependences() As CParserCollection
        Get
            Return m_Dependences
        End Get
        Set(ByVal value As CParserCollection)
            m_Dependences = value
        End Set
    End Property

    Public Sub CloseModelBase()
        m_ModelDatabase.Close()
    End Sub
#End Region

#Region " IJitDependCreator Members "

    ''' <summary>
    ''' JIT depends are keyed JIT:relation without block or caller, so one relation yields a single
    ''' depend shared across blocks. The CJitDependSource holds the property, the relation and the
    ''' parse provider.
    ''' </summary>
    Private Function CreateJitDepend(ByVal astrName As String, _
      ByVal astrProperty As String, ByVal astrRelation As String) As CProcessJitDepend Implements IJitDependCreator.CreateJitDepend

        Dim strUniqueKey As String = GetUniqueKey("JIT", astrRelation)
        Dim jitDepend As CProcessJitDepend = m_Dependences.GetJitDepend(strUniqueKey)
        If Not jitDepend Is Nothing Then Return jitDepend

        jitDepend = New CProcessJitDepend(astrName, New CJitDependSource(astrProperty, astrRelation, m_ParseProvider))
        m_Dependences.AddDepend(strUniqueKey, jitDepend)
        Return jitDepend
    End Function

    Private ReadOnly Property JitDependences() As System.Collections.Generic.Dictionary(Of String, CProcessJitDepend) Implements IJitDependCreator.Dependences
        Get
            Return m_Dependences.JitDependences
        End Get
    End Property

#End Region

#Region " Constants "

    ''' <summary>
    ''' Builds the four dispatch tables. In the basic table the order matters, because matching is
    ''' by prefix and the first hit wins: MATHFUNCREF precedes FUNCREF, and the &amp;T, &amp;VER.
    ''' and &amp;C markers precede PARAMREF. Unmatched basic relations default to CreateParamProp;
    ''' unmatched property, class and variant names default to CreateInvalid.
    ''' </summary>
    Shared Sub New()
        m_gCreateInvalid = AddressOf CZenvitecDependParser.CreateInvalid

        Dim itemsForBasicTable As TItem() = { _
            New TItem(CONSTVALUE, AddressOf CreateConstant), _
            New TItem(JITDEPEND, AddressOf CreateJitDepend), _
            New TItem(LANGUAGEREF, AddressOf CreateLanguageRef), _
            New TItem(TREEREF, AddressOf CreateTreeRef), _
            New TItem(MATHFUNCREF, AddressOf CreateMathFunction), _
            New TItem(FUNCREF, AddressOf CreateFunction), _
            New TItem(VERREF, AddressOf CreateVersionRef), _
            New TItem(STRUCT, AddressOf CreateStructure), _
            New TItem(CONDITIONREF, AddressOf CreateConditionRef), _
            New TItem(PARAMREF, AddressOf CreateParamRef), _
            New TItem(SELECT_PARAMS, AddressOf CreateSelectParams)}

        Dim itemsForPropTable As TItem() = { _
            New TItem(PARAMVALUE, AddressOf CreateParamValue), _
            New TItem(PARAMCLASS, AddressOf CreateParamClass), _
            New TItem(PARAMLISTCLASS, AddressOf CreateParamListClass), _
            New TItem(COMMPARAM, AddressOf CreateCommParam)}

        ' BITLIST appears in both the class and the variant tables. As a class it routes through
        ' CreateListClass, and ParseListClass then looks the class up again in the variant table,
        ' which selects CreateParamBitList.
        Dim itemsForClassTable As TItem() = { _
            New TItem(CVALUE, AddressOf CreateValueClass), _
            New TItem(CSTRING, AddressOf CreateStringClass), _
            New TItem(CLIST, AddressOf CreateListClass), _
            New TItem(BITLIST, AddressOf CreateListClass), _
            New TItem(CCONTROL, AddressOf CreateControlClass)}

        Dim itemsForVariantTable As TItem() = { _
            New TItem(VIEWPROPERTY, AddressOf CreateViewProperty), _
            New TItem(CPARAMLIST, AddressOf CreateParamComboBox), _
            New TItem(BITLIST, AddressOf CreateParamBitList)}

        Dim bRes As Boolean = _
            CZenvitecDependParser.AddCreators(BASIC, itemsForBasicTable) AndAlso _
            CZenvitecDependParser.AddCreators([PROPERTY], itemsForPropTable) AndAlso _
            CZenvitecDependParser.AddCreators([CLASS], itemsForClassTable) AndAlso _
            CZenvitecDependParser.AddCreators([VARIANT], itemsForVariantTable)

        m_gBasicTable = New TTable(BASIC, itemsForBasicTable, _
            AddressOf CZenvitecDependParser.CreateParamProp, AddressOf CZenvitecDependParser.CompareStartsWith)
        m_gPropTable = New TTable([PROPERTY], itemsForPropTable, _
            AddressOf CZenvitecDependParser.CreateInvalid, AddressOf CZenvitecDependParser.CompareEqual)
        m_gClassTable = New TTable([CLASS], itemsForClassTable, _
            AddressOf CZenvitecDependParser.CreateInvalid, AddressOf CZenvitecDependParser.CompareEqual)
        m_gVariantTable = New TTable([VARIANT], itemsForVariantTable, _
            AddressOf CZenvitecDependParser.CreateInvalid, AddressOf CZenvitecDependParser.CompareEqual)

        ' TTable is a class, so this array holds the four tables themselves. Items that
        ' AddCreators appends or replaces are seen by GetCreator through the fields.
        m_gMapTables = New TTable() {m_gBasicTable, _
            m_gPropTable, m_gClassTable, m_gVariantTable}

        ' Relations that SubstRelation rewrites before dispatch: &ALL_PARAMETERS becomes the tree
        ' reference &T=Start; and &D_PARAMETERS becomes CLASSREF.
        m_gSubstParamRefs = New Hashtable()
        m_gSubstParamRefs.Add(ALL_PARAMETERS, TREEREF + "=Start;")
        m_gSubstParamRefs.Add(D_PARAMETERS, CLASSREF)
    End Sub

#End Region

End Class
