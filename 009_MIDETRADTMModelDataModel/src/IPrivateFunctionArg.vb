Imports LANTAVIA.Libraries.ProcessModel
Imports MIDETRA.DTM.PrivateFunctions

''' <summary>
''' A depend that can be passed to a private function: the argument it builds, its dependence
''' table and the parameters behind it.
''' </summary>
Public Interface IPrivateFunctionArg
    Inherits IControlingDepend
    ReadOnly Property FuncArgument() As IFunctionArgumentEx
    ReadOnly Property Dependences() As CProcessDependTable
End Interface
