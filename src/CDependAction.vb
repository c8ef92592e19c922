' Runs a property's function dependency for recalculation or validation with a stored client name
' and action, and unpacks the result as a typed value, Boolean, string, GUI control or converted
' text. The object is built either from a ready CFunctionDepend or from a CProcessDepend that
' Resolve reduces to a function, or marks as an empty condition. An empty condition makes the
' Execute methods return neutral defaults instead of calling anything. Attach sets the action and
' client after construction, and with NoAction it looks the action up in the shared name table.
' Each Execute method first resets abCalled to False.
#Region "MIDETRA.DTM namespaces"
Imports MIDETRA.DTM.Model
Imports MIDETRA.DTM.Model.PrivateFunctions
Imports MIDETRA.DTM.PrivateFunctions
#End Region

''' -----------------------------------------------------------------------------
''' Project	 : DataModel
''' Class	 : DataModel.CDependAction
''' 
''' -----------------------------------------------------------------------------
''' <summary>
''' this action represents a propertydependency
''' <list>
''' <listItem>attach(...) to initialize the dependency</listItem>
''' <listItem>execute(...) to run the associated function </listItem>
''' </list>
''' </summary>
''' -----------------------------------------------------------------------------
Public Class CDependAction
    '------------------------------------------------------------------------------
    Public Sub New(ByVal aFuncDepend As CFunctionDepend, ByVal astrClient As String, ByVal aAction As CCallContext.eAction)
        ' The dependency is taken as given, so passing Nothing here leaves a non-empty action
        ' whose IsExecutable returns False.
        m_bIsEmpty = False

        m_FuncDepend = aFuncDepend
        m_Action = aAction
        m_strClient = astrClient
    End Sub

    ''' <summary>
    ''' This path leaves client and action at their defaults (empty string, NoAction) until Attach
    ''' is called. A failed Resolve is only logged, so the object stays non-empty with no function
    ''' and IsExecutable returns False.
    ''' </summary>
    Public Sub New(ByVal aDepend As ICS.Libraries.ProcessModel.CProcessDepend, ByVal astrPropName As String, ByVal astrSource As String)
        If Not Resolve(aDepend) Then
            ICS.Libraries.EventLog.CTraceLog.TraceError("{0}: dependence of {1} is not a function", astrSource, astrPropName)
        End If
    End Sub

    '-----------------------------------------------------------------------------------------
    Private Function ToAction(ByVal astrFuncClass As String) As CCallContext.eAction
        ' Linear search over the shared table by string equality. For example, "PostRead" yields
        ' PreReadAction and an unknown name such as "Foo" falls through to NoAction.
        Dim i As Integer
        For i = 0 To m_gFunctions.Length - 1
            If (m_gFunctions(i).strFuncClass = astrFuncClass) Then
                Return m_gFunctions(i).action
            End If
        Next
        Return CCallContext.eAction.NoAction
    End Function

    ''' <summary>
    ''' Null and invalid exemplars are rejected here before EditDepend is read, so a null dependency
    ''' on a parameter class gives False, while the other overload treats a null dependency as an
    ''' empty condition.
    ''' </summary>
    Private Function Resolve(ByVal aParamClass As CParameterClass) As Boolean
        'empty condition dependency
        If (aParamClass Is ICS.Libraries.ProcessModel.CNullDepend.Exemplar) OrElse (aParamClass Is ICS.Libraries.ProcessModel.CInvalidDepend.Exemplar) Then
            Return False
        End If

        Dim depend As ICS.Libraries.ProcessModel.CProcessDepend = aParamClass.EditDepend
        If depend Is ICS.Libraries.ProcessModel.CInvalidDepend.Exemplar Then
            Return False
        End If

        Return Resolve(depend)
    End Function

    ''' <summary>
    ''' Returns True either when an executable function was found or when the dependency counts as
    ''' empty. On a False return the fields keep their previous values.
    ''' </summary>
    Private Function Resolve(ByVal aDepend As ICS.Libraries.ProcessModel.CProcessDepend) As Boolean
        'empty condition dependency
        If aDepend Is ICS.Libraries.ProcessModel.CNullDepend.Exemplar Then
            ' An empty condition makes IsExecutable True and ExecuteBool True without any function
            ' call.
            m_bIsEmpty = True
            Return True
        End If

        ' The dependency is resolved with no context argument, and only an invalid result is
        ' rejected at this point.
        Dim result As ICS.Libraries.ProcessModel.CProcessDepend = aDepend.Resolve(Nothing)
        If result Is ICS.Libraries.ProcessModel.CInvalidDepend.Exemplar Then
            Return False
        End If
        Dim depend As CFunctionDepend = CFunctionDepend.TryCast(result)
        If depend Is Nothing Then
            'may be an empty condition or a const expression
            If TypeOf result Is ICS.Libraries.ProcessModel.CConstDepend AndAlso result.ValueIfString = String.Empty Then
                m_bIsEmpty = True
                m_FuncDepend = Nothing
                Return True
            End If
            Return False
        End If

        Try
            m_bIsEmpty = False
            m_FuncDepend = depend

        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' attach to the property which has to be recalculated/validated
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Sub Attach(ByVal astrPropName As String, ByVal aAction As CCallContext.eAction, ByVal astrClient As String)
        ' An explicit action always wins over the name lookup. For example, Attach("PreWrite",
        ' NoAction, client) stores PreWriteAction, while Attach("PreWrite", acEdit, client) stores
        ' acEdit.
        If aAction = CCallContext.eAction.NoAction Then
            m_Action = ToAction(astrPropName)
        Else
            m_Action = aAction
        End If
        m_strClient = astrClient
    End Sub
#Region "RTTI"

    ''' <summary>
    ''' One entry of the name-to-action table used by ToAction.
    ''' </summary>
    Private Structure TItem
        Dim strFuncClass As String
        Dim action As CCallContext.eAction
        Sub New(ByVal astrFuncClass As String, ByVal aAction As CCallContext.eAction)
            strFuncClass = astrFuncClass
            action = aAction
        End Sub
    End Structure

