''' <summary>
''' Gives the application environment access to the tables and texts of the open model.
''' </summary>
Public Interface IDatabaseProvider
    Function GetKeyEntryTable(ByVal astrTableName As String) As CKeyEntryTable
    Function GetTable(ByVal astrTableName As String) As ICS.Libraries.VirtDatabase.CDatabaseTable
    Function GetDictionaryText(ByVal astrKey As String) As String
End Interface
