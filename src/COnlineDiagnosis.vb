' Global function whose dependency runs through the base class expecting a Boolean result, with
' copying through a clone provider.
#Region "MIDETRA.DTM namespaces"
Imports MIDETRA.DTM.Model
Imports MIDETRA.DTM.PrivateFunctions
#End Region

Public Class COnlineDiagnosis
    Inherits CGlobalFunction

    Public Sub New(ByVal aDiagnosis As COnlineDiagnosis, ByVal aProvider As ICS.Libraries.Core.ICloneProvider)
        MyBase.New(aDiagnosis, aProvider)
    End Sub

    Public Sub New(ByVal aDepend As ICS.Libraries.ProcessModel.CProcessDepend)
        MyBase.New(aDepend)
    End Sub

End Class
