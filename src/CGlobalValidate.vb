#Region "MIDETRA.DTM namespaces"
Imports MIDETRA.DTM.Model
Imports MIDETRA.DTM.PrivateFunctions
Imports MIDETRA.DTM.Model.PrivateFunctions
#End Region

''' -----------------------------------------------------------------------------
''' Project	 : DataModel
''' Class	 : DataModel.CGlobalValidate
''' 
''' -----------------------------------------------------------------------------
''' <summary>
''' this class represents a global cross check of the project
''' </summary>
''' -----------------------------------------------------------------------------
Public Class CGlobalValidate
    Implements IGlobalFunction

    '------------------------------------------------------------------------------
    'Copy construction
    Public Sub New(ByVal aGlobalValidate As CGlobalValidate, ByVal aProvider As ICS.Libraries.Core.ICloneProvider)
        ' Only the dependency is cloned, through aProvider.
        m_Depend = ICS.Libraries.ProcessModel.CCloneDependProvider.SelfCloneOf(aProvider, aGlobalValidate.m_Depend)
    End Sub

    '------------------------------------------------------------------------------
    Public Sub New(ByVal aDepend As ICS.Libraries.ProcessModel.CProcessDepend)
        m_Depend = aDepend
    End Sub

    '--------------------------------------------------------------------------
    Public Function Execute(ByVal aAction As CCallContext.eAction) As Boolean
        'The cross check shall explicitily begin with EditAction only. The function has no check condition and will never be called otherwise
        If aAction = CCallContext.eAction.NoAction Then
            Return False
        End If

        ' Stays False when the dependency is invalid or the function is not executable for a
        ' Boolean result.
        Dim bCheck As Boolean = False
        Dim result As ICS.Libraries.ProcessModel.CProcessDepend = m_Depend.Resolve(Nothing)
        If Not result Is ICS.Libraries.ProcessModel.CInvalidDepend.Exemplar Then
            Dim FuncDepend As CFunctionDepend = CFunctionDepend.TryCast(result)
            Dim FuncAction As New CDependAction(FuncDepend, CPrivateFunction.GLOBALCLIENT, aAction)
            If FuncAction.IsExecutable(New TypeCode() {TypeCode.Boolean}) Then
                FuncAction.ExecuteBool(bCheck)
            End If
        End If
        Return bCheck
    End Function

#Region " Implementation of IGlobalFunction "

    '------------------------------------------------------------------------------
    Private Function FuncExecute() As Boolean Implements IGlobalFunction.Execute
        ' The interface entry point runs the check as an edit action.
        Return Execute(CCallContext.eAction.acEdit)
    End Function


#End Region
#Region "Members"

    '------------------------------------------------------------------------------
    Private m_Depend As ICS.Libraries.ProcessModel.CProcessDepend = Nothing

#End Region
End Class
