Imports System.Linq
Imports ICS.Libraries.Core
Imports ICS.Libraries.ProcessModel
Imports ICS.Libraries.VirtDatabase

''' <summary>
''' The depends of a model table: one cell per cell of the source table, each relation text parsed
''' by the parser. The source texts are kept as well (m_Texts), so rows can be found and selected
''' by their key columns and a cell that is no relation can still be read as text.
''' </summary>
Public Class CZenvitecDependTable
    Inherits CProcessDependTable

    Private m_strName As String = String.Empty
    Private m_bIsViewProperty As Boolean = False
    ''' <summary>Column names and source texts, parallel to the depend cells.</summary>
    Private m_Texts As New DataTable()

#Region " Construction "

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>Clone constructor; with a Nothing provider the depends are shared.</summary>
    Protected Sub New(ByVal aTable As CZenvitecDependTable, ByVal aProvider As ICloneProvider)
        MyBase.New(aTable, aProvider)
        m_strName = aTable.m_strName
        m_bIsViewProperty = aTable.m_bIsViewProperty
        m_Texts = aTable.m_Texts
    End Sub

    ''' <summary>An empty table with named columns; every cell has no depend and an empty text.</summary>
    Public Overloads Function Create(ByVal anRows As Integer, ByVal astrColumns As String()) As Boolean
        If Not MyBase.Create(anRows, astrColumns.Length) Then Return False
        m_Texts = New DataTable(m_strName)
        For Each strColumn As String In astrColumns
            m_Texts.Columns.Add(strColumn, GetType(String))
        Next
        For nRow As Integer = 0 To anRows - 1
            m_Texts.Rows.Add(Enumerable.Repeat(String.Empty, astrColumns.Length).ToArray())
        Next
        Return True
    End Function

#End Region

#Region " Parsing "

    ''' <summary>
    ''' Parses every cell. With abIsViewProperty, cells of view property columns become view
    ''' property depends. False when a cell could not be parsed.
    ''' </summary>
    Public Function Parse(ByVal aParser As CZenvitecDependParser, ByVal aTable As CZenvitecTable, ByVal abIsViewProperty As Boolean) As Boolean
        If Not CreateFrom(aTable) Then Return False
        Dim bResult As Boolean = True
        For nCol As Integer = 0 To ColCount - 1
            If abIsViewProperty AndAlso CViewProperties.Contains(GetColName(nCol)) Then m_bIsViewProperty = True
            bResult = ParseCells(aParser, nCol, abIsViewProperty) AndAlso bResult
        Next
        Return bResult
    End Function

    ''' <summary>Parses the cells of one column only; the other cells keep no depend.</summary>
    Public Function ParseColumn(ByVal aParser As CZenvitecDependParser, ByVal aTable As CZenvitecTable, ByVal astrColumn As String) As Boolean
        If Not CreateFrom(aTable) Then Return False
        Dim nCol As Integer = GetColIndex(astrColumn)
        If nCol = -1 Then Return False
        Return ParseCells(aParser, nCol, False)
    End Function

    ''' <summary>Takes size, names and texts of the source table.</summary>
    Private Function CreateFrom(ByVal aTable As CZenvitecTable) As Boolean
        If aTable Is Nothing OrElse Not aTable.IsOpen Then Return False
        m_strName = aTable.TableName
        m_bIsViewProperty = False
        If Not Create(aTable.RowCount, aTable.ColumnNames) Then Return False
        For nRow As Integer = 0 To RowCount - 1
            For nCol As Integer = 0 To ColCount - 1
                m_Texts.Rows(nRow)(nCol) = aTable.GetItemString(nRow, nCol)
            Next
        Next
        Return True
    End Function

    ''' <summary>Key columns hold plain texts, not relations.</summary>
    Private Shared ReadOnly m_gKeyColumns As String() = {CZenvitecTable.ID, "SortID", CZenvitecTreeTable.PARENTID, CZenvitecTreeTable.ITEMID, CZenvitecTreeTable.FROMTABLE}

    ''' <summary>An empty cell has no depend (CNullDepend).</summary>
    Private Function ParseCells(ByVal aParser As CZenvitecDependParser, ByVal anCol As Integer, ByVal abIsViewProperty As Boolean) As Boolean
        Dim bResult As Boolean = True
        Dim strColumn As String = GetColName(anCol)
        For nRow As Integer = 0 To RowCount - 1
            Dim strRelation As String = CStr(m_Texts.Rows(nRow)(anCol)).Trim()
            Dim aDepend As CProcessDepend = CNullDepend.Exemplar
            If Array.IndexOf(m_gKeyColumns, strColumn) <> -1 Then
                aDepend = aParser.ParseConst(strRelation)
            ElseIf strRelation <> String.Empty Then
                aDepend = aParser.ParseProperty(strColumn, strRelation, abIsViewProperty)
            End If
            SetDepend(nRow, anCol, aDepend)
            aParser.Context.Failed = (aDepend Is CInvalidDepend.Exemplar)
            bResult = bResult AndAlso (aDepend IsNot CInvalidDepend.Exemplar)
        Next
        Return bResult
    End Function

#End Region

#Region " Columns and rows "

    ''' <summary>The name of the source table.</summary>
    Public ReadOnly Property Name() As String
        Get
            Return m_strName
        End Get
    End Property

    ''' <summary>True when parsed as a view property table that has view property columns.</summary>
    Public ReadOnly Property IsViewProperty() As Boolean
        Get
            Return m_bIsViewProperty
        End Get
    End Property

    ''' <summary>-1 for a missing column.</summary>
    Public Function GetColIndex(ByVal astrColumn As String) As Integer
        Return m_Texts.Columns.IndexOf(astrColumn)
    End Function

    ''' <summary>"" for a column without a name.</summary>
    Public Function GetColName(ByVal anCol As Integer) As String
        If anCol < 0 OrElse anCol >= m_Texts.Columns.Count Then Return String.Empty
        Return m_Texts.Columns(anCol).ColumnName
    End Function

    ''' <summary>The first row from anStart whose source texts meet the condition; -1 when none.</summary>
    Public Function Find(ByVal aCondition As CSelectCondition, ByVal anStart As Integer) As Integer
        For nRow As Integer = Math.Max(anStart, 0) To m_Texts.Rows.Count - 1
            If aCondition.IsMatch(m_Texts.Rows(nRow)) Then Return nRow
        Next
        Return -1
    End Function

    ''' <summary>A table of the rows that meet the condition, ordered by the text of astrSort ("" keeps the order).</summary>
    Public Function [Select](ByVal aCondition As CSelectCondition, ByVal astrSort As String) As CZenvitecDependTable
        Dim aRows As IEnumerable(Of Integer) = Enumerable.Range(0, m_Texts.Rows.Count).Where(Function(n) aCondition.IsMatch(m_Texts.Rows(n)))
        Dim nSortCol As Integer = GetColIndex(astrSort)
        If nSortCol <> -1 Then aRows = aRows.OrderBy(Function(n) CStr(m_Texts.Rows(n)(nSortCol)), StringComparer.Ordinal)
        Dim anRows As Integer() = aRows.ToArray()
        Dim aResult As New CZenvitecDependTable()
        aResult.m_strName = m_strName
        aResult.m_bIsViewProperty = m_bIsViewProperty
        aResult.Create(anRows.Length, m_Texts.Columns.Cast(Of DataColumn)().Select(Function(c) c.ColumnName).ToArray())
        For nRow As Integer = 0 To anRows.Length - 1
            For nCol As Integer = 0 To ColCount - 1
                aResult.SetDepend(nRow, nCol, GetDepend(anRows(nRow), nCol))
                aResult.m_Texts.Rows(nRow)(nCol) = m_Texts.Rows(anRows(nRow))(nCol)
            Next
        Next
        Return aResult
    End Function

#End Region

#Region " Values "

    ''' <summary>The cell's value as text; a cell with no depend, or one that resolves to no depend, gives its source text.</summary>
    Public Function GetItem(ByVal anRow As Integer, ByVal anCol As Integer) As String
        Dim aCell As CProcessDepend = GetDepend(anRow, anCol)
        Dim aDepend As CProcessDepend = aCell.Resolve(Nothing)
        If aCell IsNot CNullDepend.Exemplar AndAlso aDepend IsNot CInvalidDepend.Exemplar Then Return aDepend.ValueIfString
        If anRow < 0 OrElse anRow >= m_Texts.Rows.Count OrElse anCol < 0 OrElse anCol >= m_Texts.Columns.Count Then Return String.Empty
        Return CStr(m_Texts.Rows(anRow)(anCol))
    End Function

    ''' <summary>GetItem of astrValueCol in the first row whose astrKeyCol text is astrKey; "" when none.</summary>
    Public Function GetRefItem(ByVal astrKeyCol As String, ByVal astrValueCol As String, ByVal astrKey As String) As String
        Dim nRow As Integer = Find(New CSelectEqual(astrKeyCol, astrKey), 0)
        If nRow = -1 Then Return String.Empty
        Return GetItem(nRow, GetColIndex(astrValueCol))
    End Function

    ''' <summary>The first row whose value in anCol equals aValue (compared in aValue's type); -1 when none.</summary>
    Public Function FindValue(ByVal anCol As Integer, ByVal aValue As CProcessValue) As Integer
        If aValue Is Nothing OrElse aValue.IsNull Then Return -1
        Dim strValue As String = aValue.ToAnsiString()
        For nRow As Integer = 0 To RowCount - 1
            Dim aCell As New CProcessValue(GetDepend(nRow, anCol).Value, aValue.DataType)
            If Not aCell.IsNull AndAlso aCell.ToAnsiString() = strValue Then Return nRow
        Next
        Return -1
    End Function

    ''' <summary>The depend in anLabelCol of the row whose anValueCol holds aValue; CInvalidDepend when none.</summary>
    Public Overloads Function GetDepend(ByVal aValue As CProcessValue, ByVal anValueCol As Integer, ByVal anLabelCol As Integer) As CProcessDepend
        Dim nRow As Integer = FindValue(anValueCol, aValue)
        If nRow = -1 Then Return CInvalidDepend.Exemplar
        Return GetDepend(nRow, anLabelCol)
    End Function

#End Region

#Region " View properties "

    ''' <summary>
    ''' Applies the view properties of every row: the targets of the rows not holding aValue are
    ''' switched off, then those of the row holding it on. Returns the number switched on.
    ''' </summary>
    Public Function ResolveViewProperties(ByVal aValue As CProcessValue, ByVal anValueCol As Integer) As Integer
        Dim nSelected As Integer = FindValue(anValueCol, aValue)
        For nRow As Integer = 0 To RowCount - 1
            If nRow <> nSelected Then ApplyViewProperties(nRow, False)
        Next
        If nSelected = -1 Then Return 0
        Return ApplyViewProperties(nSelected, True)
    End Function

    ''' <summary>Applies the view properties of one row: on when aValue is a non-zero number, else off.</summary>
    Public Function ResolveViewProperties(ByVal anRow As Integer, ByVal aValue As CProcessValue) As Integer
        Dim nValue As Integer = 0
        Dim bEnabled As Boolean = aValue IsNot Nothing AndAlso aValue.GetValue(nValue) AndAlso nValue <> 0
        Return ApplyViewProperties(anRow, bEnabled)
    End Function

    Private Function ApplyViewProperties(ByVal anRow As Integer, ByVal abEnabled As Boolean) As Integer
        Dim nCount As Integer = 0
        For nCol As Integer = 0 To ColCount - 1
            Dim aViewDepend As CViewPropertyDepend = TryCast(GetDepend(anRow, nCol), CViewPropertyDepend)
            If aViewDepend IsNot Nothing Then nCount += aViewDepend.SetEnabled(abEnabled)
        Next
        Return nCount
    End Function

#End Region

End Class

''' <summary>One row of a depend table: the depend of a property (column) by name.</summary>
Public Class CZenvitecDependRecord

    Private ReadOnly m_Table As CZenvitecDependTable
    Private ReadOnly m_nRow As Integer

    ''' <summary>anRow may be -1 (no row): every property then has no depend.</summary>
    Public Sub New(ByVal aTable As CZenvitecDependTable, ByVal anRow As Integer)
        m_Table = aTable
        m_nRow = anRow
    End Sub

    ''' <summary>Never Nothing: a missing column or row gives CNullDepend.Exemplar (no depend).</summary>
    Public Function GetDepend(ByVal astrPropName As String) As CProcessDepend
        If m_Table Is Nothing OrElse m_nRow < 0 Then Return CNullDepend.Exemplar
        Dim nCol As Integer = m_Table.GetColIndex(astrPropName)
        If nCol = -1 Then Return CNullDepend.Exemplar
        Return m_Table.GetDepend(m_nRow, nCol)
    End Function

    ''' <summary>The same row of the provider's clone of the table.</summary>
    Public Function Clone(ByVal aProvider As ICloneProvider) As CZenvitecDependRecord
        Return New CZenvitecDependRecord(DirectCast(CCloneDependTableProvider.SelfCloneOf(aProvider, m_Table), CZenvitecDependTable), m_nRow)
    End Function

    ''' <summary>A new table with every record cloned; Nothing gives Nothing.</summary>
    Public Shared Function Clone(ByVal aRecords As Hashtable, ByVal aProvider As ICloneProvider) As Hashtable
        If aRecords Is Nothing Then Return Nothing
        Dim aResult As New Hashtable()
        For Each aEntry As DictionaryEntry In aRecords
            aResult.Add(aEntry.Key, DirectCast(aEntry.Value, CZenvitecDependRecord).Clone(aProvider))
        Next
        Return aResult
    End Function

End Class
