Option Strict On
Option Explicit On 

Imports ICS.Libraries.Core
Imports ICS.Libraries.EventLog
Imports ICS.Libraries.ProcessModel
Imports ICS.Libraries.VirtDatabase

''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
'' CZenvitecBlockTable
''
'' Provides access to the block table of a zenvitec model
'' Contains a list of the existing blocks and their types
''
Public Class CZenvitecBlockTable
    Inherits CProcessBlockTable

    '''''
    '' The types of the events
    '''''
    Public Const EVENTS As String = "_EVENTS"

    ''''''
    '' The block table
    ''''''
    Private Const BLOCKTABLE As String = "_DTMBLOCKTABLE"

    ''''''
    '' The database
    ''''''
    Private m_Database As CZenvitecDatabase

    ''''''
    '' The block table
    ''''''
    Private m_BlockTable As CDatabaseTable

    ''' <summary>
    ''' This constructor leaves m_Database unset.
    ''' </summary>
    Protected Sub New()
        MyBase.New()
    End Sub

    ''''''
    '' With each block there is a key and a type stored
    ''
    '' @param aModelDatabase the database containing the block table
    ''''''
    Public Sub New(ByVal aModelDatabase As CZenvitecModelDatabase)
        MyBase.New()
        m_Database = aModelDatabase.Database
    End Sub

    ''''''
    '' Closes the block table
    ''''''
    Public Overrides Sub Close()
    End Sub

    ''''''
    '' Creates a new block table
    ''''''
    Public Overrides Function [New]() As Boolean

        Try

            ' create a new block table
            m_BlockTable = New CZenvitecTable(BLOCKTABLE)

            ' add the necessary columns
            m_BlockTable.AddCol("From Table")
            ' Column 0 holds the block type and column 1 the key's NameId. GetBlockInfo reads
            ' them by these indices, so the column order must not change.
            m_BlockTable.AddCol("Name")

            Return True

        Catch Ex As Exception

            CTraceLog.TraceErrorException(Ex)

        End Try

        Return False
    End Function

    ''''''
    '' Opens the block table
    ''''''
    Public Overrides Function Open() As Boolean

        Return (Not (m_BlockTable Is Nothing))

    End Function

    ''''''
    '' Saves the block table
    ''''''
    Public Overrides Function Save() As Boolean

        Return True

    End Function

    ''''''
    '' Adds block information to the block table
    ''''''
    Public Overrides Function AddBlockInfo(ByVal aBlockKey As CProcessKey, ByVal astrType As String) As Boolean

        Try

            ' Duplicates are detected by NameId alone. A repeated NameId with a different type
            ' is ignored, the first type stays, and True is still returned.
            If (m_BlockTable.Find("Name", aBlockKey.NameId, 0) = -1) Then

                m_BlockTable.AddRow(New String() {astrType, aBlockKey.NameId})

            End If

            Return True

        Catch Ex As Exception

            CTraceLog.TraceErrorException(Ex)

        End Try

        Return False

    End Function

    ''''''
    '' Get the number of stored blocks
    ''''''
    Public Overrides ReadOnly Property BlockCount() As Integer
        Get
            Return m_BlockTable.RowCount
        End Get
    End Property

    ''''''
    '' Get a block key and a block type for a  given index 
    ''''''
    Public Overrides Sub GetBlockInfo( _
        ByVal anIndex As Integer, _
        ByRef aBlockKey As CProcessKey, _
        ByRef astrType As String)

        ' An index at or past BlockCount yields the empty key and an empty type instead of an
        ' exception.
        If (anIndex < BlockCount) Then

            ' The key is rebuilt from the stored NameId string.
            aBlockKey = New CProcessKey(m_BlockTable.GetItemString(anIndex, 1))
            astrType = m_BlockTable.GetItemString(anIndex, 0)

        Else

            aBlockKey = CProcessKey.cEmptyKey
            astrType = String.Empty

        End If

    End Sub

End Class
