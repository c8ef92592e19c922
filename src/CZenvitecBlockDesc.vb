Option Strict On
Option Explicit On 


Imports ICS.Libraries.Core
Imports ICS.Libraries.EventLog
Imports ICS.Libraries.ProcessModel
Imports ICS.Libraries.VirtDatabase

''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
'' CZenvitecBlockDesc
''
'' Represents a block description for Zenvitec.
'' The semantic table is a preliminary table
''
Public Class CZenvitecBlockDesc
    Inherits CProcessBlockDesc

    ''''''
    '' The database
    ''''''
    Private m_Database As CZenvitecDatabase

    ''''''
    '' Block id and block name
    ''''''
    Private m_strBlockId As String = String.Empty
    Private m_strBlockName As String = String.Empty

    ''''''
    '' The param table
    ''''''
    Private m_ParamTable As CZenvitecParameterTable

    ''''''
    '' The semantic table
    ''''''
    Private m_SemanticTable As CZenvitecSemanticTable

    ''''''
    '' The associated aspects
    ''''''
    Private m_Aspects As CDelimitList

    ''''''
    '' The generic blocks
    ''''''
    Private Shared m_Generics() As String = {"_MAINPARAMETER"}

    ''' <summary>
    ''' This constructor leaves m_Database unset, so Open has no database to read from.
    ''' </summary>
    Protected Sub New()
        MyBase.New()
    End Sub

    ''''''
    '' Initializes the block description from the binary and sw database
    ''''''
    Public Sub New(ByVal aModelDatabase As CZenvitecModelDatabase)
        MyBase.New()
        ' Only the inner database is kept; the model database object itself is not referenced
        ' afterwards.
        m_Database = aModelDatabase.Database
    End Sub

    ''''''
    '' Closes the param table
    ''''''
    Public Overrides Sub Close()

        ' The semantic table exists only after Open for a non-generic block, hence the check.
        ' The param table has no check, so Close needs Open to have been called first.
        If Not (m_SemanticTable Is Nothing) Then m_SemanticTable.Close()
        m_ParamTable.Close()

    End Sub

    Public Shared Function IsGeneric(ByVal astrBlockType As String) As Boolean

        ' Exact match with default string equality, so the comparison is case-sensitive;
        ' "_MAINPARAMETER" is currently the only generic type.
        Return (Array.IndexOf(Of String)(m_Generics, astrBlockType) <> -1)

    End Function

    ''''''
    '' Initializes the block description
    ''''''
    Public Overrides Function Open(ByVal astrBlockType As String) As Boolean

        Dim SelectCond As CSelectCondition
        Dim JoinedTable As CZenvitecJoinedTreeTable
        Dim DirTable As CZenvitecTreeTable
        Dim ParamTable As CZenvitecTreeTable
        Dim i As Integer

        Try

            ' open the parameter table
            m_ParamTable = New CZenvitecParameterTable()

            ' On failure m_ParamTable stays assigned and the block name keeps its previous
            ' value.
            If Not (m_ParamTable.Open(m_Database, astrBlockType)) Then
                Return False
            End If

            ' set the block name (the blocks are from the temporary ZENVITEC DB)
            m_strBlockName = m_ParamTable.TableName
            ' The block id is always empty for blocks opened here.
            m_strBlockId = String.Empty

            ' Generic blocks get an empty aspect list and no semantic table, so GetTagDesc
            ' passes Nothing as the semantic table for them.
            If IsGeneric(astrBlockType) = True Then

                ' not for generic blocks
                m_Aspects = New CDelimitList
                Return True

            End If

            ' open the semantic table
            m_SemanticTable = New CZenvitecSemanticTable()
            m_SemanticTable.Open(m_Database)

            ' get the aspects (a join from directory and parameter)
            JoinedTable = New CZenvitecJoinedTreeTable()
            JoinedTable.Open(m_Database)

            ' One joined table is split into directory rows and parameter rows by their "From
            ' Table" value.
            SelectCond = New CSelectEqual("From Table", "_DIRECTORY")
            DirTable = JoinedTable.Select(SelectCond, String.Empty)

            SelectCond = New CSelectEqual("From Table", "_PARAMETER")
            ParamTable = JoinedTable.Select(SelectCond, String.Empty)

            ' generate the entries
            m_Aspects = New CDelimitList()

            ' A directory becomes an aspect only if at least one parameter row names it as
            ' Parent ID. Empty directories are skipped, and aspect order follows the directory
            ' rows.
            For i = 0 To DirTable.RowCount - 1

                SelectCond = New CSelectEqual("Parent ID", DirTable.GetID(i))

                If (ParamTable.Find(SelectCond) <> -1) Then
                    m_Aspects.Add(DirTable.GetID(i))
                End If

            Next i

            Return True

        Catch Ex As Exception

            ' Any exception is logged and reported as False; fields assigned before the
            ' failure keep their new values.
            CTraceLog.TraceErrorException(Ex)

        End Try

        Return False

    End Function

    ''''''
    '' Gets the count of contained tags
    ''''''
    Public Overrides ReadOnly Property TagCount() As Integer
        Get
            ' Valid only after Open has created the param table.
            Return m_ParamTable.RowCount
        End Get
    End Property

    ''''''
    '' Gets the name of a contained tag
    ''''''
    Public Overrides Function GetTagName(ByVal anIndex As Integer) As String
        Return m_ParamTable.GetID(anIndex)
    End Function

    ''''''
    '' Gets the description item for a contained tag
    ''''''
    Public Overrides Function GetTagDesc(ByVal anIndex As Integer) As CProcessTagDesc
        ' The descriptor wraps a one-row selection of the param table.
        Return (New CZenvitecParamDesc(m_ParamTable.Select(New Integer() {anIndex}), m_SemanticTable))
    End Function

    ''''''
    '' Gets the description item for a contained tag
    ''''''
    Public Overrides Function GetTagDesc(ByVal astrName As String) As CProcessTagDesc
        ' The tag is looked up by its "ID" column, starting at row 0.
        Return (New CZenvitecParamDesc(m_ParamTable.Select(New Integer() {m_ParamTable.Find("ID", astrName, 0)}), m_SemanticTable))
    End Function

    ''''''
    '' Gets the count of contained aspects
    ''''''
    Public Overrides ReadOnly Property AspectCount() As Integer
        Get
            Return m_Aspects.Count
        End Get
    End Property

    ''''''
    '' Gets the name of a contained aspect
    ''''''
    Public Overrides Function GetAspectName(ByVal anIndex As Integer) As String
        Return m_Aspects.GetAt(anIndex)
    End Function

    ''''''
    '' Gets the description item for a contained aspect
    ''''''
    Public Overrides Function GetAspectDesc(ByVal anIndex As Integer) As CProcessAspectDesc
        ' Each call builds a new aspect descriptor, and that constructor runs the joined query
        ' again.
        Return (New CZenvitecAspectDesc(m_Database, GetAspectName(anIndex)))
    End Function

    ''''''
    '' Gets the count of contained event
    ''''''
    Public Overrides ReadOnly Property EventCount() As Integer
        Get
            ' These blocks have no events; the event accessors return empty results for any
            ' index.
            Return 0
        End Get
    End Property

    ''''''
    '' Gets the name of a contained event
    ''''''
    Public Overrides Function GetEventName(index As Integer) As String
        Return String.Empty
    End Function

    ''''''
    '' Gets the description item for a contained event
    ''''''
    Public Overrides Function GetEventDesc(index As Integer) As CProcessAspectDesc
        Return Nothing
    End Function


End Class
