' Abstract base for a model database that loads a language table once the database is open. Open
' asks the subclass for a language descriptor and, if there is one, loads its default language
' through OpenLanguage. OpenLanguage needs IsOpen to be true, creates the table on first use,
' opens the descriptor for the requested id, lets the table read from it, then closes the
' descriptor.
Imports ICS.Libraries.Core
Imports ICS.Libraries.VirtDatabase
Imports ICS.Libraries.ProcessModel

Public MustInherit Class CModelDatabase

	Private m_LanguageTable As CLanguageTable

	Protected MustOverride Function CreateLanguageTable() As CLanguageTable

	Protected MustOverride Function GetLanguageDesc() As CLanguageDesc

	Public MustOverride ReadOnly Property IsOpen() As Boolean

	Public MustOverride ReadOnly Property Name() As String

	Public MustOverride Function GetTable(ByVal astrTableName As String) As CDatabaseTable

	Public MustOverride Function GetCommonTable(ByVal astrTableName As String) As CDatabaseTable

	Public MustOverride ReadOnly Property VersionRange() As CProcessRange

	Protected Sub New()
		m_LanguageTable = Nothing
	End Sub

	Protected Function OpenLanguage(ByVal aLangDesc As CLanguageDesc, ByVal astrLanguageId As String) As Boolean

		If IsOpen = False OrElse aLangDesc Is Nothing Then Return False

		' The table is created once and reused for later language switches, so LanguageTable stays
		' Nothing until a language is first opened on an open database.
		If m_LanguageTable Is Nothing Then m_LanguageTable = CreateLanguageTable()

		If aLangDesc.Open(astrLanguageId) = False Then Return False

		OpenLanguage = m_LanguageTable.Open(aLangDesc)

		' Runs whether or not the table opened, but the early return above skips it when the
		' descriptor's own Open fails.
		aLangDesc.Close()

	End Function

	Public ReadOnly Property LanguageTable() As CLanguageTable
		Get
			Return m_LanguageTable
		End Get
	End Property

	Public ReadOnly Property LanguageId() As String
		Get
			If m_LanguageTable Is Nothing Then
				Return String.Empty
			Else
				Return m_LanguageTable.LanguageId
			End If
		End Get
	End Property

	Public Overridable Function Open() As Boolean

		Dim lLanguage As CLanguageDesc = GetLanguageDesc()
		' Without a descriptor there is nothing to load, and Open still reports success.
		If lLanguage Is Nothing Then Return True

		Return OpenLanguage(lLanguage, lLanguage.DefaultLanguageId)

	End Function

	Public Overridable Sub Close()

	End Sub

	Public Overridable Function OpenLanguage(ByVal astrLanguageId As String) As Boolean

		Return OpenLanguage(GetLanguageDesc(), astrLanguageId)

	End Function

End Class
