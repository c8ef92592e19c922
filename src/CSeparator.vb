' Represents a named separator item in a group. Its label and other properties are read from an
' optional dependency record, and its only editable state is visibility. Properties resolve
' through GetPropertyValue: a missing record falls back to a null dependency whose resolved value
' is returned, so absent properties come back as that value instead of failing. Visibility lives
' in a CParamProperties view set, created in the constructor, while locking, readability and
' writability are fixed. Cloning keeps the name and passes the global data, dependencies and view
' properties through a clone provider.
Imports ICS.Libraries.Core
Imports ICS.Libraries.ProcessModel

' ********** CSeparator **********
Public Class CSeparator
    Implements IGroupItemProperties

    ' ---------- internal data ----------
    Private m_strName As String = String.Empty
    Protected m_GlobalData As IMirrorGlobalData = Nothing
    Private m_Dependences As CZenvitecDependRecord = Nothing
    Private m_ViewProperties As New CParamProperties

    ' ---------- constructor ----------

    Public Sub New(ByVal astrName As String, ByVal aGlobalData As IMirrorGlobalData)
        m_ViewProperties.Create()
        m_strName = astrName
        m_GlobalData = aGlobalData
    End Sub

    Protected Sub New(ByVal aSeparator As CSeparator, ByVal aProvider As ICloneProvider)
        ' Global data goes through the provider's SelfCloneOf; dependencies are cloned only when
        ' present, leaving Nothing for a separator that has none.
        m_GlobalData = CType(CCloneProxy.SelfCloneOf(aProvider, aSeparator.m_GlobalData), IMirrorGlobalData)
        m_strName = aSeparator.m_strName
        If aSeparator.m_Dependences IsNot Nothing Then
            m_Dependences = aSeparator.m_Dependences.Clone(aProvider)
        End If
        m_ViewProperties = CType(aSeparator.m_ViewProperties.Clone(aProvider), CParamProperties)
    End Sub

    Public Shared Function Clone(ByVal aSeparators As System.Collections.ArrayList, ByVal aProvider As ICloneProvider) As System.Collections.ArrayList
        ' A Nothing list stays Nothing. Otherwise each element must be a CSeparator, or CType
        ' throws InvalidCastException, and each is cloned in order through the Overridable Clone,
        ' so a subclass's override is used.
        If aSeparators Is Nothing Then
            Return Nothing
        End If

        Dim aResult As New System.Collections.ArrayList(aSeparators.Count)
        For aIndex As Integer = 0 To aSeparators.Count - 1
            Dim aSeparator As CSeparator = CType(aSeparators(aIndex), CSeparator)
            aResult.Add(aSeparator.Clone(aProvider))
        Next
        Return aResult
    End Function

    ' ---------- public properties ----------

    Public WriteOnly Property Dependences() As CZenvitecDependRecord
        Set(ByVal Value As CZenvitecDependRecord)
            m_Dependences = Value
        End Set
    End Property

    Public Function GetPropertyValue(ByVal astrPropName As String) As CProcessValue
        ' Without a dependency record the null exemplar is resolved instead, so every lookup still
        ' returns a value.
        Dim aDepend As CProcessDepend = CNullDepend.Exemplar
        If m_Dependences IsNot Nothing Then
            aDepend = m_Dependences.GetDepend(astrPropName)
        End If
        aDepend = aDepend.Resolve(Nothing)
        Return aDepend.Value
    End Function

    Public Function GetPropertyString(ByVal astrPropName As String) As String
        Dim aPropValue As CProcessValue = GetPropertyValue(astrPropName)
        Return aPropValue.ToString()
    End Function

    ' IGroupItemProperties Members

    Public Overridable ReadOnly Property Name() As String Implements IGroupItemProperties.Name
        Get
            Return m_strName
        End Get
    End Property

    Public Overridable ReadOnly Property Label() As String Implements IGroupItemProperties.Label
        Get
            ' The label is the "Name" property from the dependencies, not the separator's own name
            ' passed to the constructor.
            Return GetPropertyString("Name")
        End Get
    End Property

    Public Property ArgProperties() As CArgProperties Implements IGroupItemProperties.ArgProperties
        Get
            ' Only visibility is reported; every other field keeps the CArgProperties default.
            Dim aResult As New CArgProperties
            aResult.Visible = Me.IsVisible
            Return aResult
        End Get
        Set(ByVal value As CArgProperties)
            ' Visibility is written only when it differs from the current state; nothing else in
            ' the incoming value is applied.
            If value.Visible <> IsVisible Then
                m_ViewProperties.SetEnabled(CParamProperties.eProperty.Visible, value.Visible)
            End If
        End Set
    End Property

    Public Overridable Function GetValueFromTypeKey(ByVal astrKey As String, ByVal astrType As String) As CProcessValue Implements IGroupItemProperties.GetValueFromTypeKey
        ' The type argument is ignored; the key is looked up as a property name.
        Return GetPropertyValue(astrKey)
    End Function

    Public Overridable Function Clone(ByVal aProvider As ICloneProvider) As CSeparator
        Return New CSeparator(Me, aProvider)
    End Function

    ' SDC spec:
    Public ReadOnly Property IsVisible() As Boolean Implements IGroupItemProperties.IsVisible
        Get
            Return m_ViewProperties.IsVisible
        End Get
    End Property

    Public ReadOnly Property IsLocked() As Boolean Implements IGroupItemProperties.IsLocked
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property IsReadable() As Boolean Implements IGroupItemProperties.IsReadable
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property IsWriteable() As Boolean Implements IGroupItemProperties.IsWriteable
        Get
            Return True
        End Get
    End Property

End Class
