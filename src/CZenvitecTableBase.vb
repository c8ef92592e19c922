Imports ICS.Libraries.EventLog
Imports ICS.Libraries.VirtDatabase
Imports IXRIRIO.TurboDataSet

''' <summary>
''' A table of the model database: either a table of the database opened by name, or a table made in
''' memory with [New] (it joins the database through CZenvitecDatabase.AddTable). An opened table works
''' on the database's own DataTable.
''' </summary>
Public Class CZenvitecTable
    Inherits CDatabaseTable

    ''' <summary>A column and the type of its values.</summary>
    Public Structure TItem
        Public strColumn As String
        Public dataType As TypeCode

        Public Sub New(ByVal astrColumn As String, ByVal aType As TypeCode)
            strColumn = astrColumn
            dataType = aType
        End Sub
    End Structure

#Region " Constants "
    Public Const ID As String = "ID"
    Public Const NAME As String = "Name"
    Public Const TYPE As String = "Type"
    Public Const VALUE As String = "Value"
    Public Const RANGE As String = "Range"
    ''' <summary>Name of the version table.</summary>
    Public Const VERSION As String = "_VERSION"
    ''' <summary>Parameter class names.</summary>
    Public Const CVALUE As String = "VALUE"
    Public Const CSTRING As String = "STRING"

    Private Const CONTEXTFREE As String = "_CONTEXTFREE_"
#End Region

    Protected m_EventLog As IEventLog = Nothing
    Private m_bIsOpen As Boolean = False

#Region " Construction "
    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal aTable As CTurboDataTable)
        MyBase.New(aTable.Table)
        m_bIsOpen = True
    End Sub

    ''' <summary>A second view on the same data.</summary>
    Public Sub New(ByVal aTable As CZenvitecTable)
        MyBase.New(aTable.Table)
        m_EventLog = aTable.m_EventLog
        m_bIsOpen = aTable.m_bIsOpen
    End Sub

    ''' <summary>An empty table in memory; columns are added with AddCol.</summary>
    Public Sub New(ByVal astrTableName As String)
        MyBase.New(astrTableName)
        m_bIsOpen = True
    End Sub
#End Region

#Region " Open and create "
    ''' <summary>Opens the table of the database with this name; a missing table is logged.</summary>
    Public Function Open(ByVal aDatabase As CZenvitecDatabase, ByVal astrTableName As String) As Boolean
        If TryOpen(aDatabase, astrTableName) Then Return True
        If aDatabase IsNot Nothing Then CTraceLog.TraceErrorCC(aDatabase.EventLog, "Table {0} not found", astrTableName)
        Return False
    End Function

    Public Function Open(ByVal aModelDatabase As CModelDatabase, ByVal astrTableName As String) As Boolean
        Return Open(DatabaseOf(aModelDatabase), astrTableName)
    End Function

    ''' <summary>Like Open, for a table that may not exist (yet); False without a log entry.</summary>
    Public Function TryOpen(ByVal aDatabase As CZenvitecDatabase, ByVal astrTableName As String) As Boolean
        Dim aTable As DataTable = Nothing
        If aDatabase IsNot Nothing Then aTable = aDatabase.GetDataTable(astrTableName)
        If aTable Is Nothing Then Return False
        Attach(aTable, aDatabase.EventLog)
        Return True
    End Function

    Public Function TryOpen(ByVal aModelDatabase As CModelDatabase, ByVal astrTableName As String) As Boolean
        Return TryOpen(DatabaseOf(aModelDatabase), astrTableName)
    End Function

    ''' <summary>Makes an empty table in memory with these text columns.</summary>
    Public Function [New](ByVal astrTableName As String, ByVal astrColumns As String()) As Boolean
        Try
            Dim aTable As New DataTable(astrTableName)
            For Each strColumn As String In astrColumns
                aTable.Columns.Add(strColumn, GetType(String))
            Next
            Attach(aTable, m_EventLog)
            Return True
        Catch ex As DataException
            CTraceLog.TraceErrorExceptionCC(m_EventLog, ex)
        End Try
        Return False
    End Function

    ''' <summary>Appends the rows of aTable; cells of columns this table lacks are left out.</summary>
    Public Sub AddTable(ByVal aTable As CZenvitecTable)
        For Each aSource As DataRow In aTable.Table.Rows
            Dim aRow As DataRow = Table.NewRow()
            For Each aColumn As DataColumn In aTable.Table.Columns
                If Table.Columns.Contains(aColumn.ColumnName) Then aRow(aColumn.ColumnName) = aSource(aColumn)
            Next
            Table.Rows.Add(aRow)
        Next
    End Sub

    Public Sub Close()
        Table = Nothing
        m_bIsOpen = False
    End Sub

    Public ReadOnly Property IsOpen() As Boolean
        Get
            Return m_bIsOpen
        End Get
    End Property

    Protected Sub Attach(ByVal aTable As DataTable, ByVal aEventLog As IEventLog)
        Table = aTable
        m_EventLog = aEventLog
        m_bIsOpen = True
    End Sub

    Friend ReadOnly Property Data() As DataTable
        Get
            Return Table
        End Get
    End Property

    Public ReadOnly Property TurboDataTable() As CTurboDataTable
        Get
            Return New CTurboDataTable(Table)
        End Get
    End Property

    Protected Shared Function DatabaseOf(ByVal aModelDatabase As CModelDatabase) As CZenvitecDatabase
        Dim aZenvitecDatabase As CZenvitecModelDatabase = TryCast(aModelDatabase, CZenvitecModelDatabase)
        If aZenvitecDatabase Is Nothing Then Return Nothing
        Return aZenvitecDatabase.Database
    End Function
