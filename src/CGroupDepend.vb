''' <summary>
''' Wraps a CGroup as a dependency that can serve as a private function argument. Each FuncArgument
''' read builds a new CGroupArgument over the group, SetEnabled forwards to the group, and cloning
''' swaps in the provider's clone of the group. Name prefixes the group name with [GROUP].
''' </summary>
Public Class CGroupDepend
	Inherits CDependFuncArg
	Implements IViewProperty
	' Member variables
	Protected m_Group As CGroup

	' Construction
	Public Sub New(ByVal aGroup As CGroup)
		m_Group = aGroup
	End Sub

	Protected Sub New(ByVal aDepend As CGroupDepend, ByVal aProvider As ICS.Libraries.Core.ICloneProvider)
		m_Group = CType(ICS.Libraries.Core.CCloneProxy.SelfCloneOf(aProvider, aDepend.m_Group), CGroup)
	End Sub

	' Structure change
	Public Overrides ReadOnly Property Name() As String
		Get
			Return String.Format("[GROUP]{0}", m_Group.Name)
		End Get
	End Property

	' Access
	Public Overrides Function SelfClone(ByVal aProvider As ICS.Libraries.Core.ICloneProvider) As ICS.Libraries.Core.ICloneSource
		Return New CGroupDepend(Me, aProvider)
	End Function

	Public Overrides ReadOnly Property FuncArgument() As PrivateFunctions.IFunctionArgumentEx
		Get
			Return New CGroupArgument(m_Group)
		End Get
	End Property

	Public Overridable Sub SetEnabled(ByVal astrProperty As String, ByVal abValue As Boolean) Implements IViewProperty.SetEnabled
		m_Group.SetEnabled(astrProperty, abValue)
	End Sub

End Class
