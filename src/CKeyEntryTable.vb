' Reads key/value pairs from a table whose default columns are "Key" and "Entry". It can look up
' single keys, or scan every row of two named columns into a Hashtable. All insertions pass
' through AddPair, which keeps the first value for a duplicate key and logs the clash instead of
' throwing, so a table with repeated keys still yields a usable map.
Imports ICS.Libraries.EventLog

' ********** CKeyEntryTable **********
Public Class CKeyEntryTable
    Inherits CZenvitecTable

    ' ---------- internal data ----------

    Private Const KEY As String = "Key"
    Private Const ENTRY As String = "Entry"


    ' ---------- constructor ----------

    Public Sub New()
    End Sub

    Public Sub New(ByVal aTable As CZenvitecTable)
        MyBase.New(aTable)
    End Sub

    ' ---------- private methods ----------

    Private Sub AddPair(ByVal aHashTable As System.Collections.Hashtable, ByVal aKey As String, ByVal aValue As String)
        Try
            aHashTable.Add(aKey, aValue)
        Catch ex As ArgumentException
            ' A duplicate key makes Hashtable.Add throw ArgumentException; the first value stays
            ' in the table and the clash is logged with the table name.
            CTraceLog.TraceErrorCC(m_EventLog, "Double defined key '{0}' in table {1}.", aKey, TableName)
        Catch aException As Exception
            CTraceLog.TraceErrorExceptionCC(m_EventLog, aException)
        End Try
    End Sub

    ' ---------- public properties ----------

    Public Function GetEntryByKey(ByVal aKey As String, ByVal aRefColumn As String) As String
        Dim aValue As String = String.Empty
        ' Looks up the row whose Key column matches aKey and takes its aRefColumn cell; aValue
        ' starts empty, so it stays empty unless GetRefString fills it.
        GetRefString(KEY, aRefColumn, aKey, aValue)
        Return aValue
    End Function

    Public Function GetEntryByKeyAndColumn(ByVal aKey As String, ByVal aSearchColumn As String, ByVal aRefColumn As String) As String
        Dim aValue As String = String.Empty
        GetRefString(aSearchColumn, aRefColumn, aKey, aValue)
        Return aValue
    End Function

    Public Function GetEntries() As System.Collections.Hashtable
        Return GetEntries(KEY, ENTRY)
    End Function

    Public Function GetEntries(ByVal aKeys() As String, ByVal aValueColumn As String) As System.Collections.Hashtable
        Dim aHashTable As New System.Collections.Hashtable
        ' Nothing selects the default Entry column; each listed key is then looked up one by one,
        ' so a key missing from the table still gets an entry with whatever GetEntryByKey returns.
        If aValueColumn Is Nothing Then
            aValueColumn = ENTRY
        End If

        If aKeys IsNot Nothing Then
            For aIndex As Integer = 0 To aKeys.Length - 1
                Dim aKey As String = aKeys(aIndex)
                AddPair(aHashTable, aKey, GetEntryByKey(aKey, aValueColumn))
            Next
        End If
        Return aHashTable
    End Function

    Public Function GetEntries(ByVal aKeyColumn As String, ByVal aValueColumn As String) As System.Collections.Hashtable
        Dim aHashTable As New System.Collections.Hashtable
        Dim aKeyIndex As Integer = GetColIndex(aKeyColumn)
        Dim aValueIndex As Integer = GetColIndex(aValueColumn)

        ' If either column is absent (index below zero) the result is an empty Hashtable; rows
        ' whose key cell is empty are skipped rather than added.
        If (aKeyIndex >= 0) AndAlso (aValueIndex >= 0) Then
            For aRow As Integer = 0 To RowCount - 1
                Dim aKey As String = GetItemString(aRow, aKeyIndex)
                If aKey <> String.Empty Then
                    Dim aValue As String = GetItemString(aRow, aValueIndex)
                    AddPair(aHashTable, aKey, aValue)
                End If
            Next
        End If
        Return aHashTable
    End Function

    Public Function GetTypeNameEntries() As System.Collections.Hashtable
        ' Same row scan, mapping the TYPE column to the NAME column.
        Return GetEntries(TYPE, NAME)
    End Function

End Class
