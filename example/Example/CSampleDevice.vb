Imports System.Windows.Forms
Imports ICS.Libraries.Core
Imports ICS.Libraries.EventLog
Imports ICS.Libraries.ProcessModel
Imports MIDETRA.DTM.Model.DataModel
Imports MIDETRA.DTM.Model.PrivateFunctions
Imports MIDETRA.DTM.PrivateFunctions

' The caller's part of the data model: what the library leaves to the application that uses it,
' each in the plainest way, and CSampleDevice, which opens a device model with them.

''' <summary>The example's event log; the traces themselves are kept by CTraceLog.</summary>
Public Class CSampleEventLog
    Implements IEventLog
End Class

''' <summary>The environment: messages go to the console, AppPath is the example's directory.</summary>
Public Class CSampleEnvironment
    Inherits CAppEnvironment

    Private ReadOnly m_strAppPath As String

    Public Sub New(ByVal astrAppPath As String)
        m_strAppPath = astrAppPath
    End Sub

    Protected Sub New(ByVal aEnvironment As CSampleEnvironment, ByVal aComServer As ICommunication, ByVal aDatabaseProvider As IDatabaseProvider)
        MyBase.New(aEnvironment, aComServer, aDatabaseProvider)
        m_strAppPath = aEnvironment.m_strAppPath
    End Sub

    Public Overrides Function CreateEventLog() As IEventLog
        Return New CSampleEventLog()
    End Function

    Public Overrides ReadOnly Property MainAssembly() As Reflection.Assembly
        Get
            Return GetType(CSampleEnvironment).Assembly
        End Get
    End Property

    Public Overrides Function Clone(ByVal aComServer As ICommunication, ByVal aDatabaseProvider As IDatabaseProvider) As CAppEnvironment
        Return New CSampleEnvironment(Me, aComServer, aDatabaseProvider)
    End Function

    Public Overrides Function GetConfigValue(ByVal aKey As String, ByVal aDefaultValue As Object) As Object
        Return aDefaultValue
    End Function

    Public Overrides Function ShowMessage(ByVal a_strMessage As String, ByVal a_strCaption As String, ByVal a_buttons As MessageBoxButtons, ByVal a_Icon As MessageBoxIcon, ByVal a_defaultButton As MessageBoxDefaultButton) As DialogResult
        Console.WriteLine("[{0}] {1}", a_strCaption, a_strMessage)
        Return DialogResult.OK
    End Function

    Public Overrides Sub TraceMessage(ByVal a_strMessage As String, ByVal a_severity As TSeverity)
        Console.WriteLine("[{0}] {1}", a_severity, a_strMessage)
    End Sub

    Public Overrides ReadOnly Property PrivateDialogEnabled() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property AppropriateGuiLabel() As String
        Get
            Return "Example"
        End Get
    End Property

    Public Overrides ReadOnly Property AppPath() As String
        Get
            Return m_strAppPath
        End Get
    End Property

    Public Overrides Function GetPropertyStore(ByVal a_strName As String, ByVal a_bPersistent As Boolean) As IPropertyStore
        Return Nothing
    End Function
End Class

''' <summary>
''' The global data the model objects share. Values set by the model or by a function are taken
''' as they come (no history, no other clients); the last function event is kept; a label is
''' shown with its short name.
''' </summary>
Public Class CSampleGlobalData
    Implements IMirrorGlobalData, IParameterNotify, IFunctionNotify, ILabelFormatter

    Private ReadOnly m_Environment As CAppEnvironment
    Private ReadOnly m_CallContext As New CCallContext()

    Public Sub New(ByVal aEnvironment As CAppEnvironment)
        m_Environment = aEnvironment
    End Sub

    ''' <summary>The event of the last function that changed its arguments.</summary>
    Public Property LastFunctionEvent As IFunctionNotify.ftEvent

    Public ReadOnly Property Environment() As CAppEnvironment Implements IMirrorGlobalData.Environment
        Get
            Return m_Environment
        End Get
    End Property

    Public ReadOnly Property CallContext() As CCallContext Implements IMirrorGlobalData.CallContext
        Get
            Return m_CallContext
        End Get
    End Property

    Public ReadOnly Property FunctionNotify() As IFunctionNotify Implements IMirrorGlobalData.FunctionNotify
        Get
            Return Me
        End Get
    End Property

    Public ReadOnly Property ParameterNotify() As IParameterNotify Implements IMirrorGlobalData.ParameterNotify
        Get
            Return Me
        End Get
    End Property

    Public ReadOnly Property ParamHistory() As IProcessHistory Implements IMirrorGlobalData.ParamHistory
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property LabelFormatter() As ILabelFormatter Implements IMirrorGlobalData.LabelFormatter
        Get
            Return Me
        End Get
    End Property

    ''' <summary>The label, followed by the short name in brackets when there is one.</summary>
    Public Function BuildLabel(ByVal astrLabel As String, ByVal astrShortName As String, ByVal astrTooltip As String) As String Implements ILabelFormatter.BuildLabel
        If String.IsNullOrEmpty(astrShortName) Then Return astrLabel
        Return astrLabel & " (" & astrShortName & ")"
    End Function

    Public Function SetValue(ByVal astrClient As String, ByVal aParameter As CParameter, ByVal aValue As CProcessValue, ByVal abForced As Boolean) As Boolean Implements IParameterNotify.SetValue
        Return aParameter.SetValue(aValue, abForced)
    End Function

    ''' <summary>An edit whose text the parameter's class refused comes as an empty value and changes nothing.</summary>
    Public Function EditValue(ByVal astrClient As String, ByVal aParameter As CParameter, ByVal aValue As CProcessValue) As Boolean Implements IParameterNotify.EditValue
        If aValue.IsEmpty Then Return False
        Return aParameter.SetValue(aValue, False)
    End Function

    Public Sub Notify(ByVal aEvent As IFunctionNotify.ftEvent, ByVal abUpdate As Boolean) Implements IFunctionNotify.Notify
        LastFunctionEvent = aEvent
    End Sub
