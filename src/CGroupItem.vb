' Models one entry of a group, such as a parameter or a separator, together with the view
' properties (visibility, lock, read, write, print, expand) that decide how it behaves for a given
' user level. CGroupItem.Create reads the name, type and key at an index of a CZenvitecGroupDesc
' and has a CGroupItemProperties built from the same index. Later queries combine those item
' properties with the ones the accessor returns for the item's key. CGroupItemProperties and
' CGroupProperties extend CViewProperties with extra named properties, and CGroupProperties takes
' its access classes from the group rather than from an item. Every object copies itself through
' an ICloneProvider.
Imports ICS.Libraries.Core
Imports ICS.Libraries.VirtDatabase
Imports MIDETRA.DTM.Model.DataBinding

Public Class CGroupItem

    ' methods / properties

    Protected Sub New(aAccessor As IGroupItemAccessor)
        MyBase.New()
        ' Only the accessor is set here, so name, key and type stay empty and m_ViewProperties
        ' stays Nothing until Create runs.
        Me.m_ItemAccessor = aAccessor
    End Sub


    ''' <summary>
    ''' The strings are shared as they are, since strings are immutable. The view properties and the
    ''' accessor each go through their own Clone with the same provider.
    ''' </summary>
    Protected Sub New(aItem As CGroupItem, aProvider As ICloneProvider)
        MyBase.New()
        Me.m_strName = aItem.m_strName
        Me.m_strKey = aItem.m_strKey
        Me.m_strType = aItem.m_strType
        Me.m_ViewProperties = CType(aItem.m_ViewProperties.Clone(aProvider), CGroupItemProperties)
        Me.m_ItemAccessor = aItem.m_ItemAccessor.Clone(aProvider)
    End Sub

    ''' <summary>
    ''' A Nothing list gives Nothing and an empty list gives a new empty list. Each element is
    ''' copied through the overridable instance Clone, so derived item types keep their own copy
    ''' logic.
    ''' </summary>
    Public Shared Function Clone(aItems As List(Of CGroupItem), aProvider As ICloneProvider) As List(Of CGroupItem)
        If (aItems Is Nothing) Then
            Return Nothing
        End If
        Dim items As List(Of CGroupItem) = New List(Of CGroupItem)()
        For i As Integer = 0 To aItems.Count - 1
            items.Add(aItems(i).Clone(aProvider))
        Next
        Return items
    End Function

    ''' <summary>
    ''' All three identifiers and the view properties come from the same index of the descriptor.
    ''' Any earlier values are replaced by a fresh CGroupItemProperties instance.
    ''' </summary>
    Public Sub Create(anIndex As Integer, aGroupDesc As CZenvitecGroupDesc)
        Me.m_strName = aGroupDesc.ItemName(anIndex)
        Me.m_strType = aGroupDesc.ItemType(anIndex)
        Me.m_strKey = aGroupDesc.ItemID(anIndex)
        Me.m_ViewProperties = New CGroupItemProperties()
        Me.m_ViewProperties.Create(anIndex, aGroupDesc)
    End Sub


    Public ReadOnly Property Key As String
        Get
            Return m_strKey
        End Get
    End Property

    Public ReadOnly Property Name As String
        Get
            Return m_strName
        End Get
    End Property

    Public ReadOnly Property Type As String
        Get
            Return m_strType
        End Get
    End Property

    Public ReadOnly Property Accessor As IGroupItemAccessor
        Get
            Return m_ItemAccessor
        End Get
    End Property

    ''' <summary>
    ''' Both "_PARAMETER" and "_MAINPARAMETER" count here. IsLocked, IsWriteable, IsReadable and
    ''' IsExecutable test only "_PARAMETER", so a "_MAINPARAMETER" item takes their non-parameter
    ''' results.
    ''' </summary>
    Public ReadOnly Property IsParameter As Boolean
        Get
            If (Type <> "_PARAMETER" AndAlso Type <> "_MAINPARAMETER") Then
                Return False
            End If
            Return True
        End Get
    End Property

    Public ReadOnly Property IsSeparator As Boolean
        Get
            Return (Type = "_SEPARATOR")
        End Get
    End Property

    ''' <summary>
    ''' Gives Nothing when there is no accessor or the type is not a parameter type. Otherwise the
    ''' accessor resolves the parameter by Key.
    ''' </summary>
    Public ReadOnly Property GetParameter As CParameter
        Get
            If (Me.m_ItemAccessor Is Nothing) OrElse (Not Me.IsParameter) Then
                Return Nothing
            End If
            Return Me.m_ItemAccessor.GetParameter(Key)
        End Get
    End Property

    ''' <summary>
    ''' Works like GetParameter, but only for "_SEPARATOR" items.
    ''' </summary>
    Public ReadOnly Property GetSeparator As CSeparator
        Get
            If (Me.m_ItemAccessor Is Nothing) OrElse (Not Me.IsSeparator) Then
                Return Nothing
            End If
            Return Me.m_ItemAccessor.GetSeparator(Key)
        End Get
    End Property

    ''' <summary>
    ''' String.Equals here is ordinal and case-sensitive. Both name and type must match exactly.
    ''' </summary>
    Public Function IsEqual(astrType As String, astrName As String) As Boolean
        If (Not m_strName.Equals(astrName)) OrElse (Not m_strType.Equals(astrType)) Then
            Return False
        End If
        Return True
    End Function

    Public Sub SetEnabled(astrProperty As String, abValue As Boolean)
        If (m_ViewProperties Is Nothing) Then
            Return
        End If
        m_ViewProperties.SetEnabled(astrProperty, abValue)
    End Sub

    ''' <summary>
    ''' The item's own setting (true when it has no view properties) is ANDed with the accessor's
    ''' per-key setting, if the accessor has one. For example, own true and accessor false gives
    ''' false.
    ''' </summary>
    Public Function IsVisible(anUserLevel As Integer) As Boolean
        Dim bVisible As Boolean = True
        If (m_ViewProperties IsNot Nothing) Then
            bVisible = m_ViewProperties.IsVisible(anUserLevel)
        End If
        Dim props As IGroupItemProperties = m_ItemAccessor.GetViewProperties(m_strKey)
        If (props Is Nothing) Then
            Return bVisible
        End If
        If (Not bVisible OrElse Not props.IsVisible) Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Only "_PARAMETER" items can be locked. Here the two sources are ORed: the item is locked if
    ''' either its own properties or the accessor's properties say so.
    ''' </summary>
    Public Function IsLocked(anUserLevel As Integer) As Boolean
        If (Type <> "_PARAMETER") Then
            Return False
        End If

        Dim bLocked As Boolean = False
        If (m_ViewProperties IsNot Nothing) Then
            bLocked = m_ViewProperties.IsLocked(anUserLevel)
        End If
        Dim props As IGroupItemProperties = m_ItemAccessor.GetViewProperties(m_strKey)
        If (props Is Nothing) Then
            Return bLocked
        End If
        If (Not bLocked AndAlso Not props.IsLocked) Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' A non-"_PARAMETER" item is always writeable. For a parameter, its own write flag (default
    ''' true) and the accessor's flag must both allow writing.
    ''' </summary>
    Public Function IsWriteable(anUserLevel As Integer) As Boolean
        If (Type <> "_PARAMETER") Then
            Return True
        End If
        Dim bWriteable As Boolean = True
        If (m_ViewProperties IsNot Nothing) Then
            bWriteable = m_ViewProperties.IsWriteable(anUserLevel)
        End If
        Dim props As IGroupItemProperties = m_ItemAccessor.GetViewProperties(m_strKey)
        If (props Is Nothing) Then
            Return bWriteable
        End If
        If (Not bWriteable OrElse Not props.IsWriteable) Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Has the same shape as IsWriteable, but uses the read flags.
    ''' </summary>
    Public Function IsReadable(anUserLevel As Integer) As Boolean
        If (Type <> "_PARAMETER") Then
            Return True
        End If
        Dim bReadable As Boolean = True
        If (Not m_ViewProperties Is Nothing) Then
            bReadable = m_ViewProperties.IsReadable(anUserLevel)
        End If
        Dim props As IGroupItemProperties = m_ItemAccessor.GetViewProperties(m_strKey)
        If (props Is Nothing) Then
            Return bReadable
        End If
        If (Not bReadable OrElse Not props.IsReadable) Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' The answer comes only from the item's own write flag at this level. The accessor's
    ''' properties are not consulted, and an item with no view properties counts as executable.
    ''' </summary>
    Public Function IsExecutable(anUserLevel As Integer) As Boolean
        If (Type <> "_PARAMETER") Then
            Return False
        End If

        Dim bExecutable As Boolean = True
        If (m_ViewProperties IsNot Nothing) Then
            bExecutable = m_ViewProperties.IsWriteable(anUserLevel)
        End If
        Return bExecutable
    End Function

    ''' <summary>
    ''' Only the item's own PRINTABLE property is used. It defaults to true when the item has no
    ''' view properties.
    ''' </summary>
    Public Function IsPrintable(anUserLevel As Integer) As Boolean
        Dim bPrintable As Boolean = True
        If (m_ViewProperties IsNot Nothing) Then
            bPrintable = m_ViewProperties.IsPrintable(anUserLevel)
        End If
        Return bPrintable
    End Function

    ''' <summary>
    ''' When PRINTABLE is explicitly defined, its value decides. Otherwise the result falls back to
    ''' IsVisible, so an undefined print setting on a hidden item gives false.
    ''' </summary>
    Public Function IsVrintable(anUserLevel As Integer) As Boolean
        Dim bPrintable As Boolean = True
        Dim bIsDefault As Boolean = False
        If (m_ViewProperties IsNot Nothing) Then
            bPrintable = m_ViewProperties.IsPrintable(anUserLevel, bIsDefault)
        End If
        If (Not bIsDefault) Then
            Return bPrintable
        End If
        Return IsVisible(anUserLevel)
    End Function

    ''' <summary>
    ''' Pushes the four flags into the item's own view properties for this user level. A flag is
    ''' written only when it differs from the current value, using the property names VISIBLE,
    ''' LOCKED, READ and WRITE. Nothing happens if either side is Nothing.
    ''' </summary>
    Public Sub SetArgProperties(aArgProperties As CArgProperties, anUserLevel As Integer)
        If (m_ViewProperties Is Nothing) Then
            Return
        End If
        If (aArgProperties Is Nothing) Then
            Return
        End If
        If (aArgProperties.Visible <> m_ViewProperties.IsVisible(anUserLevel)) Then
            m_ViewProperties.SetEnabled("VISIBLE", aArgProperties.Visible, anUserLevel)
        End If
        If (aArgProperties.Locked <> m_ViewProperties.IsLocked(anUserLevel)) Then
            m_ViewProperties.SetEnabled("LOCKED", aArgProperties.Locked, anUserLevel)
        End If
        If (aArgProperties.Readable <> m_ViewProperties.IsReadable(anUserLevel)) Then
            m_ViewProperties.SetEnabled("READ", aArgProperties.Readable, anUserLevel)
        End If
        If (aArgProperties.Writeable <> m_ViewProperties.IsWriteable(anUserLevel)) Then
            m_ViewProperties.SetEnabled("WRITE", aArgProperties.Writeable, anUserLevel)
        End If
    End Sub

    ''' <summary>
    ''' Copies only the item's own flags, not the accessor's. The argument is left untouched if
    ''' either side is Nothing.
    ''' </summary>
    Public Sub GetArgProperties(aArgProperties As CArgProperties, anUserLevel As Integer)
        If (m_ViewProperties Is Nothing) Then
            Return
        End If
        If (aArgProperties Is Nothing) Then
            Return
        End If
        aArgProperties.Visible = m_ViewProperties.IsVisible(anUserLevel)
        aArgProperties.Locked = m_ViewProperties.IsLocked(anUserLevel)
        aArgProperties.Readable = m_ViewProperties.IsReadable(anUserLevel)
        aArgProperties.Writeable = m_ViewProperties.IsWriteable(anUserLevel)
    End Sub

    ''' <summary>
    ''' The lock check comes first. Non-parameters are then editable, while a parameter also needs a
    ''' resolvable CParameter whose Style is not 0.
    ''' </summary>
    Public Function IsEditable(anUserLevel As Integer) As Boolean
        If (IsLocked(anUserLevel)) Then
            Return False
        End If
        If (Not IsParameter) Then
            Return True
        End If
        Dim param As CParameter = GetParameter
        If (param Is Nothing) Then
            Return False
        End If
        If (param.Style = 0) Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Derived classes override this so the shared list Clone produces copies of the right type.
    ''' </summary>
    Public Overridable Function Clone(aProvider As ICloneProvider) As CGroupItem
        Return New CGroupItem(Me, aProvider)
    End Function

    ' data

    Private m_strName As String = String.Empty
    Private m_strKey As String = String.Empty
    Private m_strType As String = String.Empty
    ''' <summary>
    ''' Stays Nothing until Create or the copy constructor sets it. Every use of it except the copy
    ''' constructor's is guarded against Nothing.
    ''' </summary>
    Private m_ViewProperties As CGroupItemProperties = Nothing
    Private m_ItemAccessor As IGroupItemAccessor = Nothing
