' Stand-in for the outside library IXRIRIO.TurboDataSet (not available): CTurboDataTable, a handle
' on a System.Data.DataTable that table classes pass to each other.

Namespace IXRIRIO.TurboDataSet

    Public Class CTurboDataTable
        Private ReadOnly m_Table As DataTable

        Public Sub New(ByVal aTable As DataTable)
            m_Table = aTable
        End Sub

        Public ReadOnly Property Table As DataTable
            Get
                Return m_Table
            End Get
        End Property
    End Class

End Namespace
