Imports ICS.Libraries.Core
Imports ICS.Libraries.EventLog
Imports ICS.Libraries.ProcessModel
Imports ICS.Libraries.VirtDatabase

''' <summary>
''' Condition tables of the model, with helpers that build context-free copies.
''' </summary>
Public Class CZenvitecConditionTable
    Inherits CZenvitecVerDependTable

    Private Const CONDITIONRELATION As String = "&C{0}.Condition"

  Public Sub New()
    MyBase.New()
  End Sub

  Public Overloads Function Open(ByVal aDatabase As CZenvitecDatabase) As Boolean
    Return MyBase.OpenTypeOf(aDatabase, CONDITION)
  End Function

  Public Overloads Function Open(ByVal aModelDatabase As CModelDatabase) As Boolean
    Return MyBase.OpenTypeOf(aModelDatabase, CONDITION)
  End Function

    ''' <summary>
    ''' E.g. ID "5" gives "&amp;C5.Condition". Returns Nothing, not an empty string, when the row
    ''' has no ID.
    ''' </summary>
    Public Function GetParameterRelation(ByVal anRow As Integer) As String
        Dim strID As String = Me.GetID(anRow)
        If String.IsNullOrEmpty(strID) Then
            Return Nothing
        End If
        Return String.Format(CONDITIONRELATION, strID)
    End Function

    ''' <summary>
    ''' Creates an underlying CZenvitecContextFreeConditionTable.
    ''' </summary>
    ''' <param name="aDatabase">Database containing this table</param>
    ''' <param name="strIIf">Array of three strings:
    ''' If a new conditon is created, array of string must contain
    ''' at the first row the condition, followed by the true and false value as strings.
    ''' </param>
    ''' <returns>New tablename (guid), if a table has been created, otherwise an empty string</returns>
  Public Function CreateSourceTable(ByVal aDatabase As CZenvitecDatabase, ByVal strIIf() As String) As String
        ' strIIf needs three entries. Once element 0 is set, elements 1 and 2 must not be Nothing,
        ' as they are trimmed.
        If String.IsNullOrEmpty(strIIf(0)) Then
            Return String.Empty
        End If
        ' Each call uses a fresh GUID, so repeated calls create separate tables.
        Dim strTableName As String = Guid.NewGuid().ToString()
        Dim table As CZenvitecContextFreeConditionTable = CZenvitecContextFreeConditionTable.Create(aDatabase, strTableName, _
                                                                                                strIIf(0).Trim, _
                                                                                                strIIf(1).Trim, _
                                                                                                strIIf(2).Trim)
        If table Is Nothing Then
            Return String.Empty
        End If
        strTableName = table.TableName
        ' Only the name is returned; Create has already added the table to the database.
        table.Close()
        Return strTableName
    End Function

    ''' <summary>
    ''' Consistency check for underlying tables and create underlying CZenvitecContextFreeConditionTable.
    ''' if necessary.
    ''' </summary>
    ''' <param name="aDatabase">Database containing this table</param>
    ''' <param name="strId">ID of condtion</param>
    ''' <param name="resCode">0 if OK / 1 if failed / 2 if the condition column does not exist / 3 if a DEFAULT condition is expected</param>
    ''' <returns>Tablename of prepared or new table</returns>
  Public Function PrepareSourceTable(ByVal aDatabase As CZenvitecDatabase, ByVal strId As String, ByRef resCode As Integer) As String
    resCode = 1
    ' resCode stays 1 when the ID has no table name.
    Dim strTableName As String = Me.GetNameOfID(strId)
    If String.IsNullOrEmpty(strTableName) Then
      Return String.Empty
    End If
    Dim table As CZenvitecContextFreeConditionTable = CZenvitecContextFreeConditionTable.Create(aDatabase, strTableName, resCode)
    If table Is Nothing Then
      ' Code is 1 or 2 -> return source table name
      Return strTableName
    End If
    ' With code 3 the context-free table exists and its name is returned, as for code 0.
    strTableName = table.TableName
    table.Close()
    Return strTableName
  End Function

End Class

''' <summary>
''' Copy of a condition table whose conditions are converted with ToMathFunction, with DEFAULT
''' turned into the constant "1.0".
''' </summary>
Public Class CZenvitecContextFreeConditionTable
  Inherits CZenvitecTable

  Public Const CONDITION As String = "Condition"
  Public Const [DEFAULT] As String = "DEFAULT"

  Public Sub New()
    MyBase.New()
  End Sub

