Imports ICS.Libraries.Core
Imports ICS.Libraries.ProcessModel

''' <summary>
''' A set of view properties (flags) by index, named by PropertyNames. A flag is either set
''' explicitly (SetEnabled), given per user level by an access class, or unset; an unset flag
''' reads as NULL and counts as its PropertyDefaults entry.
''' </summary>
Public Class CViewProperties

    ''' <summary>Indices of the four base properties in PROPERTIES.</summary>
    Public Enum eProperty
        Visible = 0
        Locked = 1
        Read = 2
        Write = 3
    End Enum

    Public Shared ReadOnly PROPERTIES As String() = {"VISIBLE", "LOCKED", "READ", "WRITE"}
    Public Shared ReadOnly VIEWDEFAULTS As Boolean() = {True, False, True, True}

    Protected m_Properties As CViewProperty() = New CViewProperty() {}

    Public Sub New()
    End Sub

    Protected Sub New(ByVal aProperty As CViewProperties, ByVal aProvider As ICloneProvider)
        m_Properties = Array.ConvertAll(aProperty.m_Properties, Function(x) If(x Is Nothing, Nothing, x.Clone(aProvider)))
    End Sub

    Protected Overridable ReadOnly Property PropertyNames() As String()
        Get
            Return PROPERTIES
        End Get
    End Property

    Protected Overridable ReadOnly Property PropertyDefaults() As Boolean()
        Get
            Return VIEWDEFAULTS
        End Get
    End Property

    Public Overridable Function Clone(ByVal aProvider As ICloneProvider) As CViewProperties
        Return New CViewProperties(Me, aProvider)
    End Function

    ''' <summary>True when the name is one of the base view properties.</summary>
    Public Shared Function Contains(ByVal astrPropertyName As String) As Boolean
        Return Array.IndexOf(PROPERTIES, astrPropertyName) <> -1
    End Function

    ''' <summary>One unset property per name.</summary>
    Public Sub Create()
        m_Properties = Array.ConvertAll(PropertyNames, Function(x) New CViewProperty())
    End Sub

    ''' <summary>Without a creator the access class is taken as it is written.</summary>
    Protected Function CreateViewProperty(ByVal aCreator As IJitDependCreator, ByVal astrAccessClass As String, ByVal astrProperty As String) As CViewProperty
        If aCreator Is Nothing Then Return New CViewProperty(New CConstDepend(astrAccessClass))
        Return New CViewProperty(aCreator, astrAccessClass)
    End Function

    ''' <summary>Nothing for an index without a property.</summary>
    Protected Function GetViewProperty(ByVal anIndex As Integer) As CViewProperty
        If anIndex < 0 OrElse anIndex >= m_Properties.Length Then Return Nothing
        Return m_Properties(anIndex)
    End Function

    Private Function GetState(ByVal anIndex As Integer, ByVal anUserLevel As Integer) As CTriState
        Dim aProperty As CViewProperty = GetViewProperty(anIndex)
        If aProperty Is Nothing Then Return CTriState.NULL
        Return aProperty.GetState(anUserLevel)
    End Function

    Private Function IsEnabled(ByVal anIndex As Integer, ByVal anUserLevel As Integer) As Boolean
        Dim aState As CTriState = GetState(anIndex, anUserLevel)
        If aState.IsNull Then Return PropertyDefaults(anIndex)
        Return aState.IsTrue
    End Function

#Region " Per user level "

    Public Function Visible(ByVal anUserLevel As Integer) As CTriState
        Return GetState(eProperty.Visible, anUserLevel)
    End Function

    Public Function Locked(ByVal anUserLevel As Integer) As CTriState
        Return GetState(eProperty.Locked, anUserLevel)
    End Function

    Public Function Readable(ByVal anUserLevel As Integer) As CTriState
        Return GetState(eProperty.Read, anUserLevel)
    End Function

    Public Function Writeable(ByVal anUserLevel As Integer) As CTriState
        Return GetState(eProperty.Write, anUserLevel)
    End Function

    Public Function IsVisible(ByVal anUserLevel As Integer) As Boolean
        Return IsEnabled(eProperty.Visible, anUserLevel)
    End Function

    Public Function IsLocked(ByVal anUserLevel As Integer) As Boolean
        Return IsEnabled(eProperty.Locked, anUserLevel)
    End Function

    Public Function IsReadable(ByVal anUserLevel As Integer) As Boolean
        Return IsEnabled(eProperty.Read, anUserLevel)
    End Function

    Public Function IsWriteable(ByVal anUserLevel As Integer) As Boolean
        Return IsEnabled(eProperty.Write, anUserLevel)
    End Function

#End Region

