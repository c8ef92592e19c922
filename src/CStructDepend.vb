' Stands for a named structure: it reads the structure's item IDs from a database table and parses
' the same property once per item. The results are kept as a one-column dependence table exposed
' through Dependences. Parse reports problems through the parser's context.
Imports ICS.Libraries.Core
Imports ICS.Libraries.ProcessModel
Imports ICS.Libraries.VirtDatabase
Imports MIDETRA.DTM.Model.PrivateFunctions

Public Class CStructDepend
    Inherits CProcessDepend
    Implements IPrivateFunctionArg

    Private Const ITEMID As String = "Item ID"
    Private m_DependList As CProcessDependTable = Nothing
    Private m_strName As String = String.Empty

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Copy used by SelfClone; the name is copied and the item table is cloned through the
    ''' provider.
    ''' </summary>
    Protected Sub New(ByVal aDepend As CStructDepend, _
                    ByVal aProvider As ICloneProvider)
        MyBase.New(aDepend, aProvider)
        m_strName = aDepend.m_strName
        m_DependList = CCloneDependTableProvider.SelfCloneOf(aProvider, aDepend.m_DependList)
    End Sub


    Public Overrides ReadOnly Property [Name]() As String
        Get
            Return String.Format("[STRUCT]{0}", m_strName)
        End Get
    End Property

    Public Overrides Function SelfClone(ByVal aProvider As ICloneProvider) As ICloneSource
        Return New CStructDepend(Me, aProvider)
    End Function

    ''' <summary>
    ''' All or nothing: the name and item list are replaced only when every row yields a valid
    ''' dependence. Otherwise the previous values stay and False is returned, after each bad item
    ''' has been traced. Example: three items with one invalid give nValid = 2, not 3, so the result
    ''' is False.
    ''' </summary>
    Public Function Parse(ByVal aParser As CZenvitecDependParser, _
                ByVal aParam As CParameter, _
                ByVal astrStructure As String, _
                ByVal astrProperty As String) As Boolean
        Dim tblStruct As New CZenvitecTable
        If Not tblStruct.Open(aParser.Database, astrStructure) Then
            Dim strError As String = String.Format("structure {0} not defined", astrStructure)
            aParser.Context.TraceError(aParam, astrProperty, strError)
            Return False
        End If
        Dim objDepList As New CZenvitecDependTable
        objDepList.Create(tblStruct.RowCount, 1)
        Dim nValid As Integer = 0
        For nItem As Integer = 0 To objDepList.RowCount - 1
            Dim strItemID As String = tblStruct.GetItemString(nItem, ITEMID)
            Dim aDepend As CProcessDepend = aParser.ParseProperty(astrProperty, strItemID)
            ' An independent result is accepted only when it is itself a private-function
            ' argument; anything else is traced and replaced by the shared invalid exemplar.
            If aDepend.IsIndepend AndAlso Not TypeOf aDepend Is IPrivateFunctionArg Then
                Dim strError As String = String.Format("structure {0} has an invalid argument {1}", astrStructure, strItemID)
                aParser.Context.TraceError(aParam, astrProperty, strError)
                aDepend = CInvalidDepend.Exemplar
            End If
            objDepList.SetDepend(nItem, 0, aDepend)
            ' Compared by reference, so an invalid exemplar returned directly by ParseProperty
            ' also counts as invalid.
            If aDepend IsNot CInvalidDepend.Exemplar Then nValid += 1
        Next
        If nValid <> objDepList.RowCount Then Return False
        m_strName = astrStructure
        m_DependList = objDepList
        Return True
    End Function

    Public ReadOnly Property FuncArgument() As PrivateFunctions.IFunctionArgumentEx Implements IPrivateFunctionArg.FuncArgument
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property Dependences() As CProcessDependTable Implements IPrivateFunctionArg.Dependences
        Get
            Return Me.m_DependList
        End Get
    End Property

    Public ReadOnly Property Parameters() As CParameter() Implements IControlingDepend.Parameters
        Get
            Return Nothing
        End Get
    End Property
End Class