#Region "Create"

  ''' <summary>
  ''' Builds two rows. The condition carries astrTrue, and astrFalse gets the constant condition
  ''' "1.0", the same form a DEFAULT condition is turned into.
  ''' </summary>
  Public Shared Function Create(ByVal aDatabase As CZenvitecDatabase, ByVal astrTableName As String, _
                              ByVal astrCondition As String, ByVal astrTrue As String, ByVal astrFalse As String) As CZenvitecContextFreeConditionTable

    Dim table As New CZenvitecContextFreeConditionTable

    table.[New](astrTableName, New String() {ID, CONDITION, VALUE})

    table.AddRow(New String() {"0", CZenvitecDependParser.ToMathFunction(astrCondition), astrTrue})
    table.AddRow(New String() {"1", CZenvitecDependParser.ToMathFunction("1.0"), astrFalse})

    aDatabase.AddTable(table)

    Return table
  End Function

  Public Shared Function Create(ByVal aDatabase As CZenvitecDatabase, ByVal astrTableName As String, _
                                ByVal astrConditionColumn As String, ByRef resCode As Integer) As CZenvitecContextFreeConditionTable
    '0: Operation OK / 1: Operation failed / 2: Column does not exist / 3: DEFAULT condition expected
    resCode = 1
    If String.IsNullOrEmpty(astrTableName) Then
      Return Nothing
    End If
    Dim strContextFreeTableName As String = GetContextFreeName(astrTableName)

    Dim table As New CZenvitecContextFreeConditionTable
    ' An existing context-free table is reused without checking its conditions again.
    If table.TryOpen(aDatabase, strContextFreeTableName) Then
      resCode = 0
      Return table
    End If

    ' Open source table
    Dim sourceTable As New CZenvitecTable
    If Not sourceTable.Open(aDatabase, astrTableName) Then
      resCode = 1
      Return Nothing
    End If

    ' Create context free table
    table.[New](strContextFreeTableName, sourceTable.ColumnNames)
    table.AddTable(sourceTable)

    ' Check column
    Dim nConditionColumn As Integer = sourceTable.GetColIndex(astrConditionColumn)
    ' The new table is already made at this point but is not added to the database.
    If nConditionColumn = -1 Then
      resCode = 2
      Return Nothing
    End If

    ' Check conditions
    resCode = 3
    Dim nRow As Integer, strCondition As String
    ' Convert each condition, a DEFAULT condition becomes always true
    For nRow = 0 To sourceTable.RowCount - 1
      strCondition = sourceTable.GetItemString(nRow, nConditionColumn)
      If strCondition = [DEFAULT] Then
        resCode = 0
        strCondition = CZenvitecDependParser.ToMathFunction("1.0")
      Else
        strCondition = CZenvitecDependParser.ToMathFunction(strCondition)
      End If
      ' Writes at the source row index, so the new table must hold the source rows in the same
      ' order.
      table.SetItemString(nRow, nConditionColumn, strCondition)
    Next nRow

    aDatabase.AddTable(table)

    Return table
  End Function

  Public Shared Function Create(ByVal aDatabase As CZenvitecDatabase, ByVal astrTableName As String, _
                                  ByRef resCode As Integer) As CZenvitecContextFreeConditionTable
    Return Create(aDatabase, astrTableName, CONDITION, resCode)
  End Function

#End Region

End Class

''' <summary>
''' Parameter table copy with two moves. Edit values of rows without a format go to PARAMCLASS, and
''' diagnostic post-read values go to DIAGNOSTICS.
''' </summary>
Public Class CZenvitecContextFreeParamTable
  Inherits CZenvitecParameterTable

  Public Const PARAMCLASS As String = "PARAMCLASS"
  Public Const DIAGNOSTICS As String = "DIAGNOSTICS"

