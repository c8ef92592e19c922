' Selects parameters from a block by a single property=value condition and exposes them as a table
' of parameter-value dependences. Parse fills the condition from a #WHERE clause text. Dependences
' runs the selection against the block each time it is read, so the result follows the block's
' current parameters.
Imports ICS.Libraries.Core
Imports ICS.Libraries.ProcessModel
Imports ICS.Libraries.VirtDatabase
Imports MIDETRA.DTM.Model.PrivateFunctions

Public Class CSelectParamsDepend
    Inherits CProcessDepend
    Implements IPrivateFunctionArg

    Public Const WHERECLAUSE As String = "#WHERE"

    Private m_Condition As IProcessObjectSelectCondition = Nothing
    Private m_Block As CBlock = Nothing

    Public Sub New(ByVal aBlock As CBlock)
        m_Block = aBlock
    End Sub

    ''' <summary>
    ''' Copy used by SelfClone: the block is cloned through the provider, while the condition is
    ''' assigned, not cloned, so original and copy share it.
    ''' </summary>
    Protected Sub New(ByVal aDepend As CSelectParamsDepend, _
                    ByVal aProvider As ICloneProvider)
        MyBase.New(aDepend, aProvider)
        m_Block = CType(CCloneProxy.SelfCloneOf(aProvider, aDepend.m_Block), CBlock)
        m_Condition = aDepend.m_Condition
    End Sub

    Public Overrides ReadOnly Property [Name]() As String
        Get
            Return String.Format("{0}", WHERECLAUSE)
        End Get
    End Property

    Public Overrides Function SelfClone(ByVal aProvider As ICloneProvider) As ICloneSource
        Return New CSelectParamsDepend(Me, aProvider)
    End Function

    ''' <summary>
    ''' Builds the text Parse accepts: property Unit and condition kg give "#WHERE Unit=kg".
    ''' </summary>
    Public Shared Function FormatWhereClause(ByVal strProperty As String, ByVal strCondition As String) As String
        Return String.Format("{0} {1}={2}", WHERECLAUSE, strProperty, strCondition)
    End Function

    ''' <summary>
    ''' Requires the #WHERE prefix, removes every occurrence of it, splits on '=' and needs exactly
    ''' two parts. Example: "#WHERE Unit = kg" gives property Unit and condition kg; a condition
    ''' containing '=' fails. On failure the previous condition is kept.
    ''' </summary>
    Public Function Parse(ByVal astrWhere As String) As Boolean
        If Not astrWhere.StartsWith(WHERECLAUSE) Then Return False
        Dim strClause As String = astrWhere.Replace(WHERECLAUSE, String.Empty)
        Dim strArr() As String = strClause.Split(New Char() {"="c})
        If strArr.Length <> 2 Then Return False
        Dim strProperty As String = strArr(0).Trim
        Dim strCondition As String = strArr(1).Trim
        m_Condition = New CParameterSelectCondition(strProperty, strCondition)
        Return True
    End Function

    Public ReadOnly Property FuncArgument() As PrivateFunctions.IFunctionArgumentEx Implements IPrivateFunctionArg.FuncArgument
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Nothing until a Parse has succeeded; otherwise a new one-column table with one row per
    ''' selected parameter, in the order the block returns them.
    ''' </summary>
    Public ReadOnly Property Dependences() As CProcessDependTable Implements IPrivateFunctionArg.Dependences
        Get
            If m_Condition Is Nothing Then Return Nothing
            Dim lstParams As CProcessTagList = m_Block.SelectParameters(m_Condition)
            Dim objDepList As New CZenvitecDependTable
            objDepList.Create(lstParams.Count, 1)
            Dim nValid As Integer = 0
            For nPrm As Integer = 0 To objDepList.RowCount - 1
                Dim pmSelected As CParameter = CType(lstParams(nPrm), CParameter)
                objDepList.SetDepend(nPrm, 0, New CParamValueDepend(pmSelected))
            Next
            Return objDepList
        End Get
    End Property

    Public ReadOnly Property Parameters() As CParameter() Implements IControlingDepend.Parameters
        Get
            Return Nothing
        End Get
    End Property
End Class
