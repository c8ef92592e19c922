' Adapts a group, a group item with its parameter, and a group item with its separator to the
' argument classes used by functions. Each buffers user edits of tree item flags, and for the
' group also directory flags, in a CArgProperties that stays null until the new value differs from
' the one read at the current user level. Setting a value back to the original resets the buffer
' to null. Detach writes buffered flags back and reports wholeBlock when something changed; the
' item variants add the base class's Detach result. IDs are built by joining parts with ";".
#Region "Imports"

Imports MIDETRA.DTM
Imports MIDETRA.DTM.Model
Imports MIDETRA.DTM.Model.PrivateFunctions
Imports MIDETRA.DTM.PrivateFunctions
Imports TurboDataSet
Imports ICS.Libraries.ProcessModel

#End Region

#Region "CGroupArgument"

''' <summary>
''' Argument for a whole group, whose flags and texts come from the CGroup.
''' </summary>
Public Class CGroupArgument
    Inherits CValueArgument

#Region "Con/Destruction"
    '---------------------------------------------------------------------------
    Public Sub New(ByVal aGroup As CGroup)
        MyBase.New()
        m_Group = aGroup
    End Sub
#End Region

    Public Overrides Function Detach(ByVal astrClient As String) As IFunctionNotify.ftEvent
        ' ftResult becomes wholeBlock when either flag set holds a user change. An unchanged set is
        ' passed as Nothing.
        Dim ftResult As IFunctionNotify.ftEvent = IFunctionNotify.ftEvent.none
        Dim dirFlags As CArgProperties = Nothing
        Dim treeFlags As CArgProperties = Nothing
        If Not m_DirectoryFlags.IsNull Then
            dirFlags = m_DirectoryFlags
            ftResult = IFunctionNotify.ftEvent.wholeBlock
        End If
        If Not m_TreeItemFlags.IsNull Then
            treeFlags = m_TreeItemFlags
            ftResult = IFunctionNotify.ftEvent.wholeBlock
        End If
        ' Nothing is written back when neither flag set changed.
        If (ftResult = IFunctionNotify.ftEvent.wholeBlock) Then m_Group.SetArgProperties(dirFlags, treeFlags, True)
        Return ftResult
    End Function

    Public Overrides ReadOnly Property [Class]() As TArgumentClass
        Get
            Return TArgumentClass.GROUP
        End Get
    End Property

    Public Overrides Property DirectoryFlags() As MIDETRA.DTM.PrivateFunctions.TDirectoryFlags
        Get
            ' A pending user change wins over the stored state.
            If Not m_DirectoryFlags.IsNull Then Return m_DirectoryFlags.DirectoryFlags
            ' get the real state from accessor
            Dim args As New CArgProperties
            ' Only the directory slot is filled, the tree slot is Nothing, and the read uses the
            ' inherited m_nUserLevel.
            m_Group.GetArgProperties(args, Nothing, m_nUserLevel)
            Return args.DirectoryFlags
        End Get
        Set(ByVal Value As MIDETRA.DTM.PrivateFunctions.TDirectoryFlags)
            Dim args As New CArgProperties
            m_Group.GetArgProperties(args, Nothing, m_nUserLevel)
            ' Example: if the stored flags are X, setting Y buffers Y, and setting X afterwards
            ' resets the buffer to null so that Detach writes nothing. Setting X while nothing is
            ' buffered changes nothing.
            If args.DirectoryFlags <> Value Then
                ' User changed flags, save and remember
                m_DirectoryFlags = New CArgProperties(Value)
            ElseIf Not m_DirectoryFlags.IsNull Then
                ' User changed flags back to original value
                m_DirectoryFlags = New CArgProperties
            End If
        End Set
    End Property

    Public Overrides ReadOnly Property ID() As String
        Get
            Dim uniqueID As String = m_Group.GetPropertyString("Item ID")
            ' For a group Id "G1" and Item ID "7", this gives "G1;_DIRECTORY;7".
            Return String.Join(";", New String() {m_Group.Id, "_DIRECTORY", uniqueID})
        End Get
    End Property

    Public Overrides Function GetObjectFromToken(ByVal a_strToken As String) As Object
        Dim value As ICS.Libraries.ProcessModel.CProcessValue = m_Group.GetValueFromTypeKey(a_strToken, "_DIRECTORY")
        ' The comparison is by reference against the shared Empty value, so only that exact
        ' instance maps to Nothing.
        If value Is ICS.Libraries.ProcessModel.CProcessValue.Empty Then Return Nothing
        Return value.ToString()
    End Function

    Public Overrides ReadOnly Property Name() As String
        Get
            Return m_Group.Name
        End Get
    End Property

    Public Overrides Property TreeItemFlags() As MIDETRA.DTM.PrivateFunctions.TTreeItemFlags
        Get
            If Not m_TreeItemFlags.IsNull Then Return m_TreeItemFlags.TreeItemFlags
            ' get the real state from accessor
            Dim args As New CArgProperties
            m_Group.GetArgProperties(Nothing, args, m_nUserLevel)
            Return args.TreeItemFlags
        End Get
        Set(ByVal Value As MIDETRA.DTM.PrivateFunctions.TTreeItemFlags)
            Dim args As New CArgProperties
            m_Group.GetArgProperties(Nothing, args, m_nUserLevel)
            If args.TreeItemFlags <> Value Then
                ' User changed flags, save and remember
                m_TreeItemFlags = New CArgProperties(Value)
            ElseIf Not m_TreeItemFlags.IsNull Then
                ' User changed flags back to original value
                m_TreeItemFlags = New CArgProperties
            End If
        End Set
    End Property

    Public Overrides ReadOnly Property HelpID() As String
        Get
            Return m_Group.GetPropertyString("HelpID")
        End Get
    End Property

#Region "Members"

    Private m_Group As CGroup = Nothing
    ''' <summary>
    ''' A null CArgProperties means no pending change, and both getters and Detach rely on that.
    ''' </summary>
    Private m_DirectoryFlags As New CArgProperties
    Private m_TreeItemFlags As New CArgProperties

