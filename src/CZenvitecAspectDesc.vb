Option Strict On
Option Explicit On 

Imports ICS.Libraries.Core
Imports ICS.Libraries.ProcessModel
Imports ICS.Libraries.VirtDatabase


''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
'' CZenvitecAspectDesc
''
'' Provides access to a zenvitec param list
'' note that this is a static (readonly) collection by now
''
Public Class CZenvitecAspectDesc
    Inherits CProcessAspectDesc

    ''''''
    '' The name of the aspect definition
    ''''''
    Private m_strName As String = String.Empty

    ''''''
    '' The params
    ''''''
    Private m_Params As CZenvitecTreeTable = Nothing

    ''''''
    '' Initialize the aspect with an existing param list
    ''''''
    Public Sub New(ByVal aDatabase As CZenvitecDatabase, ByVal astrName As String)
        m_strName = astrName

        Dim SelectCondition As CSelectCondition
        Dim Params As CZenvitecTreeTable

        ' Every construction runs the joined query again.
        Dim JoinedTable As New CZenvitecJoinedTreeTable()
        JoinedTable.Open(aDatabase)

        SelectCondition = New CSelectEqual("From Table", "_PARAMETER")
        Params = JoinedTable.Select(SelectCondition, String.Empty)

        ' Keeps the parameter rows whose Parent ID equals the aspect name, which is a
        ' directory ID when created by the block description. Rows are ordered by SortID, so
        ' tag indices follow that order.
        SelectCondition = New CSelectEqual("Parent ID", astrName)

        m_Params = Params.Select(SelectCondition, "SortID")

    End Sub

    ''''''
    '' Gets the name of the aspect
    ''''''
    Public Overrides ReadOnly Property AspectName() As String
        Get
            Return m_strName
        End Get
    End Property

    ''''''
    '' Gets the count of contained tags
    ''''''
    Public Overrides ReadOnly Property TagCount() As Integer
        Get
            Return m_Params.RowCount
        End Get
    End Property

    ''''''
    '' Gets the name of a contained tag
    ''''''
    Public Overrides Function GetTagName(ByVal anIndex As Integer) As String
        Return m_Params.GetItemID(anIndex)
    End Function

End Class
