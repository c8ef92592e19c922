''' <summary>
''' Group item dependency bound to a separator, found through the item's accessor by its key. It
''' counts as a valid function argument only when the lookup found a separator, and FuncArgument
''' pairs the item and the separator in a new CGroupSeparatorArgument.
''' </summary>
Public Class CGroupSeparatorDepend
	Inherits CGroupItemDepend
	' Member variables
	Private m_Separator As CSeparator = Nothing

	' Construction
	Public Sub New(ByVal aGroupItem As CGroupItem)
		MyBase.New(aGroupItem)
		Dim accessor As IGroupItemAccessor = aGroupItem.Accessor
		m_Separator = accessor.GetSeparator(aGroupItem.Key)
	End Sub

	Protected Sub New(ByVal aDepend As CGroupSeparatorDepend, ByVal aProvider As ICS.Libraries.Core.ICloneProvider)
		MyBase.New(aDepend, aProvider)
		' Unlike the parameter variant, the separator is looked up again in the cloned item's
		' accessor, so the clone gets whatever separator that accessor holds under the same key.
		Dim accessor As IGroupItemAccessor = m_GroupItem.Accessor
		m_Separator = accessor.GetSeparator(m_GroupItem.Key)
	End Sub

	' Structure change
	Public Overrides ReadOnly Property Name() As String
		Get
			Return String.Format("[GROUPSEPARAT]{0}", MyBase.Name & "\" & m_GroupItem.Key)
		End Get
	End Property

	' Access
	Public Overrides ReadOnly Property FuncArgument() As PrivateFunctions.IFunctionArgumentEx
		Get
			Return New CGroupSeparatorArgument(m_GroupItem, m_Separator)
		End Get
	End Property

	Public Overrides ReadOnly Property IsValidArgument() As Boolean
		Get
			Return m_Separator IsNot Nothing
		End Get
	End Property

	Public Overrides Function SelfClone(ByVal aProvider As ICS.Libraries.Core.ICloneProvider) As ICS.Libraries.Core.ICloneSource
		Return New CGroupSeparatorDepend(Me, aProvider)
	End Function

End Class
