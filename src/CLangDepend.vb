' Holds one language-table text as a string dependency value. Parse accepts only a text reference,
' remembers the extracted key and stores the looked-up text; SetLanguage later swaps in the text
' for the same key from another table. GetValue ignores its arguments and always yields the
' current text, typed as String.
Imports System

' Imports the Zenvitec-View data model

' Imports the core of LANTAVIA libraries
Imports ICS.Libraries.Core

' Imports the eventlog of libraries
Imports ICS.Libraries.EventLog

' Imports the process model of LANTAVIA libraries
Imports ICS.Libraries.ProcessModel

' --------------------------------------------------------------------------- '
' --- Namespace ------------------------------------------------------------ '
' --------------------------------------------------------------------------- '

' --------------------------------------------------------------------------- '
' --- class ---------------------------------------------------------------- '
' --------------------------------------------------------------------------- '
Public Class CLangDepend
	Inherits CDependFuncArg

	Private m_strKey As String = String.Empty
	Private m_strItem As String = String.Empty

	Public Sub New()
	End Sub
	Protected Overrides Function GetValue(ByVal argValues() As CProcessValue) As CProcessValue
		Return New CProcessValue(m_strItem, TypeCode.String)
	End Function

	Public Function Parse(ByVal astrKey As String, ByVal aLanguageTable As CLanguageTable) As Boolean
		Dim strKey As String = String.Empty
		If Not CZenvitecLanguageTable.IsTextRef(astrKey, strKey) Then
			Return False
		End If
		m_strKey = strKey
		If aLanguageTable.Contains(strKey) Then
			m_strItem = aLanguageTable.GetText(strKey)
		Else
			' An unknown key keeps the full reference string as the text, and Parse still reports
			' success.
			m_strItem = astrKey
		End If
		Return True
	End Function

	Public Function SetLanguage(ByVal aLanguageTable As CLanguageTable) As Boolean
		' Fails before any successful Parse, since the key is still empty.
		If m_strKey = String.Empty Then
			Return False
		End If

		' A table without the key leaves the previous text unchanged and reports False.
		If Not aLanguageTable.Contains(m_strKey) Then
			Return False
		End If
		m_strItem = aLanguageTable.GetText(m_strKey)
		Return True
	End Function

End Class
