' Extends a dependency table with the row positions of a main table's special entries (primary
' protocol, global validation, online and device diagnosis) and the index of its Name column, so
' those entries can be read directly. Create copies the dependency table without a clone provider
' and records these positions, where -1 marks an absent entry. The table also maps Type keys to
' Name values and skips function keys.
Imports System.Collections

Imports ICS.Libraries.Core
Imports ICS.Libraries.ProcessModel


Public Class CMainDependTable
	Inherits CZenvitecDependTable
	' Membervariables
	Private m_nValueCol As Integer = -1
	Private m_nPrimProtocol As Integer = -1
	Private m_nGlobalValidate As Integer = -1
	Private m_nOnlineDiagnosis As Integer = -1
	Private m_nDeviceDiagnosis As Integer = -1

	' Construktion
	Protected Sub New(ByVal aDependTable As CZenvitecDependTable)
		MyBase.New(aDependTable, Nothing)
	End Sub

	''' <summary>
	''' The recorded indices are copied unchanged alongside the base-table clone.
	''' </summary>
	Public Sub New(ByVal aDependTable As CMainDependTable, ByVal aProvider As ICloneProvider)
		MyBase.New(aDependTable, aProvider)
		m_nValueCol = aDependTable.m_nValueCol
		m_nPrimProtocol = aDependTable.m_nPrimProtocol
		m_nGlobalValidate = aDependTable.m_nGlobalValidate
		m_nOnlineDiagnosis = aDependTable.m_nOnlineDiagnosis
		m_nDeviceDiagnosis = aDependTable.m_nDeviceDiagnosis
	End Sub

	Public Shared Function Create(ByVal aDependTable As CZenvitecDependTable, ByVal aMainTable As CZenvitecMainTable) As CMainDependTable
		Dim depTable As New CMainDependTable(aDependTable)
		' Every special-row getter reads from this Name column.
		depTable.m_nValueCol = aDependTable.GetColIndex("Name")
		depTable.m_nPrimProtocol = aMainTable.PrimProtocolRow
		depTable.m_nGlobalValidate = aMainTable.GlobalValidateRow
		depTable.m_nOnlineDiagnosis = aMainTable.OnlineDiagnosisRow
		depTable.m_nDeviceDiagnosis = aMainTable.DeviceDiagnosisRow
		Return depTable
	End Function

	Public ReadOnly Property GlobalValidate() As CProcessDepend
		Get
			' An absent row yields the invalid exemplar rather than an error; the next two getters
			' follow the same rule.
			If m_nGlobalValidate = -1 Then
				Return CInvalidDepend.Exemplar
			End If
			Return GetDepend(m_nGlobalValidate, m_nValueCol)
		End Get
	End Property

	Public ReadOnly Property OnlineDiagnosis() As CProcessDepend
		Get
			If m_nOnlineDiagnosis = -1 Then
				Return CInvalidDepend.Exemplar
			End If
			Return GetDepend(m_nOnlineDiagnosis, m_nValueCol)
		End Get
	End Property

	Public ReadOnly Property DeviceDiagnosis() As CProcessDepend
		Get
			If m_nDeviceDiagnosis = -1 Then
				Return CInvalidDepend.Exemplar
			End If
			Return GetDepend(m_nDeviceDiagnosis, m_nValueCol)
		End Get
	End Property

	' Access
	Public ReadOnly Property PrimProtocol() As String
		Get
			' An absent protocol row yields an empty string; otherwise the result is the text of
			' the depend's value in that row's Name column.
			If m_nPrimProtocol = -1 Then
				Return String.Empty
			End If
			Return GetDepend(m_nPrimProtocol, m_nValueCol).Value.ToString()
		End Get
	End Property

	Public Overloads Function GetItem(ByVal astrKey As String) As String
		' Function keys never resolve; any other key is looked up with Type as the key column and
		' Name as the value column.
		If CZenvitecMainTable.IsFunction(astrKey) Then
			Return String.Empty
		End If
		Return GetRefItem("Type", "Name", astrKey)
	End Function

	Public Function GetAllItems(ByVal abIgnoreEmptyKeys As Boolean) As Hashtable
		Dim translations As New Hashtable()
		' split all properties
		Dim nKeyIndex As Integer = GetColIndex("Type")
		For nRow As Integer = 0 To RowCount - 1
			Dim strKey As String = GetItem(nRow, nKeyIndex)
			' Empty keys are skipped only on request; otherwise an empty key is passed on to the
			' function-key check and may be added.
			If strKey = String.Empty AndAlso abIgnoreEmptyKeys Then
				' ignore empty keys
				Continue For
			End If
			If CZenvitecMainTable.IsFunction(strKey) Then
				' continue for empty keys or ZENVITEC function keys
				Continue For
			End If
			Dim strValue As String = GetItem(nRow, m_nValueCol)
			' Hashtable.Add throws on a repeated key, so two rows with the same Type key,
			' including two empty ones when these are not ignored, raise an ArgumentException
			' here.
			translations.Add(strKey, strValue)
		Next
		Return translations
	End Function

End Class