#Region " Setting "

    ''' <summary>Sets the named property for every user level; an unknown name is ignored.</summary>
    Public Sub SetEnabled(ByVal astrProperty As String, ByVal abValue As Boolean)
        SetEnabled(Array.IndexOf(PropertyNames, astrProperty), abValue)
    End Sub

    Public Sub SetEnabled(ByVal astrProperty As String, ByVal abValue As Boolean, ByVal anUserLevel As Integer)
        Dim aProperty As CViewProperty = GetViewProperty(Array.IndexOf(PropertyNames, astrProperty))
        If aProperty IsNot Nothing Then aProperty.SetState(abValue, anUserLevel)
    End Sub

    Public Sub SetEnabled(ByVal aProperty As eProperty, ByVal abValue As Boolean)
        SetEnabled(CInt(aProperty), abValue)
    End Sub

    ''' <summary>The attribute values are the indices of CParamProperties.PARAMPROPERTIES.</summary>
    Public Sub SetEnabled(ByVal aAttribute As ICS.Libraries.ProcessModel.CParamProperties.eAttributes, ByVal abValue As Boolean)
        SetEnabled(CInt(aAttribute), abValue)
    End Sub

    ''' <summary>
    ''' Sets the property only where it differs from what the state letter gives
    ''' (abStateLetterSet); otherwise the explicit setting is dropped and the letter decides.
    ''' </summary>
    Public Sub SetXorEnabled(ByVal aAttribute As ICS.Libraries.ProcessModel.CParamProperties.eAttributes, ByVal abValue As Boolean, ByVal abStateLetterSet As Boolean)
        Dim aProperty As CViewProperty = GetViewProperty(CInt(aAttribute))
        If aProperty Is Nothing Then Return
        If abValue = abStateLetterSet Then
            aProperty.ResetState()
        Else
            aProperty.SetState(abValue)
        End If
    End Sub

    Private Sub SetEnabled(ByVal anIndex As Integer, ByVal abValue As Boolean)
        Dim aProperty As CViewProperty = GetViewProperty(anIndex)
        If aProperty IsNot Nothing Then aProperty.SetState(abValue)
    End Sub

#End Region

End Class

''' <summary>
''' One view property: an explicit state (for all levels or per level) before the access class, a
''' user-level bit mask whose bit n enables the property for level n.
''' </summary>
Public Class CViewProperty
    Inherits CAccessProperty

    Private m_State As CTriState = CTriState.NULL
    Private m_LevelStates As Dictionary(Of Integer, Boolean) = Nothing

    ''' <summary>A property without access class.</summary>
    Public Sub New()
    End Sub

    Public Sub New(ByVal aAccessClass As CProcessDepend)
        MyBase.New(aAccessClass, False)
    End Sub

    ''' <summary>astrAccessClass is a relation parsed when first needed; empty means not defined.</summary>
    Public Sub New(ByVal aCreator As IJitDependCreator, ByVal astrAccessClass As String)
        MyBase.New(aCreator, astrAccessClass, False)
    End Sub

    Protected Sub New(ByVal aProperty As CViewProperty, ByVal aProvider As ICloneProvider)
        MyBase.New(aProperty, aProvider)
        m_State = aProperty.m_State
        If aProperty.m_LevelStates IsNot Nothing Then m_LevelStates = New Dictionary(Of Integer, Boolean)(aProperty.m_LevelStates)
    End Sub

    Public Function Clone(ByVal aProvider As ICloneProvider) As CViewProperty
        Return New CViewProperty(Me, aProvider)
    End Function

    ''' <summary>The explicit state for all levels; NULL when not set.</summary>
    Public Function GetState() As CTriState
        Return m_State
    End Function

    ''' <summary>The explicit state of the level, else for all levels, else the access class; NULL when none.</summary>
    Public Function GetState(ByVal anUserLevel As Integer) As CTriState
        Dim bState As Boolean
        If m_LevelStates IsNot Nothing AndAlso m_LevelStates.TryGetValue(anUserLevel, bState) Then Return ToTriState(bState)
        If Not m_State.IsNull Then Return m_State
        If Not IsAccessControled OrElse Not IsDefined Then Return CTriState.NULL
        Return ToTriState(IsGranted(anUserLevel))
    End Function

    Friend Sub SetState(ByVal abValue As Boolean)
        m_State = ToTriState(abValue)
        m_LevelStates = Nothing
    End Sub

    Friend Sub SetState(ByVal abValue As Boolean, ByVal anUserLevel As Integer)
        If m_LevelStates Is Nothing Then m_LevelStates = New Dictionary(Of Integer, Boolean)
        m_LevelStates(anUserLevel) = abValue
    End Sub

    Friend Sub ResetState()
        m_State = CTriState.NULL
        m_LevelStates = Nothing
    End Sub

    Private Shared Function ToTriState(ByVal abValue As Boolean) As CTriState
        Return If(abValue, CTriState.TRUE, CTriState.FALSE)
    End Function

End Class
