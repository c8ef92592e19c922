' Callbacks that receive a client name, a CParameter and a CProcessValue, and answer with a
' Boolean.
#Region "Imports"

Imports ICS.Libraries.ProcessModel

#End Region

''' Interface for notification about parametr change 
Public Interface IParameterNotify
    ''' <summary>
    ''' Only SetValue takes the forced flag.
    ''' </summary>
    Function SetValue(ByVal astrClient As String, ByVal aParameter As CParameter, ByVal aValue As CProcessValue, ByVal abForced As Boolean) As Boolean
    Function EditValue(ByVal astrClient As String, ByVal aParameter As CParameter, ByVal aValue As CProcessValue) As Boolean
End Interface
