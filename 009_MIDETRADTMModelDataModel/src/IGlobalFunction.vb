''' <summary>
''' A function of the device database that runs for the whole model (global validation ...).
''' </summary>
Public Interface IGlobalFunction
    Function Execute() As Boolean
End Interface
