Imports System.Globalization
Imports System.Text.RegularExpressions
Imports ICS.Libraries.VirtDatabase

''' <summary>
''' A block's parameter table, one row per parameter keyed by "ID". The block name is a main type
''' (e.g. "_PARAMETER") or a table name.
''' </summary>
Public Class CZenvitecParameterTable
    Inherits CZenvitecVerDependTable

#Region " Constants "
    Public Const COMMENT As String = "Comment"
    Public Const [DEFAULT] As String = "Default"
    Public Const UNIT As String = "Unit"
    Public Const SHORTNAME As String = "ShortName"
    Public Const PREEDIT As String = "PreEdit"
    Public Const POSTEDIT As String = "PostEdit"
    Public Const PREREAD As String = "PreRead"
    Public Const POSTREAD As String = "PostRead"
    Public Const PREWRITE As String = "PreWrite"
    Public Const POSTWRITE As String = "PostWrite"
    Public Const CONVERSION As String = "Conversion"
    Public Const [CLASS] As String = "Class"
    Public Const EDIT As String = "Edit"

    ''' <summary>Classes whose values are chosen from a lookup table.</summary>
    Private Shared ReadOnly m_gListClasses As String() = {"COMBOBOX", "TOGGLE", "BITLIST"}
#End Region

    Public Sub New()
        MyBase.New()
    End Sub

    Public Overloads Function Open(ByVal aDatabase As CZenvitecDatabase, ByVal astrBlock As String) As Boolean
        Return OpenTypeOf(aDatabase, astrBlock)
    End Function

    Public Overloads Function Open(ByVal aModelDatabase As CModelDatabase, ByVal astrBlock As String) As Boolean
        Return OpenTypeOf(aModelDatabase, astrBlock)
    End Function

    ''' <summary>The properties of a parameter: every column but "ID".</summary>
    Public ReadOnly Property Properties() As String()
        Get
            Return Array.FindAll(ColumnNames, Function(strColumn As String) strColumn <> ID)
        End Get
    End Property

    Public Function GetClass(ByVal anRow As Integer) As String
        Return GetItemString(anRow, [CLASS])
    End Function

    Public Function GetEdit(ByVal anRow As Integer) As String
        Return GetItemString(anRow, EDIT)
    End Function

    Public Function GetConversion(ByVal anRow As Integer) As String
        Return GetItemString(anRow, CONVERSION)
    End Function

    Public Function GetPostRead(ByVal anRow As Integer) As String
        Return GetItemString(anRow, POSTREAD)
    End Function

    ''' <summary>The edit text when it is a printf format ("%..."), else "".</summary>
    Public Function GetFormat(ByVal anRow As Integer) As String
        Dim strEdit As String = GetEdit(anRow).Trim()
        If strEdit.StartsWith("%", StringComparison.Ordinal) Then Return strEdit
        Return String.Empty
    End Function

    Public Overloads Function IsListClass(ByVal anRow As Integer) As Boolean
        Return IsListClass(GetClass(anRow))
    End Function

    Public Overloads Shared Function IsListClass(ByVal astrClass As String) As Boolean
        Return Array.IndexOf(m_gListClasses, astrClass) <> -1
    End Function

    ''' <summary>A new table holding the given rows in that order.</summary>
    Public Overloads Function [Select](ByVal anRows As Integer()) As CZenvitecParameterTable
        Dim aTable As DataTable = Table.Clone()
        For Each nRow As Integer In anRows
            aTable.ImportRow(Table.Rows(nRow))
        Next
        Dim aResult As New CZenvitecParameterTable()
        aResult.Attach(aTable, m_EventLog)
        Return aResult
    End Function

    ''' <summary>
    ''' Reads a printf edit format: astrFormat gets the format ("%.2f") and the result is the number of
    ''' decimals it shows (2; 0 without a precision).
    ''' </summary>
    Public Shared Function ParseValuePrecision(ByVal astrEdit As String, ByRef astrFormat As String) As Double
        astrFormat = astrEdit.Trim()
        Dim aMatch As Match = Regex.Match(astrFormat, "^%[-+ 0#]*\d*\.(\d+)")
        If Not aMatch.Success Then Return 0.0
        Return Double.Parse(aMatch.Groups(1).Value, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>The text length of a string class: "STRING32" gives 32, "STRING" 0.</summary>
    Public Shared Function ParseStringPrecision(ByVal astrClass As String) As Integer
        Dim nLength As Integer = 0
        If astrClass IsNot Nothing AndAlso astrClass.StartsWith(CSTRING, StringComparison.Ordinal) Then
            Integer.TryParse(astrClass.Substring(CSTRING.Length), NumberStyles.None, CultureInfo.InvariantCulture, nLength)
        End If
        Return nLength
    End Function

    ''' <summary>A range applies to numeric values only, so it is kept for VALUE and "" for others.</summary>
    Public Shared Function PrepareRangeToParse(ByVal astrRange As String, ByVal astrClass As String) As String
        If astrClass <> CVALUE Then Return String.Empty
        Return astrRange.Trim()
    End Function

End Class

''' <summary>The directories (groups) of the tree: "ID", "Name" and the group properties.</summary>
Public Class CZenvitecDirectoryTable
    Inherits CZenvitecVerDependTable

    Public Const DIRECTORY As String = "_DIRECTORY"

    Public Sub New()
        MyBase.New()
    End Sub

    Public Overloads Function Open(ByVal aDatabase As CZenvitecDatabase) As Boolean
        Return OpenTypeOf(aDatabase, DIRECTORY)
    End Function

End Class

''' <summary>
''' The tree: rows "ID", "SortID", "Parent ID", "Item ID" and "From Table", where "From Table" is the
''' main type of the item ("_DIRECTORY", "_PARAMETER" or "_SEPARATOR") and "Item ID" its ID there.
''' </summary>
Public Class CZenvitecTreeTable
    Inherits CZenvitecVerDependTable

    Public Const TREE As String = "_TREE"
    Public Const PARENTID As String = "Parent ID"
    Public Const ITEMID As String = "Item ID"
    Public Const FROMTABLE As String = "From Table"

    Public Sub New()
        MyBase.New()
    End Sub

    Public Overloads Function Open(ByVal aDatabase As CZenvitecDatabase) As Boolean
        Return OpenTypeOf(aDatabase, TREE)
    End Function

    Public Shadows Function [Select](ByVal aCondition As CSelectCondition, ByVal astrSortColumn As String) As CZenvitecTreeTable
        Dim aResult As New CZenvitecTreeTable()
        aResult.Attach(SelectTable(aCondition, astrSortColumn), m_EventLog)
        Return aResult
    End Function

    Public Function GetItemID(ByVal anRow As Integer) As String
        Return GetItemString(anRow, ITEMID)
    End Function

    Public Function GetParentID(ByVal anRow As Integer) As String
        Return GetItemString(anRow, PARENTID)
    End Function

    Public Function GetFromTable(ByVal anRow As Integer) As String
        Return GetItemString(anRow, FROMTABLE)
    End Function

End Class

''' <summary>
''' The tree with the directory columns joined in: each row also gets the cells of its item row (the
''' row "Item ID" of the table of its "From Table" type) for the columns the directory table has. It is
''' built once and kept in the database.
''' </summary>
Public Class CZenvitecJoinedTreeTable
    Inherits CZenvitecTreeTable

    Public Const JOINEDTREE As String = "_JOINEDTREE"

    Public Sub New()
        MyBase.New()
    End Sub

    Public Overloads Function Open(ByVal aDatabase As CZenvitecDatabase) As Boolean
        If TryOpen(aDatabase, JOINEDTREE) Then Return True
        Dim aTree As New CZenvitecTreeTable()
        Dim aDirectory As New CZenvitecDirectoryTable()
        If Not aTree.Open(aDatabase) OrElse Not aDirectory.Open(aDatabase) Then Return False

        ' The tree's columns keep their types, so SortID orders as a number.
        Dim aJoined As DataTable = aTree.Data.Clone()
        aJoined.TableName = JOINEDTREE
        Attach(aJoined, aDatabase.EventLog)
        AddTable(aTree)
        Dim astrJoined As String() = Array.FindAll(aDirectory.ColumnNames, Function(strColumn As String) strColumn <> ID)
        For Each strColumn As String In astrJoined
            If Not ColExists(strColumn) Then AddCol(strColumn)
        Next

        Dim aItemTables As New Dictionary(Of String, CZenvitecVerDependTable)
        For nRow As Integer = 0 To RowCount - 1
            Dim strFrom As String = GetFromTable(nRow)
            If Not aItemTables.ContainsKey(strFrom) Then
                aItemTables(strFrom) = New CZenvitecVerDependTable()
                aItemTables(strFrom).OpenTypeOf(aDatabase, strFrom)
            End If
            Dim aItems As CZenvitecVerDependTable = aItemTables(strFrom)
            Dim nItem As Integer = aItems.Find(ID, GetItemID(nRow), 0)
            If Not aItems.IsOpen OrElse nItem = -1 Then Continue For
            For Each strColumn As String In astrJoined
                If aItems.ColExists(strColumn) AndAlso GetItemString(nRow, strColumn) = String.Empty Then
                    SetItemString(nRow, strColumn, aItems.GetItemString(nItem, strColumn))
                End If
            Next
        Next
        aDatabase.AddTable(Me)
        Return True
    End Function

End Class

''' <summary>The device's _MAIN table: "Type" keys with their "Name" values.</summary>
Public Class CZenvitecMainTable
    Inherits CZenvitecVerDependTable

    Public Const MAIN As String = "_MAIN"
    Public Const PRIMPROTOCOL As String = "PRIM_PROTOCOL"
    Public Const GLOBALVALIDATE As String = "GLOBAL_VALIDATE"
    Public Const ONLINEDIAGNOSIS As String = "ONLINE_DIAGNOSIS"
    Public Const DEVICEDIAGNOSIS As String = "DEVICE_DIAGNOSIS"
    Public Const DLLPRIVATE As String = "DLL_PRIVATE"

    ''' <summary>Keys whose value is a global function.</summary>
    Private Shared ReadOnly m_gFunctionKeys As String() = {GLOBALVALIDATE, ONLINEDIAGNOSIS, DEVICEDIAGNOSIS}

    Public Sub New()
        MyBase.New()
    End Sub

    Public Overloads Function Open(ByVal aDatabase As CZenvitecDatabase) As Boolean
        Return OpenTypeOf(aDatabase, MAIN)
    End Function

    Public Shared Function IsFunction(ByVal astrKey As String) As Boolean
        Return Array.IndexOf(m_gFunctionKeys, astrKey) <> -1
    End Function

    Public ReadOnly Property PrimProtocolRow() As Integer
        Get
            Return Find(TYPE, PRIMPROTOCOL, 0)
        End Get
    End Property

    Public ReadOnly Property GlobalValidateRow() As Integer
        Get
            Return Find(TYPE, GLOBALVALIDATE, 0)
        End Get
    End Property

    Public ReadOnly Property OnlineDiagnosisRow() As Integer
        Get
            Return Find(TYPE, ONLINEDIAGNOSIS, 0)
        End Get
    End Property

    Public ReadOnly Property DeviceDiagnosisRow() As Integer
        Get
            Return Find(TYPE, DEVICEDIAGNOSIS, 0)
        End Get
    End Property

    ''' <summary>The module file of the device's private functions ("" when not given).</summary>
    Public ReadOnly Property GetDllPrivate() As String
        Get
            Dim strModule As String = String.Empty
            GetRefString(TYPE, NAME, DLLPRIVATE, strModule)
            Return strModule
        End Get
    End Property

End Class

''' <summary>The users with their level: "ID" (user id), "Name" (user name) and "Level".</summary>
Public Class CZenvitecLevelTable
    Inherits CZenvitecVerDependTable

    Public Const LEVEL As String = "_LEVEL"
    Public Const LEVELCOLUMN As String = "Level"

    Public Sub New()
        MyBase.New()
    End Sub

    Public Overloads Function Open(ByVal aModelDatabase As CModelDatabase) As Boolean
        Return OpenTypeOf(aModelDatabase, LEVEL)
    End Function

    Public Function GetLevelOfName(ByVal astrUser As String) As String
        Dim strLevel As String = String.Empty
        GetRefString(NAME, LEVELCOLUMN, astrUser, strLevel)
        Return strLevel
    End Function

    Public Function GetLevelOfUserId(ByVal anUserId As Integer) As String
        Dim strLevel As String = String.Empty
        GetRefString(ID, LEVELCOLUMN, anUserId.ToString(CultureInfo.InvariantCulture), strLevel)
        Return strLevel
    End Function

End Class

''' <summary>The semantic descriptions of the parameters.</summary>
Public Class CZenvitecSemanticTable
    Inherits CZenvitecVerDependTable

    Public Const SEMANTIC As String = "_SEMANTIC"

    Public Sub New()
        MyBase.New()
    End Sub

    Public Overloads Function Open(ByVal aDatabase As CZenvitecDatabase) As Boolean
        Return OpenTypeOf(aDatabase, SEMANTIC)
    End Function

End Class

''' <summary>The separators of the tree: "ID" and "Name" (the label).</summary>
Public Class CZenvitecSeparatorTable
    Inherits CZenvitecVerDependTable

    Public Const SEPARATOR As String = "_SEPARATOR"

    Public Sub New()
        MyBase.New()
    End Sub

    Public Overloads Function Open(ByVal aDatabase As CZenvitecDatabase) As Boolean
        Return OpenTypeOf(aDatabase, SEPARATOR)
    End Function

End Class

''' <summary>
''' The private functions: "ID" (as referenced, "=ID(...)"), "Name" (the function in the module),
''' "FileName" (the module, or "DLL_PRIVATE") and "Structure" (default argument text).
''' </summary>
Public Class CZenvitecFunctionTable
    Inherits CZenvitecVerDependTable

    Public Const [FUNCTION] As String = "_FUNCTION"
    Public Const FILENAME As String = "FileName"
    Public Const [STRUCTURE] As String = "Structure"

    Public Sub New()
        MyBase.New()
    End Sub

    Public Overloads Function Open(ByVal aDatabase As CZenvitecDatabase) As Boolean
        Return OpenTypeOf(aDatabase, [FUNCTION])
    End Function

    Public Function GetFileName(ByVal anRow As Integer) As String
        Return GetItemString(anRow, FILENAME)
    End Function

    Public Function GetStructure(ByVal anRow As Integer) As String
        Return GetItemString(anRow, [STRUCTURE])
    End Function

End Class

''' <summary>
''' The columns of a parameter table that describe how the device data is read (class and edit
''' format); their cells are taken literally, not parsed as relations.
''' </summary>
Public Class CZenvitecSDCTable

    Private Shared ReadOnly m_gProtocolColumns As String() = {CZenvitecParameterTable.[CLASS], CZenvitecParameterTable.EDIT}

    Public Shared Function IsProtocol(ByVal astrColumn As String) As Boolean
        Return Array.IndexOf(m_gProtocolColumns, astrColumn) <> -1
    End Function

End Class