End Class

''' <summary>Hands out the device's parser for just-in-time parsing.</summary>
Public Class CSampleParseProvider
    Implements IDependParseProvider

    Public Property Parser As CZenvitecDependParser

    Public Function Create() As CZenvitecDependParser Implements IDependParseProvider.Create
        Return Parser
    End Function

    Public Sub Completed(ByVal aParser As CZenvitecDependParser) Implements IDependParseProvider.Completed
    End Sub
End Class

Public Class CSampleParameter
    Inherits CParameter

    Public Sub New(ByVal astrName As String, ByVal aDataType As TypeCode, ByVal aGlobalData As IMirrorGlobalData)
        MyBase.New(astrName, aDataType, aGlobalData)
    End Sub

    Protected Sub New(ByVal aParam As CSampleParameter, ByVal aProvider As ICloneProvider)
        MyBase.New(aParam, aProvider)
    End Sub
End Class

Public Class CSampleGroupItem
    Inherits CGroupItem

    Public Sub New(ByVal aAccessor As IGroupItemAccessor)
        MyBase.New(aAccessor)
    End Sub

    Protected Sub New(ByVal aItem As CSampleGroupItem, ByVal aProvider As ICloneProvider)
        MyBase.New(aItem, aProvider)
    End Sub

    Public Overrides Function Clone(ByVal aProvider As ICloneProvider) As CGroupItem
        Return New CSampleGroupItem(Me, aProvider)
    End Function
End Class

Public Class CSampleGroup
    Inherits CGroup

    Public Sub New(ByVal aGlobalData As IMirrorGlobalData)
        MyBase.New(aGlobalData)
    End Sub

    Protected Sub New(ByVal aGroup As CSampleGroup, ByVal aProvider As ICloneProvider)
        MyBase.New(aGroup, aProvider)
    End Sub

    Protected Overrides Function CreateSeparator(ByVal astrName As String) As CSeparator
        Return New CSeparator(astrName, m_GlobalData)
    End Function

    Protected Overrides Function CreateGroupItem() As CGroupItem
        Return New CSampleGroupItem(Me)
    End Function
End Class

''' <summary>Progress of an order run with COrder.PackTransArgs.</summary>
Public Class CSampleProgress
    Implements IWorkProgress

    Public Property Progress As Integer Implements IWorkProgress.Progress
    Public Property Phase As Integer Implements IWorkProgress.Phase
    Public Property Message As String = String.Empty
    Public Property Succeeded As Boolean

    Public ReadOnly Property Key As String Implements IWorkProgress.Key
        Get
            Return "Example"
        End Get
    End Property

    Public Sub SetMessage(ByVal anProgress As Integer, ByVal astrErrorMsg As String) Implements IWorkProgress.SetMessage
        Progress = anProgress
        Message = astrErrorMsg
    End Sub

    Public Sub Finished(ByVal abSucceeded As Boolean) Implements IWorkProgress.Finished
        Succeeded = abSucceeded
    End Sub
End Class