End Class

''' <summary>
''' Item-level view properties: the four base CViewProperties entries plus PRINTABLE.
''' </summary>
Public Class CGroupItemProperties
    Inherits CViewProperties

    ' types

    Friend Enum eGroupItemProperty
        ''' <summary>
        ''' The value 4 is the position of "PRINTABLE" in GROUPITEMPROPERTIES and GROUPITEMDEFAULTS.
        ''' All three must stay aligned.
        ''' </summary>
        vcpPrintable = 4
    End Enum

    ' constants

    Public Shared ReadOnly GROUPITEMPROPERTIES As String() = { _
        CViewProperties.PROPERTIES(0), _
        CViewProperties.PROPERTIES(1), _
        CViewProperties.PROPERTIES(2), _
        CViewProperties.PROPERTIES(3), _
        "PRINTABLE"}

    ''' <summary>
    ''' This array runs parallel to GROUPITEMPROPERTIES, one default per name. PRINTABLE defaults to
    ''' true.
    ''' </summary>
    Protected Shared ReadOnly GROUPITEMDEFAULTS As Boolean() = { _
        CViewProperties.VIEWDEFAULTS(0), _
        CViewProperties.VIEWDEFAULTS(1), _
        CViewProperties.VIEWDEFAULTS(2), _
        CViewProperties.VIEWDEFAULTS(3), _
        True}


    ' methods / properties

    Public Sub New()
        MyBase.New()
    End Sub


    Protected Sub New(aProperty As CGroupItemProperties, aProvider As ICloneProvider)
        MyBase.New(aProperty, aProvider)
    End Sub

    ''' <summary>
    ''' Gives CTriState.NULL when no property object exists in the PRINTABLE slot.
    ''' </summary>
    Protected Function Printable(anUserLevel As Integer) As CTriState
        Dim vp As CViewProperty = GetViewProperty(eGroupItemProperty.vcpPrintable)
        If (vp Is Nothing) Then
            Return CTriState.NULL
        End If
        Return vp.GetState(anUserLevel)
    End Function


    Protected Overrides ReadOnly Property PropertyNames As String()
        Get
            Return GROUPITEMPROPERTIES
        End Get
    End Property

    Protected Overrides ReadOnly Property PropertyDefaults As Boolean()
        Get
            Return GROUPITEMDEFAULTS
        End Get
    End Property

    ''' <summary>
    ''' Resizes m_Properties to one slot per name (five here). For each name, the descriptor
    ''' supplies the access class for this item index and that property, and the property is built
    ''' through the descriptor's JitDependCreator.
    ''' </summary>
    Public Sub Create(anIndex As Integer, aGroupDesc As CZenvitecGroupDesc)
        Dim vpc As IJitDependCreator
        Dim aAccessClass As String
        Dim aType As String

        ' create properties
        Dim aTypes As String() = PropertyNames
        ReDim m_Properties(aTypes.Length - 1)

        ' Do for all types
        vpc = aGroupDesc.JitDependCreator
        For index As Integer = 0 To aTypes.Length - 1
            aType = aTypes(index)
            aAccessClass = aGroupDesc.GetItemAccessClass(anIndex, aType)
            m_Properties(index) = CreateViewProperty(vpc, aAccessClass, aType)
        Next
    End Sub

    ''' <summary>
    ''' Only an explicit false blocks printing. Both NULL and true give true.
    ''' </summary>
    Public Function IsPrintable(anUserLevel As Integer) As Boolean
        Dim prop As CTriState = Printable(anUserLevel)
        If prop.IsFalse Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' abIsDefault is set to true when the PRINTABLE property has no explicit definition.
    ''' IsVrintable uses this flag.
    ''' </summary>
    Public Function IsPrintable(anUserLevel As Integer, ByRef abIsDefault As Boolean) As Boolean
        Dim vp As CViewProperty = GetViewProperty(eGroupItemProperty.vcpPrintable)
        abIsDefault = Not vp.IsDefined
        Return IsPrintable(anUserLevel)
    End Function


    Public Overrides Function Clone(aProvider As ICloneProvider) As CViewProperties
        Return New CGroupItemProperties(Me, aProvider)
    End Function

