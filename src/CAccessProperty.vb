' Decides whether a user may access something, based on an access-class value held in a process
' dependency. Each grant check reads the dependency's current value as a string. With no
' dependency, access is always granted. An empty string yields the empty-grant flag set at
' construction. Otherwise an integer level is tested against the string parsed as a bitmask, or a
' user name is checked against a user-level table. The IsDenied methods are the negations of the
' matching IsGranted overloads.
Imports ICS.Libraries.ProcessModel
Imports ICS.Libraries.Core

' ********** CAccessProperty **********
Public Class CAccessProperty
    ' ---------- internal data ----------

    Private m_Depend As CProcessDepend = Nothing
    Private m_bEmptyGranted As Boolean = False


    ' ---------- constructor ----------

    Public Sub New()
    End Sub

    Public Sub New(ByVal aDepend As CProcessDepend, ByVal abEmptyGranted As Boolean)
        m_Depend = aDepend
        m_bEmptyGranted = abEmptyGranted
    End Sub

    Public Sub New(ByVal aJitDependCreator As IJitDependCreator, ByVal astrAccessClass As String, ByVal abEmptyGranted As Boolean)
        If String.IsNullOrEmpty(astrAccessClass) Then
            ' An empty access class becomes a constant empty value rather than Nothing, so the
            ' property stays access-controlled and checks return the empty-grant flag instead of
            ' granting unconditionally.
            m_Depend = New CConstDepend(String.Empty)
        Else
            m_Depend = aJitDependCreator.CreateJitDepend(String.Empty, String.Empty, astrAccessClass)
        End If
        m_bEmptyGranted = abEmptyGranted
    End Sub

    Protected Sub New(ByVal aProperty As CAccessProperty, ByVal aProvider As ICloneProvider)
        ' The dependency goes through the provider's SelfCloneOf, while the Boolean flag is copied
        ' by value.
        m_Depend = CCloneDependProvider.SelfCloneOf(aProvider, aProperty.m_Depend)
        m_bEmptyGranted = aProperty.m_bEmptyGranted
    End Sub

    ' ---------- properties ----------

    Protected ReadOnly Property IsAccessControled() As Boolean
        Get
            Return Not (m_Depend Is Nothing)
        End Get
    End Property

    ' ---------- public methods ----------

    Public Shared Function IsGranted(ByVal aProperty As CAccessProperty, ByVal anUserLevel As Integer) As Boolean
        ' A missing property means no access control, so the shared check grants every level.
        If aProperty Is Nothing Then
            Return True
        End If
        Return aProperty.IsGranted(anUserLevel)
    End Function

    Public ReadOnly Property IsDefined() As Boolean
        Get
            Return m_Depend.Value.ToString() <> String.Empty
        End Get
    End Property

    Public Function IsGranted(ByVal astrUser As String, ByVal userLevelTable As CUserLevelTable) As Boolean
        If m_Depend Is Nothing Then
            Return True
        End If

        Dim aUserLevelString As String = m_Depend.Value.ToString()

        ' Reached only when a dependency exists; an empty value defers to the flag given at
        ' construction instead of consulting the table.
        If aUserLevelString = String.Empty Then
            Return m_bEmptyGranted
        End If

        Return Not userLevelTable.IsDenied(astrUser, aUserLevelString)
    End Function

    Public Function IsGranted(ByVal nUserLevel As Integer) As Boolean
        If m_Depend Is Nothing Then
            Return True
        End If

        Dim aUserLevelString As String = m_Depend.Value.ToString()

        If aUserLevelString = String.Empty Then
            Return m_bEmptyGranted
        End If

        ' The access string is parsed into a bitmask, and the caller's level is granted exactly
        ' when IsSet reports that level's bit.
        Dim aMask As CBitmask = CBitmask.Parse(aUserLevelString)
        Return aMask.IsSet(nUserLevel)
    End Function

    Public Function IsDenied(ByVal astrUser As String, ByVal userLevelTable As CUserLevelTable) As Boolean
        Return Not IsGranted(astrUser, userLevelTable)
    End Function

    Public Function IsDenied(ByVal nUserLevel As Integer) As Boolean
        Return Not IsGranted(nUserLevel)
    End Function

End Class 'CAccessProperty