#Region "Data type table declaration"
  Private Shared m_gColumnTypes As CZenvitecTable.TItem() = _
    { _
  New CZenvitecTable.TItem(NAME, TypeCode.String), _
  New CZenvitecTable.TItem(COMMENT, TypeCode.String), _
  New CZenvitecTable.TItem([DEFAULT], TypeCode.String), _
  New CZenvitecTable.TItem(RANGE, TypeCode.String), _
  New CZenvitecTable.TItem(UNIT, TypeCode.String), _
  New CZenvitecTable.TItem(SHORTNAME, TypeCode.String), _
  New CZenvitecTable.TItem(PREEDIT, TypeCode.Boolean), _
  New CZenvitecTable.TItem(POSTEDIT, TypeCode.Boolean), _
  New CZenvitecTable.TItem(PREREAD, TypeCode.Boolean), _
  New CZenvitecTable.TItem(POSTREAD, TypeCode.Boolean), _
  New CZenvitecTable.TItem(PREWRITE, TypeCode.Boolean), _
  New CZenvitecTable.TItem(POSTWRITE, TypeCode.Boolean), _
  New CZenvitecTable.TItem(CONVERSION, TypeCode.String), _
  New CZenvitecTable.TItem(PARAMCLASS, TypeCode.Object), _
  New CZenvitecTable.TItem(DIAGNOSTICS, TypeCode.Boolean) _
  }

  ''' <summary>
  ''' Checked before the base column types, so these columns take the types given here.
  ''' </summary>
  Private Shared m_gAmbiguousTypes As CZenvitecTable.TItem() = _
    { _
  New CZenvitecTable.TItem(CZenvitecTable.CVALUE, TypeCode.String), _
  New CZenvitecTable.TItem("CONTROL", TypeCode.Object) _
  }

#End Region


  ''' <summary>Construct an empty object.</summary>
  Public Sub New()
    MyBase.New()
  End Sub

  Protected Function IsEditFormat(ByVal anRow As Integer) As Boolean
    Dim strFormat As String = GetFormat(anRow)
    Return strFormat <> String.Empty
  End Function

  ''' <summary>
  ''' A row counts as diagnostic when its post-read text contains "&amp;D_PARAMETERS".
  ''' </summary>
  Protected Function IsDiagnostics(ByVal anRow As Integer) As Boolean
    Dim strFilterValue As String = GetPostRead(anRow)
    If strFilterValue = String.Empty Then
      Return False
    End If
    Return strFilterValue.IndexOf("&D_PARAMETERS") <> -1
  End Function

  ''' <summary>Returns the type table of this object.</summary>
  Protected Overrides ReadOnly Property DataTypeTable() As CZenvitecTable.TItem()
    Get
      Return m_gColumnTypes
    End Get
  End Property

#Region "Create"

  Public Shared Function Create(ByVal aModelBase As CZenvitecModelDatabase, ByVal astrBlock As String) As CZenvitecContextFreeParamTable
    Try
      ' create a context-independent database block (e. g. _PARAM_V1)
      Dim strContextFreeName As String = GetContextFreeName(astrBlock)

      Dim database As CZenvitecDatabase = aModelBase.Database

      ' Just open the block table if it already exists.
      Dim table As CZenvitecContextFreeParamTable = New CZenvitecContextFreeParamTable
      If table.TryOpen(aModelBase, strContextFreeName) Then
        Return table
      End If

      ' The block's table was not found, but is needed to create the
      ' context-independent parameter table.
      Dim paramTable As New CZenvitecParameterTable
      If Not paramTable.Open(aModelBase, astrBlock) Then
        ' parameter table not found
        Return Nothing
      End If

      ' Create the output table with the same columns as the parameter table.
      table.[New](strContextFreeName, paramTable.ColumnNames)
      ' Add the source table (_PARAM_V1) to the database for proper clean-up
      ' of the block's tables.
      table.AddTable(paramTable)

      ' Both columns must exist before the loop writes to them.
      table.AddCol(PARAMCLASS)
      table.AddCol(DIAGNOSTICS)

      Dim nRow As Integer
      For nRow = 0 To table.RowCount - 1
        ' Rows with a format keep their Edit value. The others move it to PARAMCLASS and clear
        ' Edit.
        If Not table.IsEditFormat(nRow) Then
          table.SetItemString(nRow, PARAMCLASS, table.GetEdit(nRow))
          table.SetItemString(nRow, "Edit", String.Empty)
        End If
        ' The post-read text is moved, not copied, so it no longer appears under POSTREAD.
        If table.IsDiagnostics(nRow) Then
          table.SetItemString(nRow, DIAGNOSTICS, table.GetPostRead(nRow))
          table.SetItemString(nRow, POSTREAD, String.Empty)
        End If
      Next nRow

      database.AddTable(table)

      Return table
    Catch ex As Exception
      CTraceLog.TraceErrorExceptionCC(aModelBase.Database.EventLog, ex)
    End Try
    Return Nothing

  End Function
#End Region

  Public Function GetParamClass(ByVal anRow As Integer) As String
    Return Me.GetItemString(anRow, PARAMCLASS)
  End Function

  Public Overrides Function GetColType(ByVal astrColumn As String) As TypeCode
    Dim i As Integer
    For i = 0 To m_gAmbiguousTypes.Length - 1
      If m_gAmbiguousTypes(i).strColumn = astrColumn Then
        Return m_gAmbiguousTypes(i).dataType
      End If
    Next i
    Return MyBase.GetColType(astrColumn)
  End Function
End Class
