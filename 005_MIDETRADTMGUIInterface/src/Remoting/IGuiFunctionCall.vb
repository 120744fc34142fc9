' A function call's numeric id and its online flag.
Namespace Remoting

    Public Interface IGUIFunctionCall

        ReadOnly Property FunctionId() As Integer
        ReadOnly Property IsOnline() As Boolean

    End Interface 'IGUIFunctionCall

End Namespace
