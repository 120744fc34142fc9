Imports MIDETRA.DTM.PrivateFunctions

''' <summary>
''' A function of the device database, as seen from outside the model (external controls,
''' remoting).
''' </summary>
Public Interface IFunctionDepend
    Function AttachArgs() As IFunctionArgumentEx()
    Sub DetachArgs(ByVal aFuncArgs() As IFunctionArgumentEx, ByVal astrClient As String)
    Function Execute(ByVal astrClient As String) As Object
    Function Update(ByVal apUpdate As CPrivateFunction.PrivFuncDelegate, ByVal aAction As CCallContext.eAction, ByVal astrClient As String) As Boolean
    Function GetFunctionInfo() As System.Collections.IDictionary
    ReadOnly Property Environment() As IAppEnvironment
    Sub RefreshEnvironmentFromAction(ByVal anGlobalAction As CCallContext.eAction)
End Interface
