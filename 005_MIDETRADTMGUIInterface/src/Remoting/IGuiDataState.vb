' The data state of the instance data set and its source, plus locking; LockData and UnlockData
' take the same client function id.
Namespace Remoting

    Public Interface IGUIDataState

        ReadOnly Property InstanceDataSetState() As InstanceDataSetStates
        ReadOnly Property DataSourceState() As DataSourceStates
        ReadOnly Property IsForeignLocked() As Boolean

        Function LockData(ByVal aClientFunctionId As String) As Boolean
        Function UnlockData(ByVal aClientFunctionId As String) As Boolean

    End Interface 'IGUIDataState

End Namespace
