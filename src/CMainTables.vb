' Builds the fixed _MAIN parameter block of a database as three linked tables. CMainBlockDesc
' holds a static list of the _MAIN parameters and their types, and CMainParameterDesc wraps one
' entry of it. CMainParameterTable.Create turns the list into _MAINPARAMETER and takes each value
' from the main-table row whose type matches the short parameter name. CMainDirectoryTable.Create
' makes a one-row _MAINDIRECTORY, and CMainTreeTable.Create needs both of these to build _MAINTREE
' from one root row and one child per parameter row. Each Create first tries to open an existing
' table of its name and, if that works, returns it unchanged.
Imports ICS.Libraries.ProcessModel
Imports ICS.Libraries.VirtDatabase

Public Class CMainParameterDesc
#Region "Table Declaration"
  Public Structure TItem
    Public strName As String
    Public strType As String
    Public bIsReferable As Boolean

    Public Sub New(ByVal astrName As String, ByVal astrType As String, ByVal abIsReferable As Boolean)
      strName = astrName
      strType = astrType
      bIsReferable = abIsReferable
    End Sub
  End Structure
#End Region
  Private m_Item As CMainParameterDesc.TItem = Nothing

  Protected Sub New()
    MyBase.New()
  End Sub

  Public Sub New(ByVal aItem As CMainParameterDesc.TItem)
    MyBase.New()
    m_Item = aItem
  End Sub


  Public ReadOnly Property IDName() As String
    Get
      Return m_Item.strName
    End Get
  End Property

  Public ReadOnly Property Name() As String
    Get
      ' Returns the part after the dot only when there is exactly one dot. For example,
      ' _MAIN.PRECISION gives PRECISION, a name with no dot is returned whole, and a.b.c gives a.
      Dim strArray As String() = Me.IDName.Split("."c)
      If strArray.Length = 2 Then Return strArray(1)
      Return strArray(0)
    End Get
  End Property

  Public ReadOnly Property DataTypeStr() As String
    Get
      Return m_Item.strType
    End Get
  End Property

  Public ReadOnly Property DefaultValue() As String
    Get
      ' This is always empty, because CMainParameterTable.AddParameter takes values from the main
      ' table instead.
      Return String.Empty
    End Get
  End Property
End Class

Public Class CMainBlockDesc

  Public Const CSTATETRIGGER = "_MAIN.STATE_TRIGGER"
  Public Const CSUPRESSFRAMEMESSAGES = "_MAIN.SUPRESS_FRAME_MESSAGES"
  Public Const CPRECISION = "_MAIN.PRECISION"
  Public Const CUI_LABEL_FORMAT = "_MAIN.UI_LABEL_FORMAT"
  Public Const CDEVICE_TAG = "_MAIN.DEVICE_TAG"
  Public Const CDEVICE_ADDRESS = "_MAIN.DEVICE_ADDRESS"
  Public Const CBMCP = "_MAIN.BMCP"
  Public Const CAPI = "_MAIN.API"
  Public Const CFDT_DEVICE_STATUS = "_MAIN.FDT_DEVICE_STATUS"
  Public Const CUDB_INFO = "_MAIN.UDB_INFO"
  Public Const CADDITIONAL_INFO_LINE = "_MAIN.ADDITIONAL_INFO_LINE"
  Public Const CDTM_DEFAULT_FUNCTION = "_MAIN.DTM_DEFAULT_FUNCTION"


