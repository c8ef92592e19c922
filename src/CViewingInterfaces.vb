' Declares view-side contracts keyed by property name strings, plus an argument type that pairs a
' private function argument with its dependency table.
#Region "Imports"

Imports ICS.Libraries.ProcessModel

#End Region

Public Interface IViewProperty
    Sub SetEnabled(ByVal astrProperty As String, ByVal abValue As Boolean)
End Interface

Public Interface IViewPropertyDepend
    ReadOnly Property [Property]() As String
End Interface

Public Interface IViewPropertySource
    Function Resolve() As Integer
End Interface

Public Interface IPrivateFunctionArg
    Inherits IControlingDepend
    ReadOnly Property FuncArgument() As PrivateFunctions.IFunctionArgumentEx
    ReadOnly Property Dependences() As CProcessDependTable
End Interface