Public Class CSampleOrder
    Inherits COrder

    Public Sub New(ByVal anTagCount As Integer)
        MyBase.New(anTagCount)
    End Sub

    Protected Overrides Function CreateUnmanagedProgress() As IWorkProgress
        Return New CSampleProgress()
    End Function

    Protected Overrides Function GetProgressPhase(ByVal aValidateType As eValidateType) As Integer
        Return CInt(aValidateType)
    End Function

    ''' <summary>The example keeps no earlier values, so there is nothing to restore.</summary>
    Public Overrides Function RestoreOnValidateFailed(ByVal aParamList As CProcessTagList) As Boolean
        Return False
    End Function
End Class

Public Class CSampleExternalControl
    Inherits CExternalControl

    Public Sub New(ByVal aFunctionDepend As IFunctionDepend)
        MyBase.New(aFunctionDepend)
    End Sub

    ''' <summary>The example has no function nodes to open.</summary>
    Public Overrides Function OpenDTMFunctionNode(ByVal aFunctionId As String, ByVal aNodeId As String) As Boolean
        Console.WriteLine("open function node {0} / {1}: not available", aFunctionId, aNodeId)
        Return False
    End Function
End Class

''' <summary>Makes the example's blocks, parameters and groups for the process model.</summary>
Public Class CSampleProcessModel
    Inherits CProcessModel

    Private ReadOnly m_GlobalData As IMirrorGlobalData
    Private ReadOnly m_ModelDatabase As CZenvitecModelDatabase

    Public Sub New(ByVal aGlobalData As IMirrorGlobalData, ByVal aModelDatabase As CZenvitecModelDatabase)
        m_GlobalData = aGlobalData
        m_ModelDatabase = aModelDatabase
    End Sub

    Protected Overrides Function CreateBlock(ByVal aKey As CProcessKey, ByVal astrType As String) As CProcessBlock
        Return New CBlock(aKey, astrType)
    End Function

    ''' <summary>The parameter's data type follows its class: numbers, list indexes or text.</summary>
    Protected Overrides Function CreateTag(ByVal aBlock As CProcessBlock, ByVal astrName As String, ByVal aTagDesc As CProcessTagDesc) As CProcessTag
        Dim aTable As New CZenvitecParameterTable()
        If Not aTable.Open(m_ModelDatabase, aBlock.Type) Then Return Nothing
        Dim aDataType As TypeCode = TypeCode.String
        Select Case aTable.GetClass(aTable.Find("ID", astrName, 0))
            Case "VALUE" : aDataType = TypeCode.Double
            Case "COMBOBOX", "TOGGLE", "BITLIST" : aDataType = TypeCode.Int32
        End Select
        Return New CSampleParameter(astrName, aDataType, m_GlobalData)
    End Function

    Protected Overrides Function CreateGroup(ByVal aGroupDesc As CProcessGroupDesc) As CProcessGroup
        Return New CSampleGroup(m_GlobalData)
    End Function
End Class

