Imports System.Globalization
Imports ICS.Libraries.EventLog
Imports ICS.Libraries.ProcessModel
Imports ICS.Libraries.VirtDatabase

''' <summary>
''' The tables of a device model: a DataSet XML file (one table per model table) loaded with
''' DataSet.ReadXml, plus the tables added in memory. SelectVersion picks the version row that maps
''' main types to table names.
''' </summary>
Public Class CZenvitecDatabase

    Private m_DataSet As DataSet = Nothing
    Private m_EventLog As IEventLog
    Private m_VersionTable As CZenvitecVersionTable = Nothing

    Public Sub New(ByVal aEventLog As IEventLog)
        m_EventLog = aEventLog
    End Sub

    Public Function Open(ByVal astrFileName As String) As Boolean
        Close()
        Try
            Dim aDataSet As New DataSet()
            ' The file carries no column types; a SortID orders as the number it is in the model.
            aDataSet.InferXmlSchema(astrFileName, Nothing)
            For Each aTable As DataTable In aDataSet.Tables
                If aTable.Columns.Contains("SortID") Then aTable.Columns("SortID").DataType = GetType(Integer)
            Next
            aDataSet.ReadXml(astrFileName)
            m_DataSet = aDataSet
            Return True
        Catch ex As Exception
            CTraceLog.TraceErrorExceptionCC(m_EventLog, ex)
        End Try
        Return False
    End Function

    Public Sub Close()
        m_DataSet = Nothing
        m_VersionTable = Nothing
    End Sub

    Public ReadOnly Property IsOpen() As Boolean
        Get
            Return m_DataSet IsNot Nothing
        End Get
    End Property

    Public ReadOnly Property EventLog() As IEventLog
        Get
            Return m_EventLog
        End Get
    End Property

    ''' <summary>Adds a table made in memory, so Open and TryOpen find it by name; False if the name is taken.</summary>
    Public Function AddTable(ByVal aTable As CZenvitecTable) As Boolean
        If m_DataSet Is Nothing OrElse m_DataSet.Tables.Contains(aTable.TableName) Then Return False
        m_DataSet.Tables.Add(aTable.Data)
        Return True
    End Function

    Friend Function GetDataTable(ByVal astrTableName As String) As DataTable
        If m_DataSet Is Nothing OrElse String.IsNullOrEmpty(astrTableName) Then Return Nothing
        Return m_DataSet.Tables(astrTableName)
    End Function

    ''' <summary>Selects the one version row matching the four keys; False when there is none.</summary>
    Public Function SelectVersion(ByVal aVersionDesc As CVersionDesc) As Boolean
        m_VersionTable = Nothing
        Dim aTable As New CZenvitecVersionTable()
        If Not aTable.Open(Me) Then Return False
        m_VersionTable = aTable.SelectVersion(aVersionDesc)
        Return m_VersionTable IsNot Nothing
    End Function

    ''' <summary>The version table narrowed to the selected row; Nothing before SelectVersion.</summary>
    Public Function GetThisVersionTable() As CZenvitecVersionTable
        Return m_VersionTable
    End Function

    ''' <summary>The table name of a main type for the selected version; the type itself when unmapped.</summary>
    Public Function GetTableNameOfMainType(ByVal astrType As String) As String
        If m_VersionTable Is Nothing Then Return astrType
        Return m_VersionTable.GetTableNameOfMainType(astrType)
    End Function

End Class

''' <summary>
''' A device model opened from its file for one version, with the language files beside it
''' ("&lt;model&gt;_&lt;lang&gt;.xml", each holding a _LANGUAGE table).
''' </summary>
Public Class CZenvitecModelDatabase
    Inherits CModelDatabase
    Implements IDatabaseProvider

    Private m_Database As CZenvitecDatabase
    Private m_strFileName As String = String.Empty

    Public Sub New(ByVal aEventLog As IEventLog)
        MyBase.New()
        m_Database = New CZenvitecDatabase(aEventLog)
    End Sub

    ''' <summary>Loads the model file, selects the version and opens the default language.</summary>
    Public Overloads Function Open(ByVal astrFileName As String, ByVal aVersionDesc As CVersionDesc) As Boolean
        m_strFileName = astrFileName
        If Not m_Database.Open(astrFileName) Then Return False
        If Not m_Database.SelectVersion(aVersionDesc) Then
            Close()
            Return False
        End If
        Return MyBase.Open()
    End Function

    Public Overrides Sub Close()
        m_Database.Close()
        MyBase.Close()
    End Sub

    Public ReadOnly Property Database() As CZenvitecDatabase
        Get
            Return m_Database
        End Get
    End Property

    Public Overrides ReadOnly Property IsOpen() As Boolean
        Get
            Return m_Database.IsOpen
        End Get
    End Property

    Public Overrides ReadOnly Property Name() As String
        Get
            Return IO.Path.GetFileNameWithoutExtension(m_strFileName)
        End Get
    End Property

    ''' <summary>The table of a main type for the selected version, or of this name; Nothing if missing.</summary>
    Public Overrides Function GetTable(ByVal astrTableName As String) As CDatabaseTable Implements IDatabaseProvider.GetTable
        Dim aTable As New CZenvitecVerDependTable()
        If Not aTable.OpenTypeOf(m_Database, astrTableName) Then Return Nothing
        Return aTable
    End Function

    ''' <summary>The table of this name, the same for all versions; Nothing if missing.</summary>
    Public Overrides Function GetCommonTable(ByVal astrTableName As String) As CDatabaseTable
        Dim aTable As New CZenvitecTable()
        If Not aTable.Open(m_Database, astrTableName) Then Return Nothing
        Return aTable
    End Function

    Public Overrides ReadOnly Property VersionRange() As CProcessRange
        Get
            Dim aVersion As CZenvitecVersionTable = m_Database.GetThisVersionTable()
            If aVersion Is Nothing Then Return New CProcessRange()
            Return aVersion.VersionRange
        End Get
    End Property

    Protected Overrides Function CreateLanguageTable() As CLanguageTable
        Return New CZenvitecLanguageTable()
    End Function

    ''' <summary>
    ''' The language files beside the model; the default language is the one of the current UI
    ''' culture when there is a file for it, else the first found. Nothing without language files.
    ''' </summary>
    Protected Overrides Function GetLanguageDesc() As CLanguageDesc
        If Not IsOpen Then Return Nothing
        Dim astrLanguages As String() = CDictionaryDesc.GetAvailableLanguages(IO.Path.GetFullPath(m_strFileName))
        If astrLanguages.Length = 0 Then Return Nothing
        Dim strLanguage As String = CultureInfo.CurrentUICulture.ThreeLetterISOLanguageName
        If Array.IndexOf(astrLanguages, strLanguage) = -1 Then strLanguage = astrLanguages(0)
        Dim strBase As String = IO.Path.Combine(IO.Path.GetDirectoryName(IO.Path.GetFullPath(m_strFileName)), Name)
        Return New CDictionaryDesc(strBase, strLanguage)
    End Function

#Region " IDatabaseProvider "
    Public Function GetKeyEntryTable(ByVal astrTableName As String) As CKeyEntryTable Implements IDatabaseProvider.GetKeyEntryTable
        Dim aTable As CZenvitecTable = DirectCast(GetTable(astrTableName), CZenvitecTable)
        If aTable Is Nothing Then Return Nothing
        Return New CKeyEntryTable(aTable)
    End Function

    ''' <summary>The text of a key in the open language; "" when unknown.</summary>
    Public Function GetDictionaryText(ByVal astrKey As String) As String Implements IDatabaseProvider.GetDictionaryText
        If LanguageTable Is Nothing Then Return String.Empty
        Return LanguageTable.GetText(astrKey)
    End Function
#End Region

End Class