#End Region

#Region " Cells and selection "
    Public Function ColExists(ByVal astrColumn As String) As Boolean
        Return GetColIndex(astrColumn) <> -1
    End Function

    Public Function GetID(ByVal anRow As Integer) As String
        Return GetItemString(anRow, ID)
    End Function

    Public Function GetRange(ByVal anRow As Integer) As String
        Return GetItemString(anRow, RANGE)
    End Function

    ''' <summary>
    ''' The astrRefCol cell of the first row whose astrSearchCol cell equals astrSearchValue; False and
    ''' astrResult unchanged when there is none.
    ''' </summary>
    Public Function GetRefString(ByVal astrSearchCol As String, ByVal astrRefCol As String, ByVal astrSearchValue As String, ByRef astrResult As String) As Boolean
        Dim nRow As Integer = Find(astrSearchCol, astrSearchValue, 0)
        If nRow = -1 OrElse Not ColExists(astrRefCol) Then Return False
        astrResult = GetItemString(nRow, astrRefCol)
        Return True
    End Function

    ''' <summary>A new table of the rows that meet aCondition, sorted by astrSortColumn unless it is "".</summary>
    Public Function [Select](ByVal aCondition As CSelectCondition, ByVal astrSortColumn As String) As CZenvitecTable
        Dim aResult As New CZenvitecTable()
        aResult.Attach(SelectTable(aCondition, astrSortColumn), m_EventLog)
        Return aResult
    End Function
#End Region

#Region " Column types "
    ''' <summary>Columns whose values have a fixed type; GetColType looks here first.</summary>
    Protected Overridable ReadOnly Property DataTypeTable() As CZenvitecTable.TItem()
        Get
            Return New CZenvitecTable.TItem() {}
        End Get
    End Property

    Public Overrides Function GetColType(ByVal astrColumn As String) As TypeCode
        For Each aItem As CZenvitecTable.TItem In DataTypeTable
            If aItem.strColumn = astrColumn Then Return aItem.dataType
        Next
        Return MyBase.GetColType(astrColumn)
    End Function
#End Region

#Region " Shared helpers "
    ''' <summary>Name of the context-free copy of a table, e.g. "_CONTEXTFREE_PARAMETER_V1".</summary>
    Public Shared Function GetContextFreeName(ByVal astrTableName As String) As String
        Return CONTEXTFREE & astrTableName
    End Function

    ''' <summary>True when aTable is the context-free copy of the block's table.</summary>
    Public Shared Function IsContextFreeOf(ByVal aTable As CZenvitecTable, ByVal astrBlockName As String) As Boolean
        Return aTable.IsOpen AndAlso aTable.TableName = GetContextFreeName(astrBlockName)
    End Function

    ''' <summary>One more than the highest integer ID of aTable ("0" for a table without one).</summary>
    Public Shared Function GetUniqueID(ByVal aTable As CZenvitecTable) As String
        Dim nMax As Integer = -1
        For nRow As Integer = 0 To aTable.RowCount - 1
            Dim nId As Integer
            If Integer.TryParse(aTable.GetID(nRow), nId) AndAlso nId > nMax Then nMax = nId
        Next
        Return (nMax + 1).ToString()
    End Function
#End Region

End Class

''' <summary>
''' A table opened by its main type: the selected version row of the database maps the type to the
''' table's name (CZenvitecVersionTable.GetTableNameOfMainType); an unmapped type is the name itself.
''' </summary>
Public Class CZenvitecVerDependTable
    Inherits CZenvitecTable

    ''' <summary>Main type of the condition tables.</summary>
    Public Const CONDITION As String = "_CONDITION"

    Public Sub New()
        MyBase.New()
    End Sub

    Public Function OpenTypeOf(ByVal aDatabase As CZenvitecDatabase, ByVal astrType As String) As Boolean
        If aDatabase Is Nothing Then Return False
        Return Open(aDatabase, aDatabase.GetTableNameOfMainType(astrType))
    End Function

    Public Function OpenTypeOf(ByVal aModelDatabase As CModelDatabase, ByVal astrType As String) As Boolean
        Return OpenTypeOf(DatabaseOf(aModelDatabase), astrType)
    End Function

    Public Function GetName(ByVal anRow As Integer) As String
        Return GetItemString(anRow, NAME)
    End Function

    ''' <summary>The table name ("Name") of the row with this ID; "" when there is none.</summary>
    Public Function GetNameOfID(ByVal astrId As String) As String
        Dim strName As String = String.Empty
        GetRefString(ID, NAME, astrId, strName)
        Return strName
    End Function

End Class
