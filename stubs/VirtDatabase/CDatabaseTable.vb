' Stand-in for the outside library ICS.Libraries.VirtDatabase (not available): CDatabaseTable, a
' named table of text cells over a System.Data.DataTable.
'
' Members it offers (rows and columns are 0-based; a missing column gives -1 / "" / Empty):
'   New(), New(astrTableName As String), New(aTable As DataTable)
'   Protected Property Table As DataTable           the underlying table (set Nothing = a new empty one)
'   ReadOnly TableName As String
'   RowCount, ColCount As Integer; ColumnNames As String()
'   GetColName(anCol) As String; GetColIndex(astrColumn) As Integer
'   Overridable GetColType(astrColumn) As TypeCode  the DataColumn's type
'   AddCol(astrColumn); AddRow(astrRow As String()) As Boolean (False when the row does not fit)
'   GetItemString(anRow, anCol | astrColumn) As String; SetItemString(anRow, anCol | astrColumn, astrValue)
'   Find(astrColumn, astrValue, anStart) As Integer; Find(aCondition, Optional anStart = 0) As Integer
'   Protected SelectTable(aCondition, astrSortColumn) As DataTable   a new table of the matching rows
'     (aCondition Nothing = all rows), sorted by the column through a DataView unless astrSortColumn is ""

Imports System.Globalization

Namespace ICS.Libraries.VirtDatabase

    Public Class CDatabaseTable

        Private m_Table As DataTable

        Public Sub New()
            Me.New(New DataTable())
        End Sub

        Public Sub New(ByVal astrTableName As String)
            Me.New(New DataTable(astrTableName))
        End Sub

        Public Sub New(ByVal aTable As DataTable)
            Table = aTable
        End Sub

        Protected Property Table As DataTable
            Get
                Return m_Table
            End Get
            Set(ByVal value As DataTable)
                m_Table = If(value, New DataTable())
            End Set
        End Property

        Public ReadOnly Property TableName As String
            Get
                Return m_Table.TableName
            End Get
        End Property

#Region " Structure "

        Public ReadOnly Property RowCount As Integer
            Get
                Return m_Table.Rows.Count
            End Get
        End Property

        Public ReadOnly Property ColCount As Integer
            Get
                Return m_Table.Columns.Count
            End Get
        End Property

        Public ReadOnly Property ColumnNames As String()
            Get
                Dim astrNames(m_Table.Columns.Count - 1) As String
                For i As Integer = 0 To astrNames.Length - 1
                    astrNames(i) = m_Table.Columns(i).ColumnName
                Next
                Return astrNames
            End Get
        End Property

        Public Function GetColName(ByVal anCol As Integer) As String
            Return m_Table.Columns(anCol).ColumnName
        End Function

        Public Function GetColIndex(ByVal astrColumn As String) As Integer
            Return m_Table.Columns.IndexOf(astrColumn)
        End Function

        ''' <summary>The type of the column's data; Empty when there is no such column.</summary>
        Public Overridable Function GetColType(ByVal astrColumn As String) As TypeCode
            Dim n As Integer = GetColIndex(astrColumn)
            If n = -1 Then Return TypeCode.Empty
            Return Type.GetTypeCode(m_Table.Columns(n).DataType)
        End Function

        ''' <summary>Appends a text column; existing rows get an empty cell.</summary>
        Public Sub AddCol(ByVal astrColumn As String)
            m_Table.Columns.Add(astrColumn, GetType(String))
        End Sub

        ''' <summary>Appends a row with the cells in column order; missing cells stay empty.</summary>
        Public Function AddRow(ByVal astrRow As String()) As Boolean
            If astrRow Is Nothing OrElse astrRow.Length > m_Table.Columns.Count Then Return False
            Dim aRow As DataRow = m_Table.NewRow()
            For i As Integer = 0 To astrRow.Length - 1
                SetCell(aRow, i, astrRow(i))
            Next
            m_Table.Rows.Add(aRow)
            Return True
        End Function

#End Region

#Region " Cells "

        ''' <summary>The cell as text (invariant culture); "" for an empty cell.</summary>
        Public Function GetItemString(ByVal anRow As Integer, ByVal anCol As Integer) As String
            Return CellText(m_Table.Rows(anRow)(anCol))
        End Function

        Public Function GetItemString(ByVal anRow As Integer, ByVal astrColumn As String) As String
            Dim n As Integer = GetColIndex(astrColumn)
            If n = -1 Then Return String.Empty
            Return GetItemString(anRow, n)
        End Function

        Public Sub SetItemString(ByVal anRow As Integer, ByVal anCol As Integer, ByVal astrValue As String)
            SetCell(m_Table.Rows(anRow), anCol, astrValue)
        End Sub

        Public Sub SetItemString(ByVal anRow As Integer, ByVal astrColumn As String, ByVal astrValue As String)
            SetItemString(anRow, GetColIndex(astrColumn), astrValue)
        End Sub

        ''' <summary>Nothing, and "" in a column that is not text, give an empty (DBNull) cell.</summary>
        Private Shared Sub SetCell(ByVal aRow As DataRow, ByVal anCol As Integer, ByVal astrValue As String)
            If astrValue Is Nothing OrElse (astrValue.Length = 0 AndAlso aRow.Table.Columns(anCol).DataType IsNot GetType(String)) Then
                aRow(anCol) = DBNull.Value
            Else
                aRow(anCol) = astrValue
            End If
        End Sub

        Friend Shared Function CellText(ByVal aCell As Object) As String
            If aCell Is Nothing OrElse TypeOf aCell Is DBNull Then Return String.Empty
            Return Convert.ToString(aCell, CultureInfo.InvariantCulture)
        End Function

#End Region

#Region " Lookup and selection "

        ''' <summary>The first row from anStart whose cell equals astrValue; -1 when none.</summary>
        Public Function Find(ByVal astrColumn As String, ByVal astrValue As String, ByVal anStart As Integer) As Integer
            Return Find(New CSelectEqual(astrColumn, astrValue), anStart)
        End Function

        ''' <summary>The first row from anStart that meets aCondition; -1 when none.</summary>
        Public Function Find(ByVal aCondition As CSelectCondition, Optional ByVal anStart As Integer = 0) As Integer
            For nRow As Integer = Math.Max(anStart, 0) To m_Table.Rows.Count - 1
                If aCondition.IsMatch(m_Table.Rows(nRow)) Then Return nRow
            Next
            Return -1
        End Function

        Protected Function SelectTable(ByVal aCondition As CSelectCondition, ByVal astrSortColumn As String) As DataTable
            Dim aResult As DataTable = m_Table.Clone()
            For Each aRow As DataRow In m_Table.Rows
                If aCondition Is Nothing OrElse aCondition.IsMatch(aRow) Then aResult.ImportRow(aRow)
            Next
            If String.IsNullOrEmpty(astrSortColumn) Then Return aResult
            Dim aView As New DataView(aResult)
            aView.Sort = "[" & astrSortColumn.Replace("]", "\]") & "]"
            Return aView.ToTable(m_Table.TableName)
        End Function

#End Region

    End Class

End Namespace
