' Abstract IEventLog base whose protected constructor permits creation only through derived
' classes.
#Region "Imports"

Imports ICS.Libraries.EventLog
Imports ICS.Libraries.Core

#End Region

Public MustInherit Class CEventTracer
    Implements IEventLog

    Protected Sub New()
    End Sub

#Region "Support interfaces implementation"

#End Region

End Class
