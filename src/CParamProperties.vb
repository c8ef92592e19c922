Option Strict On
Option Explicit On 

Imports ICS.Libraries.Core
Imports ICS.Libraries.ProcessModel
Imports ICS.Libraries.VirtDatabase

''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
'' CParamProperties
''
'' Encapsulates a set of properties
''
''' <summary>
''' Adds three flags after the four base view properties. PARAMPROPERTIES and PARAMDEFAULTS must
''' stay parallel: NONPERSISTENT defaults to True, MODIFIED and INVALID to False.
''' </summary>
Public Class CParamProperties
    Inherits CViewProperties

    ''''''
    '' The names of Params/Aliases/Labels browser view properties
    ''''''
    Public Shared ReadOnly PARAMPROPERTIES() As String = _
        New String() {PROPERTIES(0), PROPERTIES(1), PROPERTIES(2), PROPERTIES(3), _
                      "NONPERSISTENT", "MODIFIED", "INVALID"}

    ''''''
    '' The default values of Params/Aliases/Labels browser view properties
    ''''''
    Protected Shared ReadOnly PARAMDEFAULTS() As Boolean = _
        New Boolean() {VIEWDEFAULTS(0), VIEWDEFAULTS(1), VIEWDEFAULTS(2), VIEWDEFAULTS(3), _
                       True, False, False}

    ''''''
    '' Constructor
    ''''''
    Public Sub New()
        MyBase.New()
    End Sub

    ''''''
    '' Constructor from existing properties
    ''''''
    Protected Sub New(ByVal aProperty As CParamProperties, _
                      ByVal aProvider As ICloneProvider)
        MyBase.New(aProperty, aProvider)
    End Sub

    ''' <summary>
    ''' Each value is the index of its flag in PARAMPROPERTIES and PARAMDEFAULTS, so new flags
    ''' must be appended with the next index.
    ''' </summary>
    Friend Enum eParamProperty

        vcpNonPersistent = 4
        vcpModified = 5
        vcpInvalid = 6

    End Enum

    ''''''
    '' Gets the possible propertynames
    ''''''
    Protected Overrides ReadOnly Property PropertyNames As String()
        Get
            Return PARAMPROPERTIES
        End Get
    End Property

    ''''''
    '' The default property values
    ''''''
    Protected Overrides ReadOnly Property PropertyDefaults As Boolean()
        Get
            Return PARAMDEFAULTS
        End Get
    End Property

    ''''''
    '' Checks if the visibility is set
    ''''''
    Public Function IsVisible() As Boolean

        ' get the value
        Dim state As CTriState = Visible(0)

        ' Visible unless the state reports false. IsLocked, by contrast, needs an explicit
        ' true.
        Return (Not state.IsFalse)

    End Function

    ''''''
    '' True if locked
    ''''''
    Public Function IsLocked() As Boolean

        ' return the value
        Return (Locked(0).IsTrue)

    End Function

    ''''''
    '' Returns the writeable bit
    ''''''
    Public Function Writeable() As CTriState

        ' return the value
        Return MyBase.Writeable(0)

    End Function

    ''''''
    '' Returns the readable bit
    ''''''
    Public Function Readable() As CTriState

        ' return the value
        Return MyBase.Readable(0)

    End Function

    ''''''
    '' Returns the nonpersistent bit
    ''''''
    Public Function NonPersistent() As CTriState

        ' A missing property yields CTriState.NULL instead of an exception; Modified and
        ' Invalid follow the same rule.
        Dim lProperty As CViewProperty = MyBase.GetViewProperty(eParamProperty.vcpNonPersistent)

        If (lProperty Is Nothing) Then
            Return CTriState.NULL
        End If

        Return lProperty.GetState()

    End Function

    ''''''
    '' Returns the modified bit
    ''''''
    Public Function Modified() As CTriState

        Dim lProperty As CViewProperty = MyBase.GetViewProperty(eParamProperty.vcpModified)

        If (lProperty Is Nothing) Then
            Return CTriState.NULL
        End If

        Return lProperty.GetState()

    End Function

    ''''''
    '' Returns the invalid bit
    ''''''
    Public Function Invalid() As CTriState

        Dim lProperty As CViewProperty = MyBase.GetViewProperty(eParamProperty.vcpInvalid)

        If (lProperty Is Nothing) Then
            Return CTriState.NULL
        End If

        Return lProperty.GetState()

    End Function

    ''''''
    '' Clone this
    ''''''
    Public Overrides Function Clone(ByVal aProvider As ICloneProvider) As CViewProperties
        ' Cloning through the protected constructor keeps the derived type, so the three extra
        ' flags remain reachable.
        Return New CParamProperties(Me, aProvider)
    End Function

End Class
