' Base for global functions: it holds a process dependency and the return type its function must
' produce. Execute resolves the dependency, wraps the resulting function in a CDependAction for
' the global client with NoAction, checks that it can return that type, runs it and keeps the
' outcome in m_LastResult. LastResult hands out a new value built from that outcome and typed with
' m_ReturnType. The copy constructor clones the dependency through the clone provider and takes
' over the return type and last result.
#Region "MIDETRA.DTM namespaces"
Imports MIDETRA.DTM.Model
Imports MIDETRA.DTM.Model.PrivateFunctions
Imports MIDETRA.DTM.PrivateFunctions
#End Region

''' -----------------------------------------------------------------------------
''' Project	 : DataModel
''' Class	 : DataModel.CGlobalFunction
''' 
''' -----------------------------------------------------------------------------
''' <summary>
''' the base class of all global functions
''' </summary>
''' -----------------------------------------------------------------------------
Public MustInherit Class CGlobalFunction
    Implements IGlobalFunction

    '-------------------------------------------------------------------------------
    Private Sub New()
    End Sub
    '-------------------------------------------------------------------------------
    ' Copy construction
    Protected Sub New(ByVal aGlobalFunction As CGlobalFunction, ByVal aProvider As ICS.Libraries.Core.ICloneProvider)
        ' The dependency goes through SelfCloneOf with the given provider, while the return type
        ' and last result are simply assigned.
        m_Depend = ICS.Libraries.ProcessModel.CCloneDependProvider.SelfCloneOf(aProvider, aGlobalFunction.m_Depend)
        m_ReturnType = aGlobalFunction.m_ReturnType
        m_LastResult = aGlobalFunction.m_LastResult
    End Sub

    '-------------------------------------------------------------------------------
    Protected Sub New(ByVal aDepend As ICS.Libraries.ProcessModel.CProcessDepend)
        m_Depend = aDepend
        ' Without an explicit type, the function is expected to return a Boolean.
        m_ReturnType = TypeCode.Boolean
    End Sub
    Protected Sub New(ByVal aDepend As ICS.Libraries.ProcessModel.CProcessDepend, _
                      ByVal aReturnType As TypeCode)
        m_Depend = aDepend
        m_ReturnType = aReturnType
    End Sub
    '-------------------------------------------------------------------------------
    Protected Overridable Function Execute() As Boolean Implements IGlobalFunction.Execute
        Dim result As ICS.Libraries.ProcessModel.CProcessDepend = m_Depend.Resolve(Nothing)
        If result Is ICS.Libraries.ProcessModel.CInvalidDepend.Exemplar Then
            Return False
        End If
        ' TryCast gives Nothing for a non-function result, and the CDependAction built from it
        ' then fails IsExecutable, so Execute returns False.
        Dim FuncDepend As CFunctionDepend = CFunctionDepend.TryCast(result)
        ' NoAction is stored as is, because this constructor does no name lookup.
        Dim FuncAction As New CDependAction(FuncDepend, CPrivateFunction.GLOBALCLIENT, CCallContext.eAction.NoAction)
        If Not FuncAction.IsExecutable(New TypeCode() {m_ReturnType}) Then
            Return False
        End If

        Dim bCalled As Boolean = False
        m_LastResult = FuncAction.ExecuteType(m_ReturnType, bCalled)
        ' A type mismatch yields Nothing, and it is replaced by Empty so that LastResult can
        ' always call GetValue.
        If m_LastResult Is Nothing Then
            m_LastResult = ICS.Libraries.ProcessModel.CProcessValue.Empty
        End If
        ' True only when the function ran and returned a value of m_ReturnType.
        Return bCalled
    End Function

#Region "Members"

    Private m_Depend As ICS.Libraries.ProcessModel.CProcessDepend = Nothing
    Private m_ReturnType As TypeCode = TypeCode.Empty
    ''' <summary>
    ''' Starts as an Empty-typed value, so LastResult can be read before the first Execute.
    ''' </summary>
    Private m_LastResult As New ICS.Libraries.ProcessModel.CProcessValue(TypeCode.Empty)

#End Region
#Region "Properties"

    '-------------------------------------------------------------------------------
    Public ReadOnly Property LastResult() As ICS.Libraries.ProcessModel.CProcessValue
        Get
            Dim tmp As Object = Nothing
            ' Returns Nothing when the stored value cannot be read out.
            If m_LastResult.GetValue(tmp) Then
                Return New ICS.Libraries.ProcessModel.CProcessValue(tmp, m_ReturnType)
            End If
            Return Nothing
        End Get
    End Property

#End Region
End Class
