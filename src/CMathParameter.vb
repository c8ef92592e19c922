' Exposes a process tag to the math parser as a variable named after the tag, whose value is read
' from the tag each time GetValue is called.
Imports ICS.Libraries.Core

Imports ICS.Libraries.MathParser

Imports ICS.Libraries.ProcessModel


' --------------------------------------------------------------------------- '
' --- Namespace ------------------------------------------------------------ '
' --------------------------------------------------------------------------- '
''' <summary>
''' The private math parser variable
''' </summary>
Friend Class CMathParameter
	Inherits CMathVariable

	' Member variables
	Private m_Parameter As CProcessTag = Nothing

	' Construction
	Public Sub New(ByVal aParameter As CProcessTag)
		MyBase.New(aParameter.Name)
		m_Parameter = aParameter
	End Sub


	' Implementation
	Public Overrides Function GetValue(ByVal index As Integer) As Object
		Dim retObj As Object = Nothing
		' The index is ignored, and when the tag's value cannot be extracted the variable yields
		' Nothing.
		If m_Parameter.Value.GetValue(retObj) Then
			Return retObj
		End If
		Return Nothing
	End Function

End Class
