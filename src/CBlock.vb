Imports ICS.Libraries.Core
Imports ICS.Libraries.ProcessModel
Imports ICS.Libraries.VirtDatabase

''' <summary>A block of parameters (the tags of one parameter table).</summary>
Public Class CBlock
    Inherits CProcessBlock

    Public Sub New(ByVal aKey As CProcessKey, ByVal astrType As String)
        MyBase.New(aKey, astrType)
    End Sub

    ''' <summary>Clone constructor; the tags are cloned by Init(ICloneProvider).</summary>
    Protected Sub New(ByVal aBlock As CBlock, ByVal aProvider As ICloneProvider)
        MyBase.New(aBlock)
    End Sub

    Public Function SelectParameters(ByVal aCondition As IProcessObjectSelectCondition) As CProcessTagList
        Return SelectTags(aCondition)
    End Function

    ''' <summary>Registers the controlling parameters of the aspect's parameters; returns how many were added.</summary>
    Public Function BuildControlingParams(ByVal astrAspect As String, ByVal aParamList As CControlingParamList, ByVal anContext As CParameter.eControlingContext) As Integer
        Dim nCount As Integer = 0
        Dim aTags As CProcessTagList = GetAspectTags(astrAspect)
        For i As Integer = 0 To aTags.Count - 1
            Dim aParam As CParameter = TryCast(aTags(i), CParameter)
            If aParam IsNot Nothing Then nCount += aParam.BuildControlingParams(aParamList, anContext)
        Next
        Return nCount
    End Function

End Class

''' <summary>
''' Describes a group (a directory of the tree, id = its tree ID): its items are the tree rows with
''' that Parent ID, by SortID, except directories (child groups). The access classes of the group
''' and of its items are the cells of the property columns (VISIBLE, LOCKED, ...) of the tree.
''' </summary>
Public Class CZenvitecGroupDesc
    Inherits CProcessGroupDesc

    Private ReadOnly m_Tree As CZenvitecTreeTable
    Private ReadOnly m_Items As CZenvitecTreeTable
    Private ReadOnly m_ItemRows As New List(Of Integer)
    Private ReadOnly m_nGroupRow As Integer
    Private ReadOnly m_JitDependCreator As IJitDependCreator

    Private Sub New(ByVal aTree As CZenvitecTreeTable, ByVal astrGroupId As String, ByVal aJitDependCreator As IJitDependCreator)
        MyBase.New(astrGroupId)
        m_JitDependCreator = aJitDependCreator
        m_Tree = aTree
        m_nGroupRow = m_Tree.Find(CZenvitecTable.ID, astrGroupId, 0)
        m_Items = m_Tree.Select(New CSelectEqual(CZenvitecTreeTable.PARENTID, astrGroupId), "SortID")
        For nRow As Integer = 0 To m_Items.RowCount - 1
            If m_Items.GetFromTable(nRow) <> CZenvitecDirectoryTable.DIRECTORY Then m_ItemRows.Add(nRow)
        Next
    End Sub

    ''' <summary>
    ''' The descriptions of the tree's directories, each with its child directories; returns the
    ''' top ones (whose parent is no directory). aJitDependCreator (the parser) parses the access
    ''' classes; without it an access class is taken as it is written.
    ''' </summary>
    Public Shared Function CreateTree(ByVal aModelDatabase As CZenvitecModelDatabase, Optional ByVal aJitDependCreator As IJitDependCreator = Nothing) As List(Of CZenvitecGroupDesc)
        Dim aTree As New CZenvitecJoinedTreeTable()
        Dim aRoots As New List(Of CZenvitecGroupDesc)
        If Not aTree.Open(aModelDatabase.Database) Then Return aRoots
        Dim aDirs As CZenvitecTreeTable = aTree.Select(New CSelectEqual(CZenvitecTreeTable.FROMTABLE, CZenvitecDirectoryTable.DIRECTORY), "SortID")
        Dim aDescs As New Dictionary(Of String, CZenvitecGroupDesc)
        For nRow As Integer = 0 To aDirs.RowCount - 1
            aDescs(aDirs.GetID(nRow)) = New CZenvitecGroupDesc(aTree, aDirs.GetID(nRow), aJitDependCreator)
        Next
        For nRow As Integer = 0 To aDirs.RowCount - 1
            Dim aParent As CZenvitecGroupDesc = Nothing
            If aDescs.TryGetValue(aDirs.GetParentID(nRow), aParent) Then
                aParent.Children.Add(aDescs(aDirs.GetID(nRow)))
            Else
                aRoots.Add(aDescs(aDirs.GetID(nRow)))
            End If
        Next
        Return aRoots
    End Function

    Public ReadOnly Property JitDependCreator() As IJitDependCreator
        Get
            Return m_JitDependCreator
        End Get
    End Property

    Public ReadOnly Property ItemCount() As Integer
        Get
            Return m_ItemRows.Count
        End Get
    End Property

    ''' <summary>The parameter or separator the item shows ("Item ID").</summary>
    Public Function ItemName(ByVal anIndex As Integer) As String
        Return m_Items.GetItemID(m_ItemRows(anIndex))
    End Function

    ''' <summary>"_PARAMETER", "_MAINPARAMETER" or "_SEPARATOR" ("From Table").</summary>
    Public Function ItemType(ByVal anIndex As Integer) As String
        Return m_Items.GetFromTable(m_ItemRows(anIndex))
    End Function

    ''' <summary>The item's key: its tree "ID".</summary>
    Public Function ItemID(ByVal anIndex As Integer) As String
        Return m_Items.GetID(m_ItemRows(anIndex))
    End Function

    Public Function GetItemAccessClass(ByVal anIndex As Integer, ByVal astrProperty As String) As String
        Return m_Items.GetItemString(m_ItemRows(anIndex), astrProperty)
    End Function

    Public Function GetAccessClass(ByVal astrProperty As String) As String
        If m_nGroupRow = -1 Then Return String.Empty
        Return m_Tree.GetItemString(m_nGroupRow, astrProperty)
    End Function

    ''' <summary>
    ''' The key of the parameter in upload lists: order = SortID, parameter = tree ID of its item.
    ''' Nothing when the group has no item of the parameter or the two are no integers.
    ''' </summary>
    Public Function UploadOrder(ByVal astrParamName As String) As CUpDownLoadKey
        For i As Integer = 0 To ItemCount - 1
            If ItemName(i) <> astrParamName OrElse ItemType(i) = CZenvitecSeparatorTable.SEPARATOR Then Continue For
            Dim nOrder, nParam As Integer
            If Not Integer.TryParse(m_Items.GetItemString(m_ItemRows(i), "SortID"), nOrder) OrElse Not Integer.TryParse(ItemID(i), nParam) Then Return Nothing
            Dim aKey As New CUpDownLoadKey()
            aKey.OrderID = nOrder
            aKey.ParamID = nParam
            Return aKey
        Next
        Return Nothing
    End Function

    ''' <summary>The same order as for uploads.</summary>
    Public Function DownloadOrder(ByVal astrParamName As String) As CUpDownLoadKey
        Return UploadOrder(astrParamName)
    End Function

End Class

''' <summary>Describes one parameter: its row of the parameter table and its semantic.</summary>
Public Class CZenvitecParamDesc
    Inherits CProcessTagDesc

    Private ReadOnly m_ParamRows As CZenvitecParameterTable
    Private ReadOnly m_SemanticTable As CZenvitecSemanticTable

    ''' <summary>aSemanticTable may be Nothing (generic blocks).</summary>
    Public Sub New(ByVal aParamRows As CZenvitecParameterTable, ByVal aSemanticTable As CZenvitecSemanticTable)
        m_ParamRows = aParamRows
        m_SemanticTable = aSemanticTable
    End Sub

    ''' <summary>The semantic table's row of the parameter ID; Nothing when there is none.</summary>
    Public Function SemanticDesc() As CZenvitecParamSemanticDesc
        If m_SemanticTable Is Nothing OrElse Not m_SemanticTable.IsOpen OrElse m_ParamRows.RowCount = 0 Then Return Nothing
        Dim nRow As Integer = m_SemanticTable.Find(CZenvitecTable.ID, m_ParamRows.GetID(0), 0)
        If nRow = -1 Then Return Nothing
        Return New CZenvitecParamSemanticDesc(m_SemanticTable, nRow)
    End Function