End Class

''' <summary>
''' Group-level view properties: the four base entries plus EXPANDED at 4 and PRINTABLE at 5. The
''' enum and both arrays must stay in this order.
''' </summary>
Public Class CGroupProperties
    Inherits CViewProperties

    ' types

    Friend Enum eGroupProperty
        vcpExpanded = 4
        vcpPrintable = 5
    End Enum

    ' constants

    Public Shared ReadOnly GROUPPROPERTIES As String() = { _
        CViewProperties.PROPERTIES(0), _
        CViewProperties.PROPERTIES(1), _
        CViewProperties.PROPERTIES(2), _
        CViewProperties.PROPERTIES(3), _
        "EXPANDED", _
        "PRINTABLE"}

    ''' <summary>
    ''' This array runs parallel to GROUPPROPERTIES: EXPANDED defaults to false and PRINTABLE to
    ''' true.
    ''' </summary>
    Protected Shared ReadOnly GROUPDEFAULTS As Boolean() = { _
        CViewProperties.VIEWDEFAULTS(0), _
        CViewProperties.VIEWDEFAULTS(1), _
        CViewProperties.VIEWDEFAULTS(2), _
        CViewProperties.VIEWDEFAULTS(3), _
        False, _
        True}

    ' methods / properties

    Public Sub New()
        MyBase.New()
    End Sub

    Protected Sub New(aProperty As CGroupProperties, aProvider As ICloneProvider)
        MyBase.New(aProperty, aProvider)
    End Sub

    Protected Function Expanded(anUserLevel As Integer) As CTriState
        Dim vp As CViewProperty = Me.GetViewProperty(eGroupProperty.vcpExpanded)
        If (vp Is Nothing) Then
            Return CTriState.NULL
        End If
        Return vp.GetState(anUserLevel)
    End Function

    Protected Function Printable(anUserLevel As Integer) As CTriState
        Dim vp As CViewProperty = Me.GetViewProperty(eGroupProperty.vcpPrintable)
        If (vp Is Nothing) Then
            Return CTriState.NULL
        End If
        Return vp.GetState(anUserLevel)
    End Function


    Protected Overrides ReadOnly Property PropertyNames As String()
        Get
            Return GROUPPROPERTIES
        End Get
    End Property

    Protected Overrides ReadOnly Property PropertyDefaults As Boolean()
        Get
            Return GROUPDEFAULTS
        End Get
    End Property

    ''' <summary>
    ''' Works like the item version, except that the access class comes from the group itself
    ''' through GetAccessClass rather than from one item index.
    ''' </summary>
    Public Sub Create(aGroupDesc As CZenvitecGroupDesc)
        Dim vpc As IJitDependCreator
        Dim aAccessClass As String
        Dim aType As String

        ' create properties
        Dim aTypes As String() = PropertyNames
        ReDim m_Properties(aTypes.Length - 1)

        ' Do for all types
        vpc = aGroupDesc.JitDependCreator
        For index As Integer = 0 To aTypes.Length - 1
            aType = aTypes(index)
            aAccessClass = aGroupDesc.GetAccessClass(aType)
            m_Properties(index) = CreateViewProperty(vpc, aAccessClass, aType)
        Next
    End Sub

    ''' <summary>
    ''' Only an explicit false collapses the group. A NULL state, such as a missing property object,
    ''' gives true.
    ''' </summary>
    Public Function IsExpanded(anUserLevel As Integer) As Boolean
        Dim prop As CTriState = Expanded(anUserLevel)
        If Not prop.IsFalse Then
            Return True
        End If
        Return False
    End Function

    Public Function IsPrintable(anUserLevel As Integer) As Boolean
        Dim prop As CTriState = Printable(anUserLevel)
        If prop.IsFalse Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' abIsDefault reports whether PRINTABLE is undefined. The returned value is the same as from
    ''' the single-argument overload.
    ''' </summary>
    Public Function IsPrintable(anUserLevel As Integer, ByRef abIsDefault As Boolean) As Boolean
        Dim vp As CViewProperty = GetViewProperty(eGroupProperty.vcpPrintable)
        abIsDefault = Not vp.IsDefined
        Return IsPrintable(anUserLevel)
    End Function


    Public Overrides Function Clone(aProvider As ICloneProvider) As CViewProperties
        Return New CGroupProperties(Me, aProvider)
    End Function

End Class