#End Region
End Class

#End Region
#Region "CGroupParamArgument"

''' <summary>
''' Argument for a parameter shown as an item of a group, adding group item tree flags to the
''' parameter argument.
''' </summary>
Public Class CGroupParamArgument
    Inherits CParamArgument

#Region "Con/Destruction"

    '---------------------------------------------------------------------------
    Public Sub New(ByVal aGroupItem As CGroupItem, ByVal aParameter As CParameter)
        MyBase.New(aParameter)
        m_GroupItem = aGroupItem
    End Sub

#End Region

    ''' <summary>
    ''' Unlike the group variant, SetArgProperties is called even when nothing changed, with Nothing
    ''' as the flags.
    ''' </summary>
    Public Overrides Function Detach(ByVal astrClient As String) As IFunctionNotify.ftEvent
        Dim ftResult As IFunctionNotify.ftEvent = IFunctionNotify.ftEvent.none
        Dim treeFlags As CArgProperties = Nothing
        If Not m_TreeItemFlags.IsNull Then
            treeFlags = m_TreeItemFlags
            ftResult = IFunctionNotify.ftEvent.wholeBlock
        End If
        m_GroupItem.SetArgProperties(treeFlags, m_nUserLevel)
        ' The flags from the base class's Detach are combined with Or, so a change on either side
        ' yields a non-none result.
        Return (ftResult Or MyBase.Detach(astrClient))
    End Function

    Public Overrides ReadOnly Property [Class]() As MIDETRA.DTM.PrivateFunctions.TArgumentClass
        Get
            ' Adds the GROUPITEM bit to whatever class the base parameter argument reports.
            Return MyBase.Class Or TArgumentClass.GROUPITEM
        End Get
    End Property

    Public Overrides Function GetObjectFromToken(ByVal a_strToken As String) As Object
        ' Values are looked up under the group item's Type as the type key.
        Dim value As ICS.Libraries.ProcessModel.CProcessValue = m_Parameter.GetValueFromTypeKey(a_strToken, m_GroupItem.Type)
        If value Is ICS.Libraries.ProcessModel.CProcessValue.Empty Then Return Nothing
        Return value.ToString()
    End Function

    Public Overrides ReadOnly Property ID() As String
        Get
            ' For example, key "K", type "T" and name "N" give "K;T;N", so the ID depends on the
            ' group item, not on the parameter.
            Return String.Join(";", New String() {m_GroupItem.Key, m_GroupItem.Type, m_GroupItem.Name})
        End Get
    End Property

    ''' <summary>
    ''' Passes straight through to the base implementation.
    ''' </summary>
    Public Overrides Property IconIndex() As Integer
        Get
            Return MyBase.IconIndex
        End Get
        Set(ByVal Value As Integer)
            MyBase.IconIndex = Value
        End Set
    End Property

    Public Overrides Property TreeItemFlags() As MIDETRA.DTM.PrivateFunctions.TTreeItemFlags
        Get
            If Not m_TreeItemFlags.IsNull Then Return m_TreeItemFlags.TreeItemFlags
            ' get the real state from accessor
            Dim args As New CArgProperties
            ' The user level decides which stored state is compared against in the setter below.
            m_GroupItem.GetArgProperties(args, m_nUserLevel)
            Return args.TreeItemFlags
        End Get
        Set(ByVal Value As MIDETRA.DTM.PrivateFunctions.TTreeItemFlags)
            Dim args As New CArgProperties
            m_GroupItem.GetArgProperties(args, m_nUserLevel)
            If args.TreeItemFlags <> Value Then
                ' User changed flags, save and remember
                m_TreeItemFlags = New CArgProperties(Value)
            ElseIf Not m_TreeItemFlags.IsNull Then
                ' User changed flags back to original value
                m_TreeItemFlags = New CArgProperties
            End If
        End Set
    End Property

    Public Overrides ReadOnly Property HelpID() As String
        Get
            ' The help id comes from the item's accessor by item key, not from the parameter.
            Return m_GroupItem.Accessor.GetPropertyString(m_GroupItem.Key, "HelpID")
        End Get
    End Property

#Region "Members"
    Private m_GroupItem As CGroupItem = Nothing
    Private m_TreeItemFlags As New CArgProperties

#End Region

End Class

#End Region
#Region "CGroupSeparatorArgument"

''' <summary>
''' Argument for a separator shown as an item of a group, with the same flag buffering as the
''' parameter variant.
''' </summary>
Public Class CGroupSeparatorArgument
    Inherits CSeparatorArgument

#Region "Con/Destruction"
    Public Sub New(ByVal aGroupItem As CGroupItem, ByVal aSeparator As CSeparator)
        MyBase.New(aSeparator)
        m_GroupItem = aGroupItem
    End Sub
#End Region

    Public Overrides Function Detach(ByVal astrClient As String) As IFunctionNotify.ftEvent
        Dim ftResult As IFunctionNotify.ftEvent = IFunctionNotify.ftEvent.none
        Dim treeFlags As CArgProperties = Nothing
        If Not m_TreeItemFlags.IsNull Then
            treeFlags = m_TreeItemFlags
            ftResult = IFunctionNotify.ftEvent.wholeBlock
        End If
        ' Called even when unchanged, with Nothing, as in the parameter variant.
        m_GroupItem.SetArgProperties(treeFlags, m_nUserLevel)
        Return (ftResult Or MyBase.Detach(astrClient))
    End Function


    Public Overrides ReadOnly Property [Class]() As MIDETRA.DTM.PrivateFunctions.TArgumentClass
        Get
            ' Adds the SEPARATORITEM bit to the base separator class.
            Return MyBase.Class Or TArgumentClass.SEPARATORITEM
        End Get
    End Property

    Public Overrides Function GetObjectFromToken(ByVal a_strToken As String) As Object
        ' Values are looked up on the separator under the group item's Type.
        Dim value As ICS.Libraries.ProcessModel.CProcessValue = m_Separator.GetValueFromTypeKey(a_strToken, m_GroupItem.Type)
        If value Is ICS.Libraries.ProcessModel.CProcessValue.Empty Then Return Nothing
        Return value.ToString()
    End Function

    Public Overrides ReadOnly Property ID() As String
        Get
            ' Built from the group item as Key;Type;Name.
            Return String.Join(";", New String() {m_GroupItem.Key, m_GroupItem.Type, m_GroupItem.Name})
        End Get
    End Property

    Public Overrides Property TreeItemFlags() As MIDETRA.DTM.PrivateFunctions.TTreeItemFlags
        Get
            If Not m_TreeItemFlags.IsNull Then Return m_TreeItemFlags.TreeItemFlags
            ' get the real state from accessor
            Dim args As New CArgProperties
            m_GroupItem.GetArgProperties(args, m_nUserLevel)
            Return args.TreeItemFlags
        End Get
        Set(ByVal Value As MIDETRA.DTM.PrivateFunctions.TTreeItemFlags)
            Dim args As New CArgProperties
            m_GroupItem.GetArgProperties(args, m_nUserLevel)
            ' Same rule as the other setters: a differing value is buffered, and a return to the
            ' stored value clears the buffer.
            If args.TreeItemFlags <> Value Then
                ' User changed flags, save and remember
                m_TreeItemFlags = New CArgProperties(Value)
            ElseIf Not m_TreeItemFlags.IsNull Then
                ' User changed flags back to original value
                m_TreeItemFlags = New CArgProperties
            End If
        End Set
    End Property

    Public Overrides ReadOnly Property HelpID() As String
        Get
            ' Read through the group item's accessor using its key.
            Return m_GroupItem.Accessor.GetPropertyString(m_GroupItem.Key, "HelpID")
        End Get
    End Property


#Region "Members"

    Private m_GroupItem As CGroupItem = Nothing
    Private m_TreeItemFlags As New CArgProperties

#End Region

End Class

#End Region
