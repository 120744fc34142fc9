''' <summary>
''' ComVisible(False) keeps this interface out of the COM type library even when the assembly is COM
''' visible.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Interface IGUIControl

    ReadOnly Property IsOnline() As Boolean
    ReadOnly Property FunctionCall() As String
    ''' <summary>
    ''' FunctionId is a String here, unlike the Integer on IGUIFunctionCall.
    ''' </summary>
    ReadOnly Property FunctionId() As String
    ReadOnly Property InvokeId() As String
    ''' <summary>
    ''' ParameterState is a flags enum, so combined values can be returned.
    ''' </summary>
    ReadOnly Property GetGUIDataSetState() As ParameterState

    ''' <summary>
    ''' Property tells an gui control that the GUI Manager
    ''' is requested to close this gui control.
    ''' </summary>
    ''' <remarks>
    ''' GUI Control must return with Close: True or false,
    ''' if "false" the gui maneger will close with a 
    ''' confirm message dialog put to the user.
    ''' </remarks>
    Property CloseRequestedByActionArea() As Boolean
End Interface
