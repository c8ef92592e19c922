Imports MIDETRA.DTM.Model.PrivateFunctions

Partial Public MustInherit Class CExternalControl

    ''' <summary>
    ''' Refreshes the control's data for aAction: the function depend attaches its arguments with
    ''' the environment set for aAction, the control shows them again (IExternGUIControl.UpdateData)
    ''' and what it changed on them is written back and notified when they are detached. The GUI id
    ''' the control was created with is the client.
    ''' </summary>
    Protected Overridable Sub UpdateData(ByVal aAction As CCallContext.eAction)
        If m_Control Is Nothing Then Return
        m_FunctionDepend.Update(AddressOf m_Control.UpdateData, aAction, m_GuiId)
    End Sub

End Class
