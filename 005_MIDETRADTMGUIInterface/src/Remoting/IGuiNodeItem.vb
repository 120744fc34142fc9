' An entry of a navigation node, either a parameter or a separator, with a property for each kind
' and permission checks per user level.
Namespace Remoting

    Public Interface IGUINodeItem

        ReadOnly Property Name() As String
        ReadOnly Property IsParameter() As Boolean
        ReadOnly Property IsSeparator() As Boolean
        ReadOnly Property GetParameter() As IGUIParameter
        ReadOnly Property GetSeparator() As IGUISeparator

        Function IsVisible(ByVal anUserLevel As Integer) As Boolean
        Function IsLocked(ByVal anUserLevel As Integer) As Boolean
        Function IsExecutable(ByVal anUserLevel As Integer) As Boolean
        Function IsEditable(ByVal anUserLevel As Integer) As Boolean
        Function IsReadable(ByVal anUserLevel As Integer) As Boolean

    End Interface 'IGUINodeItem

End Namespace
