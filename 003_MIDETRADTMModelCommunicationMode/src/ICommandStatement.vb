#Region "imports"

Imports LANTAVIA.Libraries.ProcessModel

#End Region

''' <summary>
''' What a private function asks to read or write: server keys with their values. A statement
''' may enumerate sub-statements (Count, Item), each pointing back to its Parent.
''' </summary>
Public Interface ICommandStatement

    ReadOnly Property ServerKeys() As String()
    ReadOnly Property Values() As CProcessValue()
    ReadOnly Property Parent() As ICommandStatement
    ReadOnly Property Count() As Integer
    Function Item(ByVal anIndex As Integer) As ICommandStatement
    ReadOnly Property IsExecutable() As Boolean

End Interface
