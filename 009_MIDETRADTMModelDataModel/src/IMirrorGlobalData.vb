Imports LANTAVIA.Libraries.ProcessModel

''' <summary>
''' What every block, group and parameter of a mirror shares: the tolerances of the process
''' model, the call context, the environment, the parameter history and who is told of edited
''' values.
''' </summary>
Public Interface IMirrorGlobalData
    Inherits IProcessMirrorGlobalData
    ReadOnly Property CallContext() As CCallContext
    ReadOnly Property Environment() As CAppEnvironment
    ReadOnly Property ParamHistory() As IProcessHistory
    ReadOnly Property ParameterNotify() As IParameterNotify
End Interface
