Option Strict On
Option Explicit On 


Imports System.Collections.Generic
Imports ICS.Libraries.Core
Imports ICS.Libraries.EventLog
Imports ICS.Libraries.ProcessModel
Imports ICS.Libraries.VirtDatabase


''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
Public Class CZenvitecBlockData
    Inherits CProcessBlockData

    ''''''
    '' A table containing a list of dependent tables
    ''''''
    Private m_DependTables As Hashtable = Nothing

    ''''''
    '' The name of the current block
    ''''''
    Private m_strBlockName As String = String.Empty

    ''''''
    '' The param data for the time being
    ''''''
    Private m_ParamData As CZenvitecParamData = Nothing

    Protected Sub New()
        MyBase.New()
    End Sub

    ''''''
    '' Initializes the block data with the block table
    ''''''
    Public Sub New(ByVal aDependTables As Hashtable)
        MyBase.New()
        ' The hashtable is held by reference and looked up by the block key's Key.
        m_DependTables = aDependTables
    End Sub

    ''''''
    '' Selects a block
    ''''''
    Public Overrides Function [Select](ByVal aBlockKey As CProcessKey) As Boolean

        ' Without depend tables no block can be selected.
        If (m_DependTables Is Nothing) Then
            Return False
        End If

        Dim DependTable As CZenvitecDependTable = Nothing

        Try

            ' A missing key gives Nothing from the Hashtable indexer. A value of another type
            ' makes DirectCast throw; that exception is logged and False is returned.
            DependTable = DirectCast(m_DependTables(aBlockKey.Key), CZenvitecDependTable)

            If (DependTable Is Nothing) Then

                Return False

            End If

            ' A single param data instance is reused across selections; only its depend table
            ' is replaced.
            If (m_ParamData Is Nothing) Then

                m_ParamData = New CZenvitecParamData()

            End If

            m_ParamData.SetDependTable(DependTable)
            m_strBlockName = aBlockKey.Name

            Return True

        Catch Ex As Exception

            CTraceLog.TraceErrorException(Ex)

        End Try

        Return False

    End Function

    ''''''
    '' The block name
    ''''''
    Public Overrides ReadOnly Property Text() As String
        Get
            Return m_strBlockName
        End Get
    End Property

    ''''''
    '' Creates a tagdata object for this tagdesc
    ''''''
    Public Overrides Function CreateTagData() As CProcessTagData
        ' Returns the shared instance rather than a new one. It is Nothing until the first
        ' successful Select, and later selections change what holders of it see.
        Return m_ParamData
    End Function


End Class