End Class

''' <summary>A parameter's semantic: Type, Kind, and the other columns as domains with their values.</summary>
Public Class CZenvitecParamSemanticDesc
    Implements IParamSemanticDesc

    Private ReadOnly m_strType As String
    Private ReadOnly m_strKind As String
    Private ReadOnly m_astrDomains As New List(Of String)
    Private ReadOnly m_astrDomainValues As New List(Of String)

    Public Sub New(ByVal aTable As CZenvitecTable, ByVal anRow As Integer)
        m_strType = aTable.GetItemString(anRow, CZenvitecTable.TYPE)
        m_strKind = aTable.GetItemString(anRow, "Kind")
        For nCol As Integer = 0 To aTable.ColCount - 1
            Dim strColumn As String = aTable.GetColName(nCol)
            If strColumn = CZenvitecTable.ID OrElse strColumn = CZenvitecTable.TYPE OrElse strColumn = "Kind" Then Continue For
            m_astrDomains.Add(strColumn)
            m_astrDomainValues.Add(aTable.GetItemString(anRow, nCol))
        Next
    End Sub

    Public ReadOnly Property Type() As String Implements IParamSemanticDesc.Type
        Get
            Return m_strType
        End Get
    End Property

    Public ReadOnly Property Kind() As String Implements IParamSemanticDesc.Kind
        Get
            Return m_strKind
        End Get
    End Property

    Public ReadOnly Property Domains() As String() Implements IParamSemanticDesc.Domains
        Get
            Return m_astrDomains.ToArray()
        End Get
    End Property

    Public ReadOnly Property DomainValues() As String() Implements IParamSemanticDesc.DomainValues
        Get
            Return m_astrDomainValues.ToArray()
        End Get
    End Property

End Class

''' <summary>
''' Hands a block's depend table to its parameters: row i of the table belongs to tag i of the block
''' (the order CZenvitecDependParser.ParseBlock builds it in).
''' </summary>
Public Class CZenvitecParamData
    Inherits CProcessTagData

    Private m_DependTable As CZenvitecDependTable = Nothing

    Public Sub SetDependTable(ByVal aTable As CZenvitecDependTable)
        m_DependTable = aTable
    End Sub

    Public Overrides Function Attach(ByVal aTag As CProcessTag, ByVal anIndex As Integer) As Boolean
        Dim aParam As CParameter = TryCast(aTag, CParameter)
        If aParam Is Nothing OrElse m_DependTable Is Nothing OrElse anIndex < 0 OrElse anIndex >= m_DependTable.RowCount Then Return False
        aParam.Dependences = New CZenvitecDependRecord(m_DependTable, anIndex)
        Return True
    End Function

End Class
