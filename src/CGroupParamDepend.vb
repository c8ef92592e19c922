''' <summary>
''' Group item dependency bound to a parameter. The constructor looks the parameter up through the
''' item's accessor by key, while the clone constructor takes the provider's clone of the source's
''' parameter instead of looking it up again. The item is a valid function argument only when a
''' parameter was found, and FuncArgument pairs the item and the parameter in a new
''' CGroupParamArgument.
''' </summary>
Public Class CGroupParamDepend
	Inherits CGroupItemDepend
	' Member variables
	Private m_Parameter As CParameter = Nothing

	' Construction
	Public Sub New(ByVal aGroupItem As CGroupItem)
		MyBase.New(aGroupItem)
		Dim accessor As IGroupItemAccessor = aGroupItem.Accessor
		m_Parameter = accessor.GetParameter(aGroupItem.Key)
	End Sub

	Protected Sub New(ByVal aDepend As CGroupParamDepend, ByVal aProvider As ICS.Libraries.Core.ICloneProvider)
		MyBase.New(aDepend, aProvider)
		' The provider's clone of the source's parameter (the cloned accessor may not hold it yet).
		m_Parameter = CType(ICS.Libraries.Core.CCloneProxy.SelfCloneOf(aProvider, aDepend.m_Parameter), CParameter)
	End Sub

	' Structure change
	Public Overrides ReadOnly Property Name() As String
		Get
			Return String.Format("[GROUPPARAM]{0}", MyBase.Name & "\" & m_GroupItem.Key)
		End Get
	End Property

	' Access
	Public Overrides ReadOnly Property FuncArgument() As PrivateFunctions.IFunctionArgumentEx
		Get
			Return New CGroupParamArgument(m_GroupItem, m_Parameter)
		End Get
	End Property

	Public Overrides ReadOnly Property IsValidArgument() As Boolean
		Get
			Return m_Parameter IsNot Nothing
		End Get
	End Property

	Public Overrides Function SelfClone(ByVal aProvider As ICS.Libraries.Core.ICloneProvider) As ICS.Libraries.Core.ICloneSource
		Return New CGroupParamDepend(Me, aProvider)
	End Function

End Class
