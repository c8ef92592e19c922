' Stand-in for the outside library ICS.Libraries.VirtDatabase (not available): row selection
' conditions for CDatabaseTable.Find and selection.

Namespace ICS.Libraries.VirtDatabase

    ''' <summary>A test of one table row.</summary>
    Public MustInherit Class CSelectCondition
        Public MustOverride Function IsMatch(ByVal aRow As DataRow) As Boolean
    End Class

    ''' <summary>Met when the row's cell in the column, as text, equals the value (ordinal; an empty cell is "").</summary>
    Public Class CSelectEqual
        Inherits CSelectCondition

        Private ReadOnly m_strColumn As String
        Private ReadOnly m_strValue As String

        Public Sub New(ByVal astrColumn As String, ByVal astrValue As String)
            m_strColumn = astrColumn
            m_strValue = If(astrValue, String.Empty)
        End Sub

        Public Overrides Function IsMatch(ByVal aRow As DataRow) As Boolean
            Dim n As Integer = aRow.Table.Columns.IndexOf(m_strColumn)
            If n = -1 Then Return False
            Return String.Equals(CDatabaseTable.CellText(aRow(n)), m_strValue, StringComparison.Ordinal)
        End Function
    End Class

    ''' <summary>Met when both conditions are met.</summary>
    Public Class CSelectAnd
        Inherits CSelectCondition

        Private ReadOnly m_Left As CSelectCondition
        Private ReadOnly m_Right As CSelectCondition

        Public Sub New(ByVal aLeft As CSelectCondition, ByVal aRight As CSelectCondition)
            m_Left = aLeft
            m_Right = aRight
        End Sub

        Public Overrides Function IsMatch(ByVal aRow As DataRow) As Boolean
            Return m_Left.IsMatch(aRow) AndAlso m_Right.IsMatch(aRow)
        End Function
    End Class

End Namespace
