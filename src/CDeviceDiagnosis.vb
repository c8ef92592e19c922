#Region "MIDETRA.DTM namespaces"
Imports MIDETRA.DTM.Model
Imports MIDETRA.DTM.PrivateFunctions
#End Region

''' -----------------------------------------------------------------------------
''' Project	 : DataModel
''' Class	 : DataModel.CDeviceDiagnosis
''' 
''' -----------------------------------------------------------------------------
''' <summary>
''' this class represents the execution of a function which starts the internal device diagnosis
''' </summary>
''' -----------------------------------------------------------------------------
Public Class CDeviceDiagnosis
    Inherits CGlobalFunction

    '------------------------------------------------------------------------------
    'Copy construction
    Public Sub New(ByVal aDiagnosis As CDeviceDiagnosis, ByVal aProvider As ICS.Libraries.Core.ICloneProvider)
        ' The dependency is cloned through aProvider. The return type and last result are copied
        ' from aDiagnosis.
        MyBase.New(aDiagnosis, aProvider)
    End Sub

    '------------------------------------------------------------------------------
    Public Sub New(ByVal aDepend As ICS.Libraries.ProcessModel.CProcessDepend)
        ' A device diagnosis function must return a String, where the base default would be
        ' Boolean.
        MyBase.New(aDepend, TypeCode.String)
    End Sub

End Class
