' Stand-in for the outside library ICS.Libraries.ProcessModel (not available): blocks (the tags of
' one parameter table, sorted into aspects), groups (the tree over the aspects) and the
' descriptions the process model builds them from.

Imports ICS.Libraries.Core

Namespace ICS.Libraries.ProcessModel

    ''' <summary>The tags of one block and their aspects (aspect name -> tag names).</summary>
    Public Class CProcessBlock
        Inherits CClonable

        Private ReadOnly m_Key As CProcessKey
        Private ReadOnly m_strType As String
        Private m_Tags As New CProcessTagList()
        Private ReadOnly m_Aspects As Dictionary(Of String, List(Of String))

        Public Sub New(ByVal aKey As CProcessKey, ByVal astrType As String)
            m_Key = If(aKey, CProcessKey.cEmptyKey)
            m_strType = If(astrType, String.Empty)
            m_Aspects = New Dictionary(Of String, List(Of String))
        End Sub

        ''' <summary>Copy constructor; tags are shared until Init(ICloneProvider) clones them.</summary>
        Protected Sub New(ByVal aBlock As CProcessBlock)
            m_Key = aBlock.m_Key
            m_strType = aBlock.m_strType
            m_Tags = aBlock.m_Tags
            m_Aspects = aBlock.m_Aspects
        End Sub

        Protected Overrides Function Init(ByVal aProvider As ICloneProvider) As Boolean
            If Not MyBase.Init(aProvider) Then Return False
            Dim aTags As New CProcessTagList()
            For i As Integer = 0 To m_Tags.Count - 1
                aTags.Add(m_Tags(i).Clone(aProvider))
            Next
            m_Tags = aTags
            Return True
        End Function

        Public ReadOnly Property Key As CProcessKey
            Get
                Return m_Key
            End Get
        End Property

        ''' <summary>The block name (the key's name).</summary>
        Public ReadOnly Property Name As String
            Get
                Return m_Key.Name
            End Get
        End Property

        ''' <summary>The block type, the name of its description.</summary>
        Public ReadOnly Property Type As String
            Get
                Return m_strType
            End Get
        End Property

        ''' <summary>The tags in the order of the block description.</summary>
        Public ReadOnly Property Tags As CProcessTagList
            Get
                Return m_Tags
            End Get
        End Property

        Public Function FindTag(ByVal astrName As String) As Integer
            Return m_Tags.Find(astrName)
        End Function

        ''' <summary>The tag with that name, Nothing when there is none.</summary>
        Public Function GetTag(ByVal astrName As String) As CProcessTag
            Dim nIndex As Integer = m_Tags.Find(astrName)
            If nIndex = -1 Then Return Nothing
            Return m_Tags(nIndex)
        End Function

        ''' <summary>The block's tags of the aspect, in the aspect's order; empty for an unknown aspect.</summary>
        Public Function GetAspectTags(ByVal astrAspect As String) As CProcessTagList
            Dim aList As New CProcessTagList()
            Dim aNames As List(Of String) = Nothing
            If astrAspect Is Nothing OrElse Not m_Aspects.TryGetValue(astrAspect, aNames) Then Return aList
            For Each strName As String In aNames
                Dim aTag As CProcessTag = GetTag(strName)
                If aTag IsNot Nothing Then aList.Add(aTag)
            Next
            Return aList
        End Function

        Public Function HasAspect(ByVal astrAspect As String) As Boolean
            Return astrAspect IsNot Nothing AndAlso m_Aspects.ContainsKey(astrAspect)
        End Function

        ''' <summary>The tags the condition selects (all for an empty condition).</summary>
        Public Function SelectTags(ByVal aCondition As IProcessObjectSelectCondition) As CProcessTagList
            Dim aList As New CProcessTagList()
            For i As Integer = 0 To m_Tags.Count - 1
                If CProcessSelectAnd.IsNone(aCondition) OrElse aCondition.Execute(m_Tags(i)) Then aList.Add(m_Tags(i))
            Next
            Return aList
        End Function

        Friend Sub AddTag(ByVal aTag As CProcessTag)
            m_Tags.Add(aTag)
        End Sub

        Friend Sub AddAspect(ByVal astrAspect As String, ByVal aTagNames As List(Of String))
            m_Aspects(astrAspect) = aTagNames
        End Sub
    End Class

    Public Class CProcessBlockList
        Inherits List(Of CProcessBlock)

        ''' <summary>The index of the block whose key text (CProcessKey.ToString) is astrKey, -1 when none.</summary>
        Public Overloads Function Find(ByVal astrKey As String) As Integer
            Return FindIndex(Function(x) x.Key.Key = astrKey)
        End Function

        Public Function GetBlock(ByVal aKey As CProcessKey) As CProcessBlock
            Dim nIndex As Integer = Find(aKey.Key)
            If nIndex = -1 Then Return Nothing
            Return Me(nIndex)
        End Function
    End Class

    ''' <summary>The block types and keys of a process model.</summary>
    Public MustInherit Class CProcessBlockTable
        Protected Sub New()
        End Sub

        Public MustOverride Sub Close()
        Public MustOverride Function [New]() As Boolean
        Public MustOverride Function Open() As Boolean
        Public MustOverride Function Save() As Boolean
        Public MustOverride Function AddBlockInfo(ByVal aBlockKey As CProcessKey, ByVal astrType As String) As Boolean
        Public MustOverride ReadOnly Property BlockCount As Integer
        Public MustOverride Sub GetBlockInfo(ByVal anIndex As Integer, ByRef aBlockKey As CProcessKey, ByRef astrType As String)
    End Class

    ''' <summary>Describes the tags and aspects of one block type (Open(type) first).</summary>
    Public MustInherit Class CProcessBlockDesc
        Protected Sub New()
        End Sub

        Public MustOverride Sub Close()
        Public MustOverride Function Open(ByVal astrBlockType As String) As Boolean
        Public MustOverride ReadOnly Property TagCount As Integer
        Public MustOverride Function GetTagName(ByVal anIndex As Integer) As String
        Public MustOverride Function GetTagDesc(ByVal anIndex As Integer) As CProcessTagDesc
        Public MustOverride Function GetTagDesc(ByVal astrName As String) As CProcessTagDesc
        Public MustOverride ReadOnly Property AspectCount As Integer
        Public MustOverride Function GetAspectName(ByVal anIndex As Integer) As String
        Public MustOverride Function GetAspectDesc(ByVal anIndex As Integer) As CProcessAspectDesc
        Public MustOverride ReadOnly Property EventCount As Integer
        Public MustOverride Function GetEventName(ByVal anIndex As Integer) As String
        Public MustOverride Function GetEventDesc(ByVal anIndex As Integer) As CProcessAspectDesc
    End Class

    ''' <summary>An aspect: a named, ordered set of tag names of a block.</summary>
    Public MustInherit Class CProcessAspectDesc
        Protected Sub New()
        End Sub

        Public MustOverride ReadOnly Property AspectName As String
        Public MustOverride ReadOnly Property TagCount As Integer
        Public MustOverride Function GetTagName(ByVal anIndex As Integer) As String
    End Class

    ''' <summary>The data of the blocks: Select(key) picks a block, CreateTagData gives data for its tags.</summary>
    Public MustInherit Class CProcessBlockData
        Protected Sub New()
        End Sub

        Public MustOverride Function [Select](ByVal aBlockKey As CProcessKey) As Boolean
        Public MustOverride ReadOnly Property Text As String
        Public MustOverride Function CreateTagData() As CProcessTagData
    End Class

    ''' <summary>Describes a group: its id (the aspect it shows) and its child groups.</summary>
    Public Class CProcessGroupDesc
        Private ReadOnly m_strId As String
        Private ReadOnly m_Children As New List(Of CProcessGroupDesc)

        Public Sub New(ByVal astrId As String)
            m_strId = If(astrId, String.Empty)
        End Sub

        Public Overridable ReadOnly Property Id As String
            Get
                Return m_strId
            End Get
        End Property

        Public ReadOnly Property Children As List(Of CProcessGroupDesc)
            Get
                Return m_Children
            End Get
        End Property

        ''' <summary>Set when the description stands for a clone.</summary>
        Public Property CloneProvider As ICloneProvider
    End Class

    ''' <summary>
    ''' A node of the group tree: the blocks that hold tags of its aspect (the group id) and its
    ''' child groups. The process model sets the blocks, then calls Init(CProcessGroupDesc).
    ''' </summary>
    Public Class CProcessGroup
        Inherits CMessageHandler

        Private m_strId As String = String.Empty
        Protected m_Blocks As New CProcessBlockList()
        Private m_Children As New List(Of CProcessGroup)

        Public Sub New()
        End Sub

        ''' <summary>Copy constructor; blocks and children are shared until Init(ICloneProvider) clones them.</summary>
        Public Sub New(ByVal aGroup As CProcessGroup)
            m_strId = aGroup.m_strId
            m_Blocks = aGroup.m_Blocks
            m_Children = aGroup.m_Children
        End Sub

        Protected Overrides Function Init(ByVal aProvider As ICloneProvider) As Boolean
            If Not MyBase.Init(aProvider) Then Return False
            Dim aBlocks As New CProcessBlockList()
            For Each aBlock As CProcessBlock In m_Blocks
                aBlocks.Add(DirectCast(CCloneProxy.SelfCloneOf(aProvider, aBlock), CProcessBlock))
            Next
            m_Blocks = aBlocks
            m_Children = m_Children.ConvertAll(Function(x) DirectCast(CCloneProxy.SelfCloneOf(aProvider, x), CProcessGroup))
            Return True
        End Function

        Protected Overridable Overloads Function Init(ByVal aGroupDesc As CProcessGroupDesc) As Boolean
            If aGroupDesc Is Nothing Then Return False
            m_strId = aGroupDesc.Id
            Return True
        End Function

        Public ReadOnly Property Id As String
            Get
                Return m_strId
            End Get
        End Property

        Public ReadOnly Property Key As CProcessKey
            Get
                Return New CProcessKey(m_strId, String.Empty, String.Empty)
            End Get
        End Property

        Public ReadOnly Property Blocks As CProcessBlockList
            Get
                Return m_Blocks
            End Get
        End Property

        Public ReadOnly Property ChildCount As Integer
            Get
                Return m_Children.Count
            End Get
        End Property

        Public Function GetChild(ByVal anIndex As Integer) As CProcessGroup
            Return m_Children(anIndex)
        End Function

        Friend Function Build(ByVal aGroupDesc As CProcessGroupDesc, ByVal aBlocks As CProcessBlockList) As Boolean
            m_Blocks = New CProcessBlockList()
            If aBlocks IsNot Nothing Then m_Blocks.AddRange(aBlocks.FindAll(Function(x) x.HasAspect(aGroupDesc.Id)))
            Return Init(aGroupDesc)
        End Function

        Friend Sub AddChild(ByVal aGroup As CProcessGroup)
            m_Children.Add(aGroup)
        End Sub
    End Class

    Public Class CProcessGroupList
        Inherits List(Of CProcessGroup)

        ''' <summary>The group whose id is the key's text, Nothing when none.</summary>
        Public Function GetGroup(ByVal aKey As CProcessKey) As CProcessGroup
            Return Find(Function(x) x.Key.Key = aKey.Key)
        End Function
    End Class

End Namespace
