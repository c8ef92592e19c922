' Selection condition that accepts a process object only when, viewed as a CParameter, it carries
' a non-Nothing Semantic; IsEmpty always reports False, so the condition is always treated as set.
Imports ICS.Libraries.Core
Imports ICS.Libraries.ProcessModel

Public Class CParameterSelectSemantic
  Implements ICS.Libraries.ProcessModel.IProcessObjectSelectCondition

  Private ReadOnly Property IsEmpty() As Boolean Implements ICS.Libraries.ProcessModel.IProcessObjectSelectCondition.IsEmpty
    Get
      Return False
    End Get
  End Property

  Private Function Execute(ByVal aObject As ICS.Libraries.ProcessModel.IProcessObject) As Boolean _
      Implements ICS.Libraries.ProcessModel.IProcessObjectSelectCondition.Execute
    Dim aParameter As CParameter = aObject
    Return aParameter.Semantic IsNot Nothing
  End Function


End Class
