Imports MIDETRA.DTM.PrivateFunctions

' The model's side of private functions: the arguments a function gets, the depend it belongs to,
' the action context and the notification of changes made by a function.
Namespace Global.MIDETRA.DTM.Model.PrivateFunctions

    ''' <summary>
    ''' The action a function depend runs for. RETRIEVE and UPDATE are replaced by the call
    ''' context's current (external-control) action before the environment is set.
    ''' </summary>
    Public Class CCallContext

        Public Enum eAction
            NoAction = 0
            acEdit
            PreReadAction
            PreWriteAction
            acExternalControl
            ExitAction
            OnlineAction
            RETRIEVE
            DEPEND
            UPDATE
            DISPLAY
        End Enum

        ''' <summary>
        ''' Set by the host while it runs an action (an edit, an order ...).
        ''' </summary>
        Public Property CurrentAction() As eAction = eAction.NoAction

        ''' <summary>
        ''' Set by the host while an external control is active.
        ''' </summary>
        Public Property CurrentExtCtrlAction() As eAction = eAction.NoAction

        Public Shared Function ConvertAction(ByVal aAction As eAction) As TCurrentAction
            Select Case aAction
                Case eAction.acEdit : Return TCurrentAction.vAction_Edit
                Case eAction.PreReadAction : Return TCurrentAction.vAction_Read
                Case eAction.PreWriteAction : Return TCurrentAction.vAction_Write
                Case eAction.acExternalControl, eAction.DEPEND : Return TCurrentAction.vAction_ExternalControl
                Case eAction.ExitAction : Return TCurrentAction.vAction_Exit
                Case eAction.OnlineAction : Return TCurrentAction.vAction_Online
                Case eAction.DISPLAY : Return TCurrentAction.vAction_Display
            End Select
            Return TCurrentAction.vAction_None
        End Function

    End Class

    ''' <summary>
    ''' One argument of a private function as the function sees it.
    ''' </summary>
    Public Interface IFunctionArgument
        ReadOnly Property [Class]() As TArgumentClass
        ReadOnly Property Edit() As String
        ReadOnly Property Conversion() As String
        ReadOnly Property DisplayValue() As String
        ReadOnly Property RawDisplayList() As String()
        ReadOnly Property SelectedRow() As System.Collections.IDictionary
        ReadOnly Property HelpID() As String
        ReadOnly Property Comment() As String
        ReadOnly Property CommunicationItem() As String
        ReadOnly Property DataSource() As TDataSource
        ReadOnly Property DefaultValue() As String
        Property DirectoryFlags() As TDirectoryFlags
        Property DoubleValue() As Double
        ReadOnly Property ID() As String
        Property IconIndex() As Integer
        Property IntValue() As Integer
        ReadOnly Property Name() As String
        Property ParameterFlags() As TParameterFlags
        ReadOnly Property Range() As String
        Property SeparatorFlags() As TSeparatorFlags
        ReadOnly Property ShortName() As String
        Property TreeItemFlags() As TTreeItemFlags
        ReadOnly Property Unit() As String
        Property Value() As String
        Property TimeStamp() As Date
    End Interface

    ''' <summary>
    ''' An argument attached for one call: Attach before the call, Detach after it writes the
    ''' changes back and tells which kind of change happened.
    ''' </summary>
    Public Interface IFunctionArgumentEx
        Inherits IFunctionArgument
        Sub Attach(ByVal anUserLevel As Integer)
        Function Detach(ByVal astrClient As String) As IFunctionNotify.ftEvent
        Property ErrorMessage() As String
        Function GetObjectFromToken(ByVal a_strToken As String) As Object
    End Interface

    Public Interface IFunctionNotify
        <Flags()> Enum ftEvent
            none = 0
            Value = &H1
            [Class] = &H2
            wholeBlock = &H4
        End Enum

        ''' <summary>
        ''' Reports the changes a function made to its arguments. abUpdate is True after an update
        ''' or a detach asked for from outside, False after a value was computed.
        ''' </summary>
        Sub Notify(ByVal aEvent As ftEvent, ByVal abUpdate As Boolean)
    End Interface

    ''' <summary>
    ''' A function depend as a private function module or an external control sees it.
    ''' </summary>
    Public Interface IFunctionDepend
        Function AttachArgs() As IFunctionArgumentEx()
        Sub DetachArgs(ByVal aFuncArgs() As IFunctionArgumentEx, ByVal astrClient As String)
        ReadOnly Property ModuleName() As String
        ReadOnly Property FuncName() As String
        Function Execute(ByVal astrClient As String) As Object
        Function Update(ByVal apUpdate As CPrivateFunction.PrivFuncDelegate, ByVal aAction As CCallContext.eAction, ByVal astrClient As String) As Boolean
        Function GetFunctionInfo() As System.Collections.IDictionary
        ReadOnly Property Environment() As IAppEnvironment
    End Interface

    Public Interface IGlobalFunction
        ''' <summary>
        ''' Runs the function; True when it was called.
        ''' </summary>
        Function Execute() As Boolean
    End Interface

End Namespace
