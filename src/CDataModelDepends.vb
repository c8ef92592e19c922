Imports ICS.Libraries.Core
Imports ICS.Libraries.ProcessModel

''' <summary>
''' Base of the depends a private function can take as argument (function, language text, group
''' and group item depends). By default the argument is the depend's value.
''' </summary>
Public Class CDependFuncArg
    Inherits CProcessDepend
    Implements IPrivateFunctionArg

    Public Sub New()
    End Sub

    Public Overridable ReadOnly Property FuncArgument() As PrivateFunctions.IFunctionArgumentEx Implements IPrivateFunctionArg.FuncArgument
        Get
            Return New CValueArgument(Value)
        End Get
    End Property

    Public ReadOnly Property Dependences() As CProcessDependTable Implements IPrivateFunctionArg.Dependences
        Get
            Return Nothing
        End Get
    End Property

    Public Overridable ReadOnly Property Parameters() As CParameter() Implements IControlingDepend.Parameters
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>False when the depend cannot serve as an argument (e.g. its item was not found).</summary>
    Public Overridable ReadOnly Property IsValidArgument() As Boolean
        Get
            Return True
        End Get
    End Property

End Class

''' <summary>A constant from a relation cell; as a function argument it passes its value.</summary>
Public Class CConstValueDepend
    Inherits CConstDepend
    Implements IPrivateFunctionArg

    Public Sub New(ByVal astrValue As String)
        MyBase.New(astrValue)
    End Sub

    Public Sub New(ByVal aValue As CProcessValue)
        MyBase.New(aValue)
    End Sub

    Public ReadOnly Property FuncArgument() As PrivateFunctions.IFunctionArgumentEx Implements IPrivateFunctionArg.FuncArgument
        Get
            Return New CValueArgument(m_Value)
        End Get
    End Property

    Public ReadOnly Property Dependences() As CProcessDependTable Implements IPrivateFunctionArg.Dependences
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property Parameters() As CParameter() Implements IControlingDepend.Parameters
        Get
            Return Nothing
        End Get
    End Property

End Class

''' <summary>
''' A condition reference "&amp;C&lt;id&gt;.Condition": the row of the condition table whose
''' condition holds (the first one) gives the depend in its "Value" column. The parameters the
''' conditions read are told about this depend, so it is resolved again when they are.
''' </summary>
Public Class CConditionDepend
    Inherits CProcessDepend
    Implements IViewPropertySource

    Private m_strRelation As String = String.Empty
    Private m_Table As CZenvitecDependTable = Nothing
    Private m_nCondCol As Integer = -1
    Private m_nValueCol As Integer = -1
    ''' <summary>The parameters whose property the relation gives; resolved again when the row changes.</summary>
    Private m_CtrlParams As New List(Of CParameter)
    Private m_nRow As Integer = -1
    Private m_bResolving As Boolean = False

    Public Sub New()
    End Sub

    Protected Sub New(ByVal aDepend As CConditionDepend, ByVal aProvider As ICloneProvider)
        MyBase.New(aDepend, aProvider)
        m_strRelation = aDepend.m_strRelation
        m_Table = DirectCast(CCloneDependTableProvider.SelfCloneOf(aProvider, aDepend.m_Table), CZenvitecDependTable)
        m_nCondCol = aDepend.m_nCondCol
        m_nValueCol = aDepend.m_nValueCol
        m_CtrlParams = aDepend.m_CtrlParams.ConvertAll(Function(x) DirectCast(CCloneProxy.SelfCloneOf(aProvider, x), CParameter))
        m_nRow = aDepend.m_nRow
    End Sub

    ''' <summary>Opens and parses the context-free copy of the condition table the id names.</summary>
    Public Function Parse(ByVal aParser As CZenvitecDependParser, ByVal aCtrlParam As CParameter, ByVal astrRelation As String, ByVal astrCtrlProperty As String) As Boolean
        ' "&C5.Condition" gives the id "5"; the condition column is always "Condition".
        Dim strId As String = astrRelation.Substring(2).Split("."c)(0).Trim()
        Dim aConditions As New CZenvitecConditionTable()
        Dim nCode As Integer = 1
        Dim strTable As String = String.Empty
        If aConditions.Open(aParser.Database) Then strTable = aConditions.PrepareSourceTable(aParser.Database, strId, nCode)
        ' 0: ready; 3: ready, but without a DEFAULT row.
        If nCode <> 0 AndAlso nCode <> 3 Then
            aParser.Context.TraceError(aCtrlParam, astrCtrlProperty, String.Format("condition {0} not defined", astrRelation))
            Return False
        End If
        m_Table = aParser.ParseTable(strTable, String.Empty, False)
        If m_Table Is Nothing Then Return False
        m_nCondCol = m_Table.GetColIndex(CZenvitecContextFreeConditionTable.CONDITION)
        m_nValueCol = m_Table.GetColIndex(CZenvitecTable.VALUE)
        If m_nCondCol = -1 OrElse m_nValueCol = -1 Then
            aParser.Context.TraceError(aCtrlParam, astrCtrlProperty, String.Format("condition table {0} needs the columns Condition and Value", strTable))
            Return False
        End If
        m_strRelation = astrRelation
        AddCtrlParam(aCtrlParam)
        Return True
    End Function

    ''' <summary>Adds a parameter whose property the relation gives (the parser shares the depend in its block).</summary>
    Friend Sub AddCtrlParam(ByVal aCtrlParam As CParameter)
        If aCtrlParam IsNot Nothing AndAlso Not m_CtrlParams.Contains(aCtrlParam) Then m_CtrlParams.Add(aCtrlParam)
    End Sub

    ''' <summary>The first row whose condition is a non-zero number; -1 when none.</summary>
    Private Function SelectRow() As Integer
        For nRow As Integer = 0 To m_Table.RowCount - 1
            Dim dValue As Double = 0
            Dim aValue As CProcessValue = m_Table.GetDepend(nRow, m_nCondCol).Value
            If aValue.GetConvertValue(dValue) = CVariantValue.eConvertValue.Ok AndAlso dValue <> 0 Then Return nRow
        Next
        Return -1
    End Function

    ''' <summary>Registers with the parameters of the conditions (AddConditionDepend ignores repeats).</summary>
    Private Sub RegisterWithParameters()
        For nRow As Integer = 0 To m_Table.RowCount - 1
            Dim aControling As IControlingDepend = TryCast(m_Table.GetDepend(nRow, m_nCondCol), IControlingDepend)
            If aControling Is Nothing OrElse aControling.Parameters Is Nothing Then Continue For
            For Each aParam As CParameter In aControling.Parameters
                aParam.AddConditionDepend(Me)
            Next
        Next
    End Sub

    Protected Overrides Function GetDepend(ByVal aPrecDepend As CProcessDepend) As CProcessDepend
        If m_Table Is Nothing Then Return CInvalidDepend.Exemplar
        RegisterWithParameters()
        Dim nRow As Integer = SelectRow()
        If nRow = -1 Then Return CNullDepend.Exemplar
        Return m_Table.GetDepend(nRow, m_nValueCol)
    End Function

    ''' <summary>
    ''' Called when a parameter of the conditions is resolved: when another row holds now, the
    ''' controlled parameters are resolved again. Returns 1 when a row holds, else 0.
    ''' </summary>
    Private Function ResolveSource() As Integer Implements IViewPropertySource.Resolve
        If m_Table Is Nothing OrElse m_bResolving Then Return 0
        Dim nRow As Integer = SelectRow()
        Dim bChanged As Boolean = (nRow <> m_nRow)
        m_nRow = nRow
        If bChanged Then
            m_bResolving = True
            Try
                m_CtrlParams.ForEach(Sub(x) x.Resolve())
            Finally
                m_bResolving = False
            End Try
        End If
        Return If(nRow = -1, 0, 1)
    End Function

    Public Overrides ReadOnly Property Name() As String
        Get
            Return "[COND]" & m_strRelation
        End Get
    End Property

End Class

''' <summary>A "&amp;VER.&lt;column&gt;" reference: the depend parsed from that cell of the version row.</summary>
Public Class CVersionDepend
    Inherits CProcessDepend

    Private m_strRelation As String
    Private m_Depend As CProcessDepend

    Public Sub New(ByVal astrRelation As String, ByVal aDepend As CProcessDepend)
        m_strRelation = astrRelation
        m_Depend = aDepend
    End Sub

    Protected Sub New(ByVal aDepend As CVersionDepend, ByVal aProvider As ICloneProvider)
        MyBase.New(aDepend, aProvider)
        m_strRelation = aDepend.m_strRelation
        m_Depend = CCloneDependProvider.SelfCloneOf(aProvider, aDepend.m_Depend)
    End Sub

    Protected Overrides Function GetDepend(ByVal aPrecDepend As CProcessDepend) As CProcessDepend
        Return m_Depend
    End Function

    Public Overrides ReadOnly Property Name() As String
        Get
            Return "[VER]" & m_strRelation
        End Get
    End Property

End Class

''' <summary>"&amp;id.COMMPARAM": the communication item (server key) of a parameter, as text.</summary>
Public Class CCommDepend
    Inherits CProcessTagDepend

    Public Sub New(ByVal aParam As CParameter)
        MyBase.New(aParam)
    End Sub

    Protected Sub New(ByVal aDepend As CCommDepend, ByVal aProvider As ICloneProvider)
        MyBase.New(aDepend, aProvider)
    End Sub

    Protected Overrides Function GetValue(ByVal argValues() As CProcessValue) As CProcessValue
        Return New CProcessValue(DirectCast(m_ProcessTag, CParameter).ResolveServerKey(), TypeCode.String)
    End Function

    Public Overrides ReadOnly Property Name() As String
        Get
            Return "[COMM]" & m_ProcessTag.Name
        End Get
    End Property

End Class

''' <summary>
''' A cell of a view property column (VISIBLE, LOCKED, READ, WRITE): the parameters or tree items
''' listed (comma separated) whose property is switched with the row.
''' </summary>
Public Class CViewPropertyDepend
    Inherits CProcessDepend
    Implements IViewPropertyDepend

    Private m_strProperty As String = String.Empty
    Private m_Targets As New List(Of CProcessDepend)

    Public Sub New()
    End Sub

    Protected Sub New(ByVal aDepend As CViewPropertyDepend, ByVal aProvider As ICloneProvider)
        MyBase.New(aDepend, aProvider)
        m_strProperty = aDepend.m_strProperty
        m_Targets = aDepend.m_Targets.ConvertAll(Function(x) CCloneDependProvider.SelfCloneOf(aProvider, x))
    End Sub

    Public Function Parse(ByVal aParser As CZenvitecDependParser, ByVal astrProperty As String, ByVal astrRelation As String) As Boolean
        m_strProperty = astrProperty
        m_Targets.Clear()
        For Each strTarget As String In CZenvitecDependParser.CSVSplit(astrRelation)
            If strTarget.Trim() = String.Empty Then Continue For
            Dim aDepend As CProcessDepend = aParser.ParseProperty(astrProperty, strTarget)
            If aDepend Is CInvalidDepend.Exemplar Then Return False
            m_Targets.Add(aDepend)
        Next
        Return m_Targets.Count > 0
    End Function

    Public ReadOnly Property [Property]() As String Implements IViewPropertyDepend.[Property]
        Get
            Return m_strProperty
        End Get
    End Property

    ''' <summary>Switches the property of every target that can take it; returns how many did.</summary>
    Public Function SetEnabled(ByVal abValue As Boolean) As Integer
        Dim nCount As Integer = 0
        For Each aTarget As CProcessDepend In m_Targets
            Dim aView As IViewProperty = TryCast(aTarget.Resolve(Nothing), IViewProperty)
            If aView Is Nothing Then Continue For
            aView.SetEnabled(m_strProperty, abValue)
            nCount += 1
        Next
        Return nCount
    End Function

End Class

''' <summary>Collects the distinct parameters that control depends.</summary>
Public Class CControlingParamList

    Private ReadOnly m_Params As New List(Of CParameter)

    Public Function AddParams(ByVal aDepends As CProcessDependList) As Integer
        Dim nCount As Integer = 0
        For i As Integer = 0 To aDepends.Count - 1
            nCount += AddParams(aDepends(i))
        Next
        Return nCount
    End Function

    ''' <summary>Adds the parameters of the record's depends of these properties; returns how many were new.</summary>
    Public Function AddParams(ByVal astrProperties As String(), ByVal aRecord As CZenvitecDependRecord) As Integer
        If aRecord Is Nothing Then Return 0
        Dim nCount As Integer = 0
        For Each strProperty As String In astrProperties
            nCount += AddParams(aRecord.GetDepend(strProperty))
        Next
        Return nCount
    End Function

    Private Function AddParams(ByVal aDepend As CProcessDepend) As Integer
        Dim aControling As IControlingDepend = TryCast(aDepend, IControlingDepend)
        If aControling Is Nothing OrElse aControling.Parameters Is Nothing Then Return 0
        Dim nCount As Integer = 0
        For Each aParam As CParameter In aControling.Parameters
            If aParam Is Nothing OrElse m_Params.Contains(aParam) Then Continue For
            m_Params.Add(aParam)
            nCount += 1
        Next
        Return nCount
    End Function

    Public ReadOnly Property Parameters() As CParameter()
        Get
            Return m_Params.ToArray()
        End Get
    End Property

End Class

Public NotInheritable Class CCloneViewPropertySourceProvider

    Private Sub New()
    End Sub

    ''' <summary>The provider's clone of the source; Nothing stays Nothing.</summary>
    Public Shared Function SelfCloneOf(ByVal aProvider As ICloneProvider, ByVal aSource As IViewPropertySource) As IViewPropertySource
        Return DirectCast(CCloneProxy.SelfCloneOf(aProvider, aSource), IViewPropertySource)
    End Function

End Class