''' <summary>
''' A device model opened the way an application opens it: the block list, the blocks with their
''' parameters and the groups built through the process model, the dependencies parsed and
''' attached. Orders go to an in-memory device stand-in.
''' </summary>
Public Class CSampleDevice
    ''' <summary>The client name the example edits values with.</summary>
    Public Const CLIENT As String = "Example"
    ''' <summary>The device block: the main type of the parameter table.</summary>
    Public Shared ReadOnly DeviceBlockKey As New CProcessKey("_PARAMETER")

    Public Property Environment As CSampleEnvironment
    Public Property GlobalData As CSampleGlobalData
    Public Property ModelDatabase As CZenvitecModelDatabase
    Public Property Model As CSampleProcessModel
    Public Property Blocks As CProcessBlockList
    Public Property Groups As CProcessGroupList
    Public Property Parser As CZenvitecDependParser

    ''' <summary>The block of the device parameters.</summary>
    Public ReadOnly Property DeviceBlock As CBlock
        Get
            Return DirectCast(Blocks.GetBlock(DeviceBlockKey), CBlock)
        End Get
    End Property

    ''' <summary>Opens the sample device's model (version "1.0", manufacturer 42, device type 7).</summary>
    Public Shared Function Open(ByVal astrModelPath As String, Optional ByVal astrLanguage As String = "eng", Optional ByVal anUserLevel As Integer = 1) As CSampleDevice
        Dim aDevice As New CSampleDevice()
        Dim aEnvironment As New CSampleEnvironment(IO.Path.GetDirectoryName(GetType(CSampleDevice).Assembly.Location))
        aDevice.Environment = aEnvironment
        aDevice.ModelDatabase = New CZenvitecModelDatabase(aEnvironment.EventLog)
        If Not aDevice.ModelDatabase.Open(astrModelPath, New CVersionDesc("1.0", 42, 7, "")) Then
            Throw New IO.IOException("cannot open the device model " & astrModelPath)
        End If
        aDevice.ModelDatabase.OpenLanguage(astrLanguage)
        aEnvironment.SetDatabaseProvider(aDevice.ModelDatabase)
        aEnvironment.SetLanguageId(aDevice.ModelDatabase.LanguageId)
        aEnvironment.SetUserLevel(anUserLevel)
        aDevice.GlobalData = New CSampleGlobalData(aEnvironment)
        aDevice.Model = New CSampleProcessModel(aDevice.GlobalData, aDevice.ModelDatabase)
        aDevice.Model.Device = New CDeviceStandIn()

        ' The parser (it also parses the access classes of the groups).
        Dim aProvider As New CSampleParseProvider()
        aDevice.Parser = New CZenvitecDependParser(aDevice.ModelDatabase, aProvider, aEnvironment.EventLog)
        aProvider.Parser = aDevice.Parser

        ' The block list (the device block and the generic _MAIN parameters), the blocks with their parameters, the groups.
        Dim aBlockTable As New CZenvitecBlockTable(aDevice.ModelDatabase)
        aBlockTable.[New]()
        aBlockTable.AddBlockInfo(DeviceBlockKey, DeviceBlockKey.Name)
        If CMainParameterTable.Create(aDevice.ModelDatabase.Database, New CMainBlockDesc()) IsNot Nothing Then aBlockTable.AddBlockInfo(CMainParameterTable.BlockKey, CMainParameterTable.MAINPARAMETER)
        aDevice.Blocks = aDevice.Model.BuildBlocks(aBlockTable, New CZenvitecBlockDesc(aDevice.ModelDatabase))
        aDevice.Groups = aDevice.Model.BuildGroups(CZenvitecGroupDesc.CreateTree(aDevice.ModelDatabase, aDevice.Parser), aDevice.Blocks)

        ' The dependencies of each block, attached to its parameters (which resolves them).
        aDevice.Parser.Create(aDevice.Groups, aDevice.Blocks, DeviceBlockKey, aDevice.GlobalData)
        Dim aDependTables As New Hashtable()
        For Each aBlock As CProcessBlock In aDevice.Blocks
            aDependTables(aBlock.Key.Key) = aDevice.Parser.ParseBlock(DirectCast(aBlock, CBlock))
        Next
        aDevice.Model.Attach(aDevice.Blocks, New CZenvitecBlockData(aDependTables))

        ' The dependencies of the groups, their items and separators.
        Dim aGroupDepends As CZenvitecDependTable = aDevice.Parser.ParseGroups()
        Dim aSeparatorDepends As CZenvitecDependTable = aDevice.Parser.ParseSeparators()
        Dim aViewProperties As New Hashtable()
        For Each aGroup As CGroup In aDevice.Groups
            aGroup.PrepareInit(aGroupDepends, aGroupDepends, aGroupDepends, aSeparatorDepends, aViewProperties)
        Next
        Return aDevice
    End Function

    ''' <summary>The group of a directory in the tree (its tree ID).</summary>
    Public Function GetGroup(ByVal astrId As String) As CGroup
        Return DirectCast(Groups.GetGroup(New CProcessKey(astrId)), CGroup)
    End Function

    ''' <summary>Switches the model to another language; the texts parsed so far follow it. False when it has no such language.</summary>
    Public Function OpenLanguage(ByVal astrLanguage As String) As Boolean
        If Not ModelDatabase.OpenLanguage(astrLanguage) Then Return False
        Environment.SetLanguageId(ModelDatabase.LanguageId)
        For Each aText As CLangDepend In Parser.Dependences.LangDependences.Values
            aText.SetLanguage(ModelDatabase.LanguageTable)
        Next
        Return True
    End Function

    ''' <summary>Gives each parameter of the device block its default value (in block order, so a default may use an earlier one).</summary>
    Public Sub SetDefaults()
        For i As Integer = 0 To DeviceBlock.Tags.Count - 1
            Dim aParam As CParameter = DirectCast(DeviceBlock.Tags(i), CParameter)
            Dim aDefault As CProcessValue = aParam.GetPropertyValue("Default")
            If Not aDefault.IsEmpty Then aParam.SetValue(aDefault, True)
        Next
    End Sub

    ''' <summary>Runs one order over the tags (a read, or a write of their values); True when every tag succeeded.</summary>
    Public Function Execute(ByVal aTags As CProcessTagList, ByVal abWrite As Boolean) As Boolean
        Dim aOrder As New CSampleOrder(aTags.Count)
        For i As Integer = 0 To aTags.Count - 1
            aOrder.Append(aTags(i))
        Next
        Return Model.Execute(aOrder, abWrite)
    End Function
End Class