#Region "Table Declaration"

  ''' <summary>
  ''' The order here, not the order of the constants above, fixes each parameter's index. That index
  ''' becomes its ID through GetID and its row ID in a new _MAINPARAMETER table, so reordering
  ''' changes the IDs that are written.
  ''' </summary>
  Private Shared m_gParamTable As CMainParameterDesc.TItem() = _
    { _
     New CMainParameterDesc.TItem(CSTATETRIGGER, "VALUE", False), _
     New CMainParameterDesc.TItem(CSUPRESSFRAMEMESSAGES, "VALUE", True), _
     New CMainParameterDesc.TItem(CPRECISION, "VALUE", True), _
     New CMainParameterDesc.TItem(CUI_LABEL_FORMAT, "STRING", False), _
     New CMainParameterDesc.TItem(CDEVICE_ADDRESS, "VALUE", True), _
     New CMainParameterDesc.TItem(CAPI, "VALUE", True), _
     New CMainParameterDesc.TItem(CDEVICE_TAG, "STRING", True), _
     New CMainParameterDesc.TItem(CBMCP, "STRING", True), _
     New CMainParameterDesc.TItem(CFDT_DEVICE_STATUS, "STRING", True), _
     New CMainParameterDesc.TItem(CUDB_INFO, "STRING", True), _
     New CMainParameterDesc.TItem(CADDITIONAL_INFO_LINE, "STRING", True), _
    New CMainParameterDesc.TItem(CDTM_DEFAULT_FUNCTION, "STRING", True) _
    }

#End Region

  Public Shared Function IsDefined(ByVal astrName As String) As Boolean
    ' A case-sensitive prefix test: any name that starts with _MAIN counts, even if it is not in
    ' the table.
    Return astrName.StartsWith("_MAIN")
  End Function

  Public Function Find(ByVal astrName As String) As Integer
    If Not IsDefined("_MAIN") Then
      Return -1
    End If
    Dim i As Integer
    ' A linear, exact, case-sensitive match on the full dotted name that returns the first match
    ' or -1.
    For i = 0 To m_gParamTable.Length - 1
      If m_gParamTable(i).strName = astrName Then Return i
    Next i
    Return -1
  End Function

  Public Function GetID(ByVal astrName As String) As String
    Dim nIndex As Integer = Me.Find(astrName)
    If nIndex = -1 Then
      Return String.Empty
    End If
    ' The ID is the table index as text; for example, _MAIN.PRECISION gives "2".
    Return nIndex.ToString()
  End Function

  Public Overridable ReadOnly Property ParamCount() As Integer
    Get
      Return m_gParamTable.Length
    End Get
  End Property

  Default Public Overridable ReadOnly Property ParamDesc(ByVal anIndex As Integer) As CMainParameterDesc
    Get
      If anIndex < 0 OrElse anIndex >= m_gParamTable.Length Then
        Return Nothing
      End If

      ' Each access makes a new wrapper around a copy of the structure entry. An out-of-range
      ' index gives Nothing, which AddParameter rejects.
      Return New CMainParameterDesc(m_gParamTable(anIndex))
    End Get
  End Property
End Class


Public Class CMainParameterTable
  Inherits CZenvitecParameterTable

  Public Const MAINPARAMETER As String = "_MAINPARAMETER"

#Region "Table Declaration"

  Private Shared m_gTableCols As String() = _
  New String() {"ID", "Name", "Default", "Range", "Class", "Edit", "Conversion", "State"}
#End Region

  Public Sub New()
    MyBase.New()
  End Sub

  Private Function AddParameter(ByVal anIndex As Integer, ByVal aMainParamDesc As CMainParameterDesc, ByVal aMainTable As CZenvitecMainTable) As Boolean
    ' desc invalid
    If aMainParamDesc Is Nothing Then
      Return False
    End If
    ' get main table row with same param name
    Dim strParamName As String = aMainParamDesc.Name
    ' Finds the main-table row whose TYPE column holds the short name, such as PRECISION. If no
    ' row matches, the value stays empty and the type stays as declared.
    Dim nMainRow As Integer = aMainTable.Find(TYPE, strParamName, 0)
    Dim strMainVar As String = String.Empty
    If nMainRow <> -1 Then
      strMainVar = aMainTable.GetName(nMainRow)
    End If

    Dim strValue As String = String.Empty
    Dim strType As String = aMainParamDesc.DataTypeStr
    If strMainVar <> String.Empty Then
      ' A parameter reference is wrapped as a constant string and its type becomes CSTRING, while
      ' any other name is used as the value directly.
      If CZenvitecDependParser.IsParamRef(strMainVar) Then
        ' strMainVar is a parameter reference
        ' make a constant string of strMainVar
        strValue = CZenvitecDependParser.MakeConstantString(strMainVar)
        strType = CSTRING
      Else
        strValue = strMainVar
      End If
    End If


    ' Columns follow m_gTableCols: ID, Name, Default, Range, Class (the type), Edit, Conversion,
    ' State. Name and State are relations, so they are written as constant strings.
    Dim row As String() = New String() {anIndex.ToString(), CZenvitecDependParser.MakeConstantString(strParamName), strValue, String.Empty, strType, String.Empty, _
                                        String.Empty, CZenvitecDependParser.MakeConstantString("N")}
    Return Me.AddRow(row)
  End Function

  Public Function Open(ByVal aDatabase As CZenvitecDatabase) As Boolean
    Return MyBase.TryOpen(aDatabase, MAINPARAMETER)
  End Function

  Public Shared ReadOnly Property BlockKey() As CProcessKey
    Get
      Return New CProcessKey(MAINPARAMETER)
    End Get
  End Property

  Public Shared Function Create(ByVal aDatabase As CZenvitecDatabase, ByVal aMainBlockDesc As CMainBlockDesc) As CMainParameterTable
    ' if mainparameter table already exists, just open it
    Dim table As CMainParameterTable = New CMainParameterTable
    ' An existing _MAINPARAMETER table is returned as it is, without being refilled from
    ' aMainBlockDesc.
    If table.TryOpen(aDatabase, MAINPARAMETER) Then
      Return table
    End If

    ' main table not found, but needed to create the main parameter table
    Dim mainTable As New CZenvitecMainTable
    ' The main table is opened before the new table is made, so a missing main table ends the call
    ' before anything is created.
    If Not mainTable.Open(aDatabase) Then
      Return Nothing
    End If

    ' create table
    If Not table.[New](MAINPARAMETER, m_gTableCols) Then
      Return Nothing
    End If

    ' fill table with data
    Dim i As Integer
    For i = 0 To aMainBlockDesc.ParamCount - 1
      ' Row i gets ID i, which matches CMainBlockDesc.GetID. The result of AddParameter is not
      ' checked, so a failing entry does not stop the loop.
      table.AddParameter(i, aMainBlockDesc.ParamDesc(i), mainTable)
    Next i

    aDatabase.AddTable(table)
    Return table
  End Function
End Class


Public Class CMainDirectoryTable
  Inherits CZenvitecDirectoryTable

  Public Const MAINDIRECTORY As String = "_MAINDIRECTORY"

#Region "Table Declaration"

  Private Shared m_gTableCols As String() = New String() {"ID", "Name"}

#End Region

  Public Sub New()
    MyBase.New()
  End Sub


  Public Function Open(ByVal aDatabase As CZenvitecDatabase) As Boolean
    Return MyBase.TryOpen(aDatabase, MAINDIRECTORY)
  End Function

  Public Shared Function Create(ByVal aDatabase As CZenvitecDatabase) As CMainDirectoryTable
    ' if maindirectory table already exists, just open it
    Dim table As CMainDirectoryTable = New CMainDirectoryTable
    If table.TryOpen(aDatabase, MAINDIRECTORY) Then
      Return table
    End If

    ' create table
    If Not table.[New](MAINDIRECTORY, m_gTableCols) Then
      Return Nothing
    End If

    ' The single directory row has ID 0, and CMainTreeTable.Create reads its ID as the item id of
    ' the tree root.
    Dim row As String() = New String() {"0", MAINDIRECTORY}
    table.AddRow(row)

    aDatabase.AddTable(table)
    Return table
  End Function
End Class


Public Class CMainTreeTable
  Inherits CZenvitecTreeTable

  Public Const MAINTREE As String = "_MAINTREE"

#Region "Table Declaration"

  Private Shared m_gTableCols As String() _
  = New String() {"ID", "SortID", "Parent ID", "Item ID", "From Table"}

#End Region

  Public Sub New()
    MyBase.New()
  End Sub

  Public Function Open(ByVal aDatabase As CZenvitecDatabase) As Boolean
    Return MyBase.TryOpen(aDatabase, MAINTREE)
  End Function

  Public Shared Function Create(ByVal aDatabase As CZenvitecDatabase, ByVal aMainDirTable As CMainDirectoryTable, ByVal aMainParamTable As CMainParameterTable) As CMainTreeTable
    ' Both source tables are required, because the root row points into the directory table and
    ' each child row points into a parameter row.
    If aMainDirTable Is Nothing OrElse aMainParamTable Is Nothing Then
      Return Nothing
    End If

    ' if maintree table already exists, just open it
    Dim table As New CMainTreeTable
    If table.TryOpen(aDatabase, MAINTREE) Then
      Return table
    End If

    ' open treetable
    Dim treeTable As CZenvitecTreeTable = New CZenvitecTreeTable
    If Not treeTable.Open(aDatabase) Then
      Return Nothing
    End If

    ' create table
    If Not table.[New](MAINTREE, m_gTableCols) Then
      Return Nothing
    End If

    ' get a unique ID
    Dim strId As String = CZenvitecTable.GetUniqueID(treeTable)
    ' The unique ID must parse as an integer, or Integer.Parse throws. The root takes that ID and
    ' the children follow it; for example, 100 gives a root of 100 and children 101, 102 and so
    ' on.
    Dim nId As Integer = Integer.Parse(strId) + 1


    Dim row As String() = New String() {strId, String.Empty, String.Empty, aMainDirTable.GetID(0), _
                                        CMainDirectoryTable.MAINDIRECTORY}
    ' The row is cloned before each add because this same array is then edited and reused for
    ' every child row.
    table.AddRow(CType(row.Clone, String()))

    ' Every child hangs under the root and points into _MAINPARAMETER, and SortID stays empty for
    ' all rows.
    row(2) = strId      ' set parent id

    row(4) = CMainParameterTable.MAINPARAMETER

    Dim nRow As Integer
    For nRow = 0 To aMainParamTable.RowCount - 1
      ' update client tree, set item id
      row(0) = (nId + nRow).ToString()
      ' The item id is the parameter row's own ID, so child rows follow the parameter table's row
      ' order.
      row(3) = aMainParamTable.GetID(nRow)

      table.AddRow(CType(row.Clone(), String()))
    Next nRow

    aDatabase.AddTable(table)

    Return table
  End Function
End Class
