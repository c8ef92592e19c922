' Reads the version table of a device database, picks the row that matches a device version
' description, and maps logical main types to concrete table names and back. CUserLevelTable turns
' a user name or id into a numeric level through a level table and tests that level against an
' access bitmask. Create must open that level table before any lookup. CVersionDesc carries the
' four key values, and SelectVersion turns them into equality conditions.
Imports MIDETRA.DTM.Model.DataBinding
Imports IXRIRIO.TurboDataSet
Imports ICS.Libraries.Core
Imports ICS.Libraries.VirtDatabase
Imports ICS.Libraries.ProcessModel
Imports ICS.Libraries.EventLog

Public Class CZenvitecVersionTable
    Inherits CZenvitecTable

    ''' <summary>
    ''' Column that holds the lower version number of a row's version range.
    ''' </summary>
    Private Const VER As String = "VER"
    Public Const DEVICEVERSION As String = "version"
    Public Const MANUFACTURERID As String = "manufacturerId"
    Public Const DEVICETYPEID As String = "deviceTypeId"
    Public Const SUBDEVICETYPE As String = "subDeviceType"
    Public Const DEVICENAME As String = "deviceName"
    Public Const DEVICEVENDOR As String = "deviceVendor"
    Public Const DEVICEDESCRIPTOR As String = "deviceDescriptor"
    Public Const DEVICEDATE As String = "deviceDate"
    Public Const DEVICECLASSIFICATION As String = "deviceClassification"
    Public Const DEVICETYPEGUID As String = "deviceTypeGuid"
    Public Const DEVICETYPEVERSION As String = "deviceTypeVersion"
    Public Const DEVICETYPEINFORMATION As String = "deviceTypeInformation"
    Public Const DEVICETYPEINFORMATIONPATH As String = "deviceTypeInformationPath"
    Public Const DEVICETYPEDATASETGUID As String = "deviceTypeDatasetGuid"
    Public Const DEVICETYPESUPPORTEDDATASETGUIDS As String = "deviceTypeSupportedDatasetGuids"

    ''' <summary>
    ''' Candidate columns for the reverse lookup in GetMainTypeOfTableName. When two of them map to
    ''' the same table name, the earlier entry wins.
    ''' </summary>
    Private Shared m_MainTypes As String() = {"_PARAMETER", "_TREE", "_MAIN", "_FUNCTION", "_LEVEL"}

    Public Sub New()
        MyBase.New()
    End Sub

    Protected Sub New(ByVal aTable As CTurboDataTable)
        MyBase.New(aTable)
    End Sub

    ''' <summary>
    ''' An empty range column gives a ten-wide range starting at VER: for example, VER "20" gives
    ''' 20..29. A VER that does not convert to Int32 gives an empty CProcessRange. A non-empty range
    ''' column is parsed with ".." as separator, for example "10..15".
    ''' </summary>
    Private Function GetVerRange(ByVal anRow As Integer) As CProcessRange
        Dim strVer As String = GetVer(anRow)
        Dim lower As CProcessValue = New CProcessValue(strVer, TypeCode.Int32)
        Dim strRange As String = GetRange(anRow)
        If (strRange = String.Empty) Then
            Dim nLower As Integer
            If Not lower.GetValue(nLower) Then
                Return New CProcessRange()
            End If
            Return New CProcessRange(New CProcessValue(nLower, TypeCode.Int32), New CProcessValue(nLower + 9, TypeCode.Int32))
        End If
        Return CProcessRange.Parse(strRange, "..", TypeCode.Int32)
    End Function

    ''' <summary>
    ''' Narrows the table to the one row matching the description, then reads the column from row 0
    ''' of that selection. False means no unique row or an unknown column.
    ''' </summary>
    Protected Function GetVersionString(ByVal astrColumn As String, ByVal aVersionDesc As CVersionDesc, ByRef astrItem As String) As Boolean
        Dim aTable As CZenvitecVersionTable = Me.SelectVersion(aVersionDesc)
        If (aTable Is Nothing) Then
            Return False
        End If
        Dim n As Integer = aTable.GetColIndex(astrColumn)
        If (n = -1) Then
            Return False
        End If
        astrItem = aTable.GetItemString(0, n)
        Return True
    End Function

    ''' <summary>
    ''' Gives an empty string on any failure, so callers cannot tell a missing column from an empty
    ''' value.
    ''' </summary>
    Protected Function GetTableTypeName(ByVal astrTableType As String, ByVal aVersionDesc As CVersionDesc) As String
        Dim str As String = String.Empty
        If Me.GetVersionString(astrTableType, aVersionDesc, str) Then
            Return str
        End If
        Return str
    End Function

    ''' <summary>
    ''' Opens the table named by the inherited VERSION value.
    ''' </summary>
    Public Overloads Function Open(ByVal aDatabase As CZenvitecDatabase) As Boolean
        Return MyBase.Open(aDatabase, Me.VERSION)
    End Function

    ''' <summary>
    ''' Succeeds only on an already narrowed table with exactly one row. astrItem is left unchanged
    ''' on failure.
    ''' </summary>
    Public Function GetVersionString(ByVal astrColumn As String, ByRef astrItem As String) As Boolean
        If (MyBase.RowCount <> 1) Then
            Return False
        End If
        Dim n As Integer = MyBase.GetColIndex(astrColumn)
        If (n = -1) Then
            Return False
        End If
        astrItem = GetItemString(0, n)
        Return True
    End Function

    ''' <summary>
    ''' An empty range is returned unless exactly one row is present.
    ''' </summary>
    Public ReadOnly Property VersionRange As CProcessRange
        Get
            If (MyBase.RowCount <> 1) Then
                Return New CProcessRange()
            End If
            Return Me.GetVerRange(0)
        End Get
    End Property

    ''' <summary>
    ''' The condition means the column was found and is non-empty. Otherwise a required type falls
    ''' back to its own name, for example "_TREE", and an optional type gives an empty string.
    ''' </summary>
    Public Function GetTableNameOfMainType(ByVal astrTableType As String, ByVal abIsOptional As Boolean) As String
        Dim str As String = String.Empty
        If (Not (Not Me.GetVersionString(astrTableType, str) OrElse (str = String.Empty))) Then
            Return str
        End If
        If (Not abIsOptional) Then
            Return astrTableType
        End If
        Return String.Empty
    End Function

    Public Function GetTableNameOfMainType(ByVal astrTableType As String) As String
        Return Me.GetTableNameOfMainType(astrTableType, False)
    End Function

    ''' <summary>
    ''' Reverse lookup: the first main type whose column value equals the table name. An empty
    ''' string means no match.
    ''' </summary>
    Public Function GetMainTypeOfTableName(ByVal astrTableName As String) As String
        Dim strMappedName As String = String.Empty
        For i As Integer = 0 To CZenvitecVersionTable.m_MainTypes.Length - 1
            If Me.GetVersionString(CZenvitecVersionTable.m_MainTypes(i), strMappedName) AndAlso (astrTableName = strMappedName) Then
                Return CZenvitecVersionTable.m_MainTypes(i)
            End If
        Next i
        Return String.Empty
    End Function

    Public Function GetVer(ByVal anRow As Integer) As String
        Return GetItemString(anRow, CZenvitecVersionTable.VER)
    End Function

    ''' <summary>
    ''' All four description fields must match through nested AND conditions. Only exactly one row
    ''' gives a new wrapped table. No match is logged as an error, several matches are logged as a
    ''' warning, and both cases give Nothing.
    ''' </summary>
    Public Function SelectVersion(ByVal aVersionDesc As CVersionDesc) As CZenvitecVersionTable
        Dim conditionAnd As CSelectCondition = New CSelectAnd(New CSelectAnd(New CSelectEqual(DEVICEVERSION, aVersionDesc.Version), New CSelectEqual(MANUFACTURERID, aVersionDesc.Manufacturer)), New CSelectAnd(New CSelectEqual(DEVICETYPEID, aVersionDesc.DeviceType), New CSelectEqual(SUBDEVICETYPE, aVersionDesc.SubDeviceType)))
        Dim basicTable As CZenvitecTable = MyBase.Select(conditionAnd, String.Empty)
        If (basicTable.RowCount = 1) Then
            Return New CZenvitecVersionTable(basicTable.TurboDataTable)
        End If
        If (basicTable.RowCount = 0) Then
            CTraceLog.TraceErrorCC(Me.m_EventLog, "Version {0}: (manufacture={1}, device type={2}, subdevice type={3}) not found", New Object() {aVersionDesc.Version, aVersionDesc.Manufacturer, aVersionDesc.DeviceType, aVersionDesc.SubDeviceType})
        ElseIf (basicTable.RowCount > 1) Then
            CTraceLog.TraceWarningCC(Me.m_EventLog, "Version {0}: (manufacture={1}, device type={2}, subdevice type={3}) is ambiguous", New Object() {aVersionDesc.Version, aVersionDesc.Manufacturer, aVersionDesc.DeviceType, aVersionDesc.SubDeviceType})
        End If
        Return Nothing
    End Function
End Class

Public Class CUserLevelTable

    ''' <summary>
    ''' This equals the level every failed lookup in GetLevelID falls back to.
    ''' </summary>
    Public Const OBSERVERLEVEL As Integer = 0

    Private m_LevelTable As CZenvitecLevelTable

    Public Sub New()
        MyBase.New()
        Me.m_LevelTable = Nothing
    End Sub


    ''' <summary>
    ''' An empty level, a parse failure or any exception from the lookup, including a call before
    ''' Create, is logged and gives 0.
    ''' </summary>
    Public Function GetLevelID(ByVal astrUser As String) As Integer
        Dim strLevel As String = String.Empty
        Dim lvlValue As Integer
        Try
            strLevel = Me.m_LevelTable.GetLevelOfName(astrUser)
            If (strLevel = String.Empty) Then
                CTraceLog.TraceError("User {0} not found in the level table", New Object() {astrUser})
                Return 0
            End If
            lvlValue = Integer.Parse(strLevel)
        Catch ex As Exception
            CTraceLog.TraceError("Invalid user level {0} of user {1}", New Object() {strLevel, astrUser})
            Return 0
        End Try
        Return lvlValue
    End Function

    ''' <summary>
    ''' Works like the name overload, but looks the user up by numeric id.
    ''' </summary>
    Public Function GetLevelID(ByVal aUserId As Integer) As Integer
        Dim strLevel As String = String.Empty
        Dim lvlValue As Integer
        Try
            strLevel = Me.m_LevelTable.GetLevelOfUserId(aUserId)
            If (strLevel = String.Empty) Then
                CTraceLog.TraceError("User id {0} not found in level table", New Object() {aUserId})
                Return 0
            End If
            lvlValue = Integer.Parse(strLevel)
        Catch ex As Exception
            CTraceLog.TraceError("Invalid user level {0} of user id {1}", New Object() {strLevel, aUserId})
            Return 0
        End Try
        Return lvlValue
    End Function

    ''' <summary>
    ''' The level is used as a bit position in the parsed mask. For example, level 2 is granted only
    ''' when bit 2 is set, and unknown users are checked at bit 0.
    ''' </summary>
    Public Function IsGranted(ByVal astrUser As String, ByVal astrAccessMask As String) As Boolean
        Dim lvl As Integer = Me.GetLevelID(astrUser)
        Dim accessMask As CBitmask = CBitmask.Parse(astrAccessMask)
        Return accessMask.IsSet(lvl)
    End Function

    Public Function IsDenied(ByVal astrUser As String, ByVal astrAccessMask As String) As Boolean
        Return Not Me.IsGranted(astrUser, astrAccessMask)
    End Function

    Public Function IsGranted(ByVal aUserId As Integer, ByVal astrAccessMask As String) As Boolean
        Dim lvl As Integer = Me.GetLevelID(aUserId)
        Dim accessMask As CBitmask = CBitmask.Parse(astrAccessMask)
        Return accessMask.IsSet(lvl)
    End Function

    Public Function IsDenied(ByVal aUserId As Integer, ByVal astrAccessMask As String) As Boolean
        Return Not Me.IsGranted(aUserId, astrAccessMask)
    End Function

    ''' <summary>
    ''' Must run before any GetLevelID or Parse call, because those use m_LevelTable.
    ''' </summary>
    Public Function Create(ByVal aDatabase As CModelDatabase) As Boolean
        Me.m_LevelTable = New CZenvitecLevelTable()
        Return Me.m_LevelTable.Open(aDatabase)
    End Function

    ''' <summary>
    ''' Parses the level table with "Name" as the column argument. The result counts as success when
    ''' ParseTable returns an object.
    ''' </summary>
    Public Function Parse(ByVal aParser As CZenvitecDependParser) As Boolean
        Return (Not aParser.ParseTable(Me.m_LevelTable, "Name", False) Is Nothing)
    End Function
