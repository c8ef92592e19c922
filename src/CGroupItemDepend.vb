''' <summary>
''' Base dependency for one group item. It clones the item through the provider and toggles a
''' property by casting the item's accessor to CGroup and addressing the item by its key, so the
''' cast throws for any other accessor type.
''' </summary>
Public Class CGroupItemDepend
	Inherits CDependFuncArg
	Implements IViewProperty
	' Member variables
	Protected m_GroupItem As CGroupItem

	' Construction
	Public Sub New(ByVal aGroupItem As CGroupItem)
		m_GroupItem = aGroupItem
	End Sub

	Protected Sub New(ByVal aDepend As CGroupItemDepend, ByVal aProvider As ICS.Libraries.Core.ICloneProvider)
		m_GroupItem = aDepend.m_GroupItem.Clone(aProvider)
	End Sub

	' Access
	Public Overrides Function SelfClone(ByVal aProvider As ICS.Libraries.Core.ICloneProvider) As ICS.Libraries.Core.ICloneSource
		Return New CGroupItemDepend(Me, aProvider)
	End Function

	Public Sub SetEnabled(ByVal astrProperty As String, ByVal abValue As Boolean) Implements IViewProperty.SetEnabled
		DirectCast(m_GroupItem.Accessor, CGroup).SetEnabled(m_GroupItem.Key, astrProperty, abValue)
	End Sub

End Class
