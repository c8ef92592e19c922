' Regular-expression select conditions for parameters. CParameterSelectCondition matches the
' pattern against the string form of a named parameter property, and CParameterSelectState fixes
' that property to "State". A condition counts as empty when the property name or the base pattern
' is empty.
Imports ICS.Libraries.Core
Imports ICS.Libraries.ProcessModel

'Purpose : Select parameters by as extended property
Public Class CParameterSelectCondition
  Inherits ICS.Libraries.ProcessModel.CProcessSelectRegEx

  Private m_strProperty As String = String.Empty

  Protected Sub New(ByVal astrProperty As String, _
                    ByVal aPattern As ICS.Libraries.ProcessModel.CRegExPattern)
    MyBase.New(aPattern)
    m_strProperty = astrProperty
  End Sub

  Public Sub New(ByVal astrProperty As String, ByVal astrPattern As String)
    MyBase.New(astrPattern)
    m_strProperty = astrProperty
  End Sub

  Public Overrides ReadOnly Property IsEmpty() As Boolean
    Get
      Return m_strProperty = String.Empty OrElse MyBase.IsEmpty
    End Get
  End Property

  Public Overrides Function Execute(ByVal aObject As ICS.Libraries.ProcessModel.IProcessObject) As Boolean
    ' For "Name" the base class does the matching; other properties require aObject to be a
    ' CParameter so that GetPropertyString can be called.
    If m_strProperty = "Name" Then
      Return MyBase.Execute(aObject)
    End If
    Dim aParameter As CParameter = aObject
    Dim strValue As String = aParameter.GetPropertyString(m_strProperty)
    Return IsMatch(strValue)
  End Function

End Class


Public Class CParameterSelectState
  Inherits CParameterSelectCondition

  Public Shared ReadOnly All As New CParameterSelectState(ICS.Libraries.ProcessModel.CRegExPattern.All)

  Protected Sub New(ByVal aPattern As ICS.Libraries.ProcessModel.CRegExPattern)
    MyBase.New("State", aPattern)
  End Sub

  Public Sub New(ByVal astrStates As String)
    ' The state text goes through CRegExPattern.FormatClass before use; All is a single shared
    ' instance built on CRegExPattern.All.
    MyBase.New("State", ICS.Libraries.ProcessModel.CRegExPattern.FormatClass(astrStates))
  End Sub

End Class
