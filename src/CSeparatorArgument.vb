' Wraps a separator as an argument of class tacSeparator. Separator flag edits are staged locally
' and written to the separator on Detach. ID is the separator's name and Name its label resolved
' from dependencies, and tokens resolve through the separator's properties.
Imports ICS.Libraries.Core
Imports ICS.Libraries.EventLog
Imports ICS.Libraries.ProcessModel
Imports MIDETRA.DTM.Model.PrivateFunctions
Imports MIDETRA.DTM.PrivateFunctions

' ********** CSeparatorArgument **********
Public Class CSeparatorArgument
    Inherits CValueArgument

    ' ---------- internal data ----------
    Protected m_Separator As CSeparator = Nothing
    Private m_SeparatorFlags As New CArgProperties


    ' ---------- constructor/destructor ----------

    Public Sub New(ByVal aSeparator As CSeparator)
        m_Separator = aSeparator
    End Sub

    ' ---------- public properties ----------

    Public Overrides Function Detach(ByVal astrClient As String) As IFunctionNotify.ftEvent
        Dim ftResult As IFunctionNotify.ftEvent = IFunctionNotify.ftEvent.none
        ' A staged flag set is pushed through the separator's ArgProperties setter, which applies
        ' only visibility, and marks the result as a Class change before the base result is or-ed
        ' in.
        If Not m_SeparatorFlags.IsNull Then
            m_Separator.ArgProperties = m_SeparatorFlags
            ftResult = IFunctionNotify.ftEvent.Class
        End If
        Return ftResult Or MyBase.Detach(astrClient)
    End Function

    Public Overrides ReadOnly Property [Class]() As TArgumentClass
        Get
            Return TArgumentClass.tacSeparator
        End Get
    End Property

    Public Overrides ReadOnly Property ID() As String
        Get
            Return m_Separator.Name
        End Get
    End Property

    Public Overrides Function GetObjectFromToken(ByVal a_strToken As String) As Object
        Dim aValue As CProcessValue = m_Separator.GetValueFromTypeKey(a_strToken, "_SEPARATOR")
        ' The shared Empty instance means the token has no value and gives Nothing.
        If aValue Is CProcessValue.Empty Then
            Return Nothing
        End If
        Return aValue.ToString()
    End Function

    Public Overrides ReadOnly Property Name() As String
        Get
            Return m_Separator.Label
        End Get
    End Property

    Public Overrides Property SeparatorFlags() As TSeparatorFlags
        Get
            ' Pending flags take precedence over those derived from the separator's current
            ' visibility.
            If Not m_SeparatorFlags.IsNull Then
                Return m_SeparatorFlags.SeparatorFlags
            End If
            Dim aArgProperties As CArgProperties = m_Separator.ArgProperties
            Return aArgProperties.SeparatorFlags
        End Get
        Set(ByVal Value As TSeparatorFlags)
            ' Flags that differ from the separator's current ones are staged; setting the current
            ' flags again discards a pending change and restores the initial "nothing pending"
            ' state.
            Dim aArgProperties As CArgProperties = m_Separator.ArgProperties
            If aArgProperties.SeparatorFlags <> Value Then
                m_SeparatorFlags = New CArgProperties(Value)
            ElseIf Not m_SeparatorFlags.IsNull Then
                m_SeparatorFlags = New CArgProperties
            End If
        End Set
    End Property

End Class