#End Region

    ''' <summary>
    ''' the dependency of a property
    ''' </summary>
    Public ReadOnly Property FunctionDepend() As CFunctionDepend
        Get
            Return m_FuncDepend
        End Get
    End Property

    ''' <summary>
    ''' An empty condition is executable for any requested return types. Otherwise the check is
    ''' delegated to the function dependency.
    ''' </summary>
    Public Function IsExecutable(ByVal ParamArray aReturnTypes() As TypeCode) As Boolean
        If m_bIsEmpty Then
            Return True
        End If
        If m_FuncDepend Is Nothing Then
            Return False
        End If
        Return m_FuncDepend.IsExecutable(aReturnTypes)
    End Function

    Public Function ExecuteType(ByVal aReturnType As TypeCode, ByRef abCalled As Boolean) As ICS.Libraries.ProcessModel.CProcessValue
        abCalled = False
        ' The empty case returns CProcessValue.Empty with abCalled still False, whereas a type
        ' mismatch further down returns Nothing.
        If m_bIsEmpty Then
            Return ICS.Libraries.ProcessModel.CProcessValue.Empty
        End If
        ' Needs IsExecutable to have returned True first, since m_FuncDepend is used here without
        ' a Nothing check.
        Dim value As ICS.Libraries.ProcessModel.CProcessValue = m_FuncDepend.Execute(m_strClient, m_Action)
        If value Is Nothing OrElse value.DataType <> aReturnType Then
            Return Nothing
        End If
        abCalled = True
        Return value
    End Function

    Public Function ExecuteBool(ByRef abCalled As Boolean) As Boolean
        abCalled = False
        If m_bIsEmpty Then
            ' An empty condition counts as a passed check (True) but leaves abCalled False.
            Return True
        End If
        Dim bResult As Boolean
        Dim value As ICS.Libraries.ProcessModel.CProcessValue = m_FuncDepend.Execute(m_strClient, m_Action)
        If value Is Nothing OrElse value.DataType <> TypeCode.Boolean Then
            ' A missing value or a non-Boolean result reads as False with abCalled False, which
            ' looks the same as a real False result except for the flag.
            Return False
        End If
        bResult = False
        ' bResult is only trusted if GetValue reports success.
        If Not value.GetValue(bResult) Then
            Return False
        End If
        abCalled = True
        Return bResult
    End Function

    Public Function ExecuteString(ByRef abCalled As Boolean) As String
        abCalled = False
        If m_bIsEmpty Then
            Return String.Empty
        End If
        Dim value As ICS.Libraries.ProcessModel.CProcessValue = m_FuncDepend.Execute(m_strClient, m_Action)
        If value Is Nothing OrElse value.DataType <> TypeCode.String Then
            Return String.Empty
        End If
        Dim strResult As String = String.Empty
        If Not value.GetValue(strResult) Then
            Return String.Empty
        End If
        abCalled = True
        Return strResult
    End Function

    Public Function ExecuteIGUI(ByRef abCalled As Boolean) As IExternGUIControl
        abCalled = False
        If m_bIsEmpty Then
            Return Nothing
        End If
        Dim objResult As Object
        Dim value As ICS.Libraries.ProcessModel.CProcessValue = m_FuncDepend.Execute(m_strClient, m_Action)
        If value Is Nothing OrElse value.DataType <> TypeCode.Object Then
            Return Nothing
        End If
        objResult = Nothing
        If Not value.GetValue(objResult) Then
            Return Nothing
        End If
        abCalled = True
        ' abCalled is already True here, so a value of type Object that is not an
        ' IExternGUIControl still reports a call but returns Nothing.
        If TypeOf objResult Is IExternGUIControl Then
            Return CType(objResult, IExternGUIControl)
        End If
        Return Nothing
    End Function

    Public Function ExecuteConversion(ByVal abRawToDisplay As Boolean, ByVal aValue As ICS.Libraries.ProcessModel.CProcessValue, ByRef abCalled As Boolean) As String
        ' An empty condition yields String.Empty with abCalled False, as in ExecuteString.
        abCalled = False
        If m_bIsEmpty Then
            Return String.Empty
        End If
        ' Unlike the other Execute methods, no type check is made, and abCalled becomes True as
        ' soon as the conversion returns.
        Dim value As ICS.Libraries.ProcessModel.CProcessValue = m_FuncDepend.ExecuteConversion(abRawToDisplay, aValue)
        abCalled = True
        Return value.ToString()
    End Function
#Region "Members"

    ''' <summary>
    ''' Named values for the abRawToDisplay argument of ExecuteConversion.
    ''' </summary>
    Public Const RAWTODISPLAY As Boolean = True
    Public Const DISPLAYTORAW As Boolean = False

    Private m_FuncDepend As CFunctionDepend = Nothing '  the dependency of a property
    Private m_bIsEmpty As Boolean = False '  indicates an empty property dependency condition
    Private m_strClient As String = String.Empty
    Private m_Action As CCallContext.eAction = CCallContext.eAction.NoAction

    ''' <summary>
    ''' Pre and Post variants map to the same action: both Edit names give acEdit, both Read names
    ''' give PreReadAction, and both Write names give PreWriteAction.
    ''' </summary>
    Private Shared m_gFunctions() As TItem = {New TItem("PreEdit", CCallContext.eAction.acEdit), _
                                         New TItem("PostEdit", CCallContext.eAction.acEdit), _
                                         New TItem("PreRead", CCallContext.eAction.PreReadAction), _
                                         New TItem("PostRead", CCallContext.eAction.PreReadAction), _
                                         New TItem("PreWrite", CCallContext.eAction.PreWriteAction), _
                                         New TItem("PostWrite", CCallContext.eAction.PreWriteAction)}
#End Region
End Class
