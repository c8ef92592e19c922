' Defers the parsing of one property relation until Create is called. It keeps the property name,
' the relation text and a parse provider; Create borrows a parser from the provider, parses the
' relation just in time and hands the parser back.
Imports ICS.Libraries.Core
Imports ICS.Libraries.ProcessModel
Public Class CJitDependSource
	Implements IJitDependSource
	Private m_strProperty As String = String.Empty
	Private m_strRelation As String = String.Empty
	Private m_ParseProvider As IDependParseProvider = Nothing

	Public Sub New(ByVal astrProperty As String, ByVal astrRelation As String, ByVal aParseProvider As IDependParseProvider)
		m_strProperty = astrProperty
		m_strRelation = astrRelation
		m_ParseProvider = aParseProvider
	End Sub

	Protected Sub New(ByVal aDepend As CJitDependSource, ByVal aProvider As ICloneProvider)
		m_strProperty = aDepend.m_strProperty
		m_strRelation = aDepend.m_strRelation
		' The strings are copied as they are, while the parse provider is replaced by the
		' provider's clone.
		m_ParseProvider = CType(CCloneProxy.SelfCloneOf(aProvider, aDepend.m_ParseProvider), IDependParseProvider)
	End Sub

	Private Function Create() As CProcessDepend Implements IJitDependSource.Create
		' Without a parse provider, the relation text itself becomes a constant dependency.
		If m_ParseProvider Is Nothing Then
			Return New CConstDepend(m_strRelation)
		End If
		Dim depend As CProcessDepend
		Dim parser As CZenvitecDependParser = m_ParseProvider.Create()
		If parser Is Nothing Then
			' When the provider cannot supply a parser, the invalid exemplar is returned and
			' Completed is not called.
			Return CInvalidDepend.Exemplar
		End If
		depend = parser.JitParse(m_strProperty, m_strRelation)
		' The parser goes back to the provider only after JitParse has produced the depend.
		m_ParseProvider.Completed(parser)
		Return depend
	End Function

	Private Function [Resume](ByVal reEntryPoint As ICloneReEntryPoint, ByVal original As ICloneSource, ByVal provider As ICloneProvider) As Boolean Implements ICloneSource.[Resume]
		Return False
	End Function

	Private Function SelfClone(ByVal provider As ICloneProvider) As ICloneSource Implements ICloneSource.SelfClone
		Return New CJitDependSource(Me, provider)
	End Function
End Class
