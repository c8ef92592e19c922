' Owns at most one external GUI control, produced by executing a function dependency with a GUI
' id. It forwards language changes and asynchronous completion results to that control and relays
' the control's events back. Create runs the dependency, closes any earlier control, stores the
' new one and subscribes to its node-open request. Close drops the subscription only when the
' control agrees to close. An update event from the control triggers UpdateData with OnlineAction,
' and node-open requests are answered by the subclass's OpenDTMFunctionNode.
Imports MIDETRA.DTM.PrivateFunctions
Imports MIDETRA.DTM.Model.PrivateFunctions
Imports System.Windows.Forms

Partial Public MustInherit Class CExternalControl

#Region " Construction "

    ''' <summary>
    ''' this is a default constructor only for delegating classes
    ''' </summary>
    Protected Sub New()

    End Sub
    '-----------------------------------------------------------------------
    '	CExternalControl.New
    '
    Public Sub New(ByVal aFunctionDepend As MIDETRA.DTM.Model.PrivateFunctions.IFunctionDepend)
        ' Create dereferences this dependency, so it must not be Nothing when Create is called.
        m_FunctionDepend = aFunctionDepend
    End Sub

#End Region
#Region "Members"

    Private m_FunctionDepend As IFunctionDepend = Nothing
    ''' <summary>
    ''' Records the GUI id of the last successful Create.
    ''' </summary>
    Private m_GuiId As String
    ''' <summary>
    ''' WithEvents wires the updateDataEvent handler automatically on each assignment, while the
    ''' node-open request handler is added and removed by hand.
    ''' </summary>
    Private WithEvents m_Control As IExternGUIControl = Nothing

#End Region
#Region "Methods"

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' create an external control
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Function Create(ByVal astrGuiId As String) As Boolean
        ' A result that is not an IExternGUIControl, including Nothing, returns False and keeps
        ' the current control in place.
        Dim result As Object = m_FunctionDepend.Execute(astrGuiId)
        If Not TypeOf result Is IExternGUIControl Then
            Return False
        End If

        ' An earlier control is closed, which removes its handler.
        Close()
        m_GuiId = astrGuiId
        m_Control = CType(result, IExternGUIControl)
        AddHandler m_Control.OpenDTMFunctionNodeRequestedEvent, AddressOf OpenDTMFunctionNodeRequestedEvent
        Return True
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' the real user form control
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Overridable ReadOnly Property FormControl() As System.Windows.Forms.Control
        Get
            If m_Control Is Nothing Then
                Return Nothing
            End If
            Return m_Control.ExternControl
        End Get
    End Property

    Public MustOverride Function OpenDTMFunctionNode(ByVal aFunctionId As String, _
                                            ByVal aNodeId As String) As Boolean

    '-----------------------------------------------------------------------
    '	CExternalControl.SetLanguage
    '
    Public Overridable Sub SetLanguage(ByVal astrLanguage As String)
        If m_Control Is Nothing Then
            Return
        End If
        m_Control.SetLanguage(astrLanguage)
        ' After the control switches language, data is refreshed with ExitAction.
        UpdateData(CCallContext.eAction.ExitAction)
    End Sub

    Public Overridable Sub OperationCompleted(ByVal aToken As String, ByVal abSuccess As Boolean)
        If m_Control Is Nothing Then
            Return
        End If
        ' The Boolean is mapped onto the success or failed result that the control expects,
        ' together with the caller's token.
        Dim res As AsyncOperationResult = New AsyncOperationResult(aToken, If(abSuccess, AsyncOperationResult.ExecutionResult.success, AsyncOperationResult.ExecutionResult.failed))
        m_Control.OperationCompleted(res)
    End Sub

    Public Overridable Function Close() As Boolean
        If m_Control Is Nothing Then
            Return False
        End If
        ' If the control refuses to close, it stays attached and subscribed, and Close returns
        ' False.
        If Not m_Control.Close() Then
            Return False
        End If
        RemoveHandler m_Control.OpenDTMFunctionNodeRequestedEvent, AddressOf OpenDTMFunctionNodeRequestedEvent
        m_Control = Nothing
        Return True
    End Function

#End Region
#Region " Event Handlers "

    Private Sub m_Control_updateDataEvent(ByVal sender As Object, ByVal a_args As EventArgs) Handles m_Control.updateDataEvent
        UpdateData(CCallContext.eAction.OnlineAction)
    End Sub

    Private Sub OpenDTMFunctionNodeRequestedEvent(ByVal sender As Object, ByVal a_args As OpenDTMFunctionNodeRequestedEventArgs)
        ' The subclass's answer is written back into the event arguments so that the raising
        ' control can read it.
        a_args.ReturnValue = OpenDTMFunctionNode(a_args.FunctionId, a_args.NodeId)
    End Sub

#End Region

End Class
