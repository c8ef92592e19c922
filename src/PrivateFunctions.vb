Imports MIDETRA.DTM.Model.PrivateFunctions

' The host's side of private functions: the environment a private function sees, its flag and
' action types, and the contract of an external GUI control made by a function.
Namespace Global.MIDETRA.DTM.PrivateFunctions

    Public Interface IAppEnvironment
        ReadOnly Property PrivateDialogEnabled() As Boolean
        ReadOnly Property AppropriateGuiLabel() As String
        ReadOnly Property AppPath() As String
        Function GetPropertyStore(ByVal a_strName As String, ByVal a_bPersistent As Boolean) As IPropertyStore
        ReadOnly Property Communication() As ICommunication
        ReadOnly Property ApplicationRemoteControl() As IApplicationRemoteControl
        ReadOnly Property CurrentAction() As TCurrentAction
        ReadOnly Property Language() As String
        ReadOnly Property OperationPhase() As TOperationPhase
        ReadOnly Property UserLevel() As System.Int32
        ReadOnly Property SystemTag() As String
        ReadOnly Property VersionInformationName() As String
        Function GetRawTable(ByVal a_strTableName As String) As String(,)
        Function GetDictionaryText(ByVal a_strKey As String) As String
    End Interface

    Public Interface ICommunication
    End Interface

    Public Interface IApplicationRemoteControl
    End Interface

    Public Interface IPropertyStore
    End Interface

    ''' <summary>
    ''' The action a private function runs for, as CCallContext.ConvertAction gives it.
    ''' </summary>
    Public Enum TCurrentAction
        vAction_None = 0
        vAction_Edit
        vAction_Read
        vAction_Write
        vAction_ExternalControl
        vAction_Exit
        vAction_Online
        vAction_Display
    End Enum

    Public Enum TOperationPhase
        vOpPhase_None = 0
    End Enum

    Public Enum TSeverity
        vSeverity_Info = 0
    End Enum

    <Flags()> Public Enum TArgumentClass
        tacUndefined = 0
        tacValue = &H1
        tacString = &H2
        tacComboBox = &H4
        tacToggle = &H8
        tacAction = &H10
        tacBitList = &H20
        tacSeparator = &H40
        tacUnknownType = &H80
        GROUP = &H100
        GROUPITEM = &H200
        SEPARATORITEM = &H400
    End Enum

    ''' <summary>
    ''' Where a parameter value comes from; 0 means unknown.
    ''' </summary>
    Public Enum TDataSource
        tsfLine = 1
        tsfRegister = 2
        tsfSchedule = 3
    End Enum

    <Flags()> Public Enum TParameterFlags
        vParFlag_Visible = &H1
        vParFlag_Locked = &H2
        vParFlag_Readable = &H4
        vParFlag_Writeable = &H8
        vParFlag_Invalid = &H10
        vParFlag_Modified = &H20
        vParFlag_NonPersistent = &H40
    End Enum

    <Flags()> Public Enum TDirectoryFlags
        vDirFlag_Visible = &H1
        vDirFlag_Locked = &H2
        vDirFlag_Readable = &H4
        vDirFlag_Writeable = &H8
        vDirFlag_Individual = &H10
    End Enum

    <Flags()> Public Enum TTreeItemFlags
        vTreeItemFlag_Visible = &H1
        vTreeItemFlag_Locked = &H2
        vTreeItemFlag_Readable = &H4
        vTreeItemFlag_Writeable = &H8
    End Enum

    <Flags()> Public Enum TSeparatorFlags
        vSeparatorFlag_Visible = &H1
    End Enum

    ''' <summary>
    ''' A WinForms control made by a private function (return type Object) and hosted by
    ''' CExternalControl.
    ''' </summary>
    Public Interface IExternGUIControl
        ReadOnly Property ExternControl() As System.Windows.Forms.Control
        Sub SetLanguage(ByVal astrLanguage As String)
        Sub OperationCompleted(ByVal aResult As AsyncOperationResult)
        Function Close() As Boolean
        ''' <summary>
        ''' Shows the freshly attached arguments of the function again; what the control sets on
        ''' them is written back when they are detached. Passed as CPrivateFunction.PrivFuncDelegate
        ''' by CExternalControl.UpdateData.
        ''' </summary>
        Function UpdateData(ByVal aArgs() As IFunctionArgumentEx, ByVal aEnvironment As IAppEnvironment) As Boolean
        ''' <summary>
        ''' Raised when the control wants its data refreshed.
        ''' </summary>
        Event updateDataEvent(ByVal sender As Object, ByVal e As EventArgs)
        Event OpenDTMFunctionNodeRequestedEvent(ByVal sender As Object, ByVal e As OpenDTMFunctionNodeRequestedEventArgs)
    End Interface

    Public Class OpenDTMFunctionNodeRequestedEventArgs
        Inherits EventArgs

        Private m_strFunctionId As String
        Private m_strNodeId As String

        Public Sub New(ByVal astrFunctionId As String, ByVal astrNodeId As String)
            m_strFunctionId = astrFunctionId
            m_strNodeId = astrNodeId
        End Sub

        Public ReadOnly Property FunctionId() As String
            Get
                Return m_strFunctionId
            End Get
        End Property

        Public ReadOnly Property NodeId() As String
            Get
                Return m_strNodeId
            End Get
        End Property

        ''' <summary>
        ''' The host's answer: whether the node was opened.
        ''' </summary>
        Public Property ReturnValue() As Boolean
    End Class

    Public Class AsyncOperationResult
        Public Enum ExecutionResult
            success
            failed
        End Enum

        Private m_strToken As String
        Private m_Result As ExecutionResult

        Public Sub New(ByVal astrToken As String, ByVal aResult As ExecutionResult)
            m_strToken = astrToken
            m_Result = aResult
        End Sub

        Public ReadOnly Property Token() As String
            Get
                Return m_strToken
            End Get
        End Property

        Public ReadOnly Property Result() As ExecutionResult
            Get
                Return m_Result
            End Get
        End Property
    End Class

End Namespace
