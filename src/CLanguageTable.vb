''' <summary>
''' Describes where the language tables of a model are: TableCount sources, each with an ID and a
''' table name, for the language opened with Open.
''' </summary>
Public MustInherit Class CLanguageDesc

    Protected Sub New()
    End Sub

    Public MustOverride Sub Close()
    Public MustOverride Function Open(ByVal astrLanguageId As String) As Boolean
    Public MustOverride ReadOnly Property DefaultLanguageId() As String
    Public MustOverride ReadOnly Property LanguageId() As String
    Public MustOverride ReadOnly Property TableCount() As Integer
    Public MustOverride Function GetTableId(ByVal anIndex As Integer) As String
    Public MustOverride Function GetTableName(ByVal anIndex As Integer) As String

End Class

''' <summary>
''' The texts of one language, key to text. Each source of the description is a DataSet XML file
''' "&lt;table id&gt;.xml" holding the named table with the columns "Key" and "Text"; a missing file
''' is skipped. For equal keys the first text is kept.
''' </summary>
Public Class CLanguageTable

    Public Const KEY As String = "Key"
    Public Const TEXT As String = "Text"

    Private m_strLanguageId As String = String.Empty
    Private m_Texts As New Dictionary(Of String, String)

    ''' <summary>Loads the texts of the description's language; when none loads, the open language stays.</summary>
    Public Function Open(ByVal aLangDesc As CLanguageDesc) As Boolean
        Dim aTexts As New Dictionary(Of String, String)
        Dim nLoaded As Integer = 0
        For i As Integer = 0 To aLangDesc.TableCount - 1
            Dim strFile As String = aLangDesc.GetTableId(i) & ".xml"
            If Not IO.File.Exists(strFile) Then Continue For
            Dim aSet As New DataSet()
            aSet.ReadXml(strFile)
            Dim aTable As DataTable = aSet.Tables(aLangDesc.GetTableName(i))
            If aTable Is Nothing OrElse Not aTable.Columns.Contains(KEY) OrElse Not aTable.Columns.Contains(TEXT) Then Continue For
            For Each aRow As DataRow In aTable.Rows
                Dim strKey As String = aRow(KEY).ToString()
                If strKey <> String.Empty AndAlso Not aTexts.ContainsKey(strKey) Then aTexts.Add(strKey, aRow(TEXT).ToString())
            Next
            nLoaded += 1
        Next
        If nLoaded = 0 Then Return False
        m_Texts = aTexts
        m_strLanguageId = aLangDesc.LanguageId
        Return True
    End Function

    Public ReadOnly Property LanguageId() As String
        Get
            Return m_strLanguageId
        End Get
    End Property

    Public Function Contains(ByVal astrKey As String) As Boolean
        Return m_Texts.ContainsKey(astrKey)
    End Function

    ''' <summary>The text of the key, or an empty string for an unknown key.</summary>
    Public Function GetText(ByVal astrKey As String) As String
        Dim strText As String = Nothing
        If Not m_Texts.TryGetValue(astrKey, strText) Then Return String.Empty
        Return strText
    End Function

End Class

''' <summary>
''' Language table of a model. A text reference in a relation cell is the key in braces, e.g.
''' "{TXT_TEMP}"; the parser's LANGUAGEREF prefix is "{".
''' </summary>
Public Class CZenvitecLanguageTable
    Inherits CLanguageTable

    Public Const TEXTREF_BEGIN As String = "{"
    Public Const TEXTREF_END As String = "}"

    Public Shared Function IsTextRef(ByVal astrText As String, ByRef astrKey As String) As Boolean
        If astrText Is Nothing Then Return False
        Dim strText As String = astrText.Trim()
        If strText.Length <= TEXTREF_BEGIN.Length + TEXTREF_END.Length OrElse _
           Not strText.StartsWith(TEXTREF_BEGIN, StringComparison.Ordinal) OrElse _
           Not strText.EndsWith(TEXTREF_END, StringComparison.Ordinal) Then Return False
        astrKey = strText.Substring(TEXTREF_BEGIN.Length, strText.Length - TEXTREF_BEGIN.Length - TEXTREF_END.Length).Trim()
        Return True
    End Function

End Class