End Class

''' <summary>
''' The parameterless constructor is private, so every instance carries all four key values.
''' </summary>
Public Class CVersionDesc
    Private Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal astrVersion As String, ByVal anManufacturerId As Integer, ByVal anDeviceTypeId As Integer, ByVal astrSubDeviceType As String)
        MyBase.New()
        Me.m_strVersion = astrVersion
        Me.m_nManufacturerId = anManufacturerId
        Me.m_nDeviceTypeId = anDeviceTypeId
        Me.m_strSubDeviceType = astrSubDeviceType
    End Sub

    Public ReadOnly Property Version As String
        Get
            Return Me.m_strVersion
        End Get
    End Property

    ''' <summary>
    ''' An id of 0 maps to an empty string, and any other value to its decimal text, for example 17
    ''' gives "17".
    ''' </summary>
    Public ReadOnly Property Manufacturer As String
        Get
            If Me.m_nManufacturerId = 0 Then
                Return String.Empty
            End If
            Return Me.m_nManufacturerId.ToString()
        End Get
    End Property

    Public ReadOnly Property DeviceType As String
        Get
            If Me.m_nDeviceTypeId = 0 Then
                Return String.Empty
            End If
            Return Me.m_nDeviceTypeId.ToString()
        End Get
    End Property

    ''' <summary>
    ''' Nothing is returned as an empty string, so the select condition always receives a string.
    ''' </summary>
    Public ReadOnly Property SubDeviceType As String
        Get
            If (Me.m_strSubDeviceType Is Nothing) Then
                Return String.Empty
            End If
            Return Me.m_strSubDeviceType
        End Get
    End Property

    Private m_strVersion As String = String.Empty
    Private m_nManufacturerId As Integer = 0
    Private m_nDeviceTypeId As Integer = 0
    Private m_strSubDeviceType As String = String.Empty
End Class
