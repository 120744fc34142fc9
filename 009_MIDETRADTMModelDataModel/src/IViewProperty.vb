''' <summary>
''' A depend whose target takes view properties (VISIBLE, LOCKED, READ, WRITE ...).
''' </summary>
Public Interface IViewProperty
    Sub SetEnabled(ByVal astrProperty As String, ByVal abValue As Boolean)
End Interface

''' <summary>
''' A depend that stands for the given view property.
''' </summary>
Public Interface IViewPropertyDepend
    ReadOnly Property [Property]() As String
End Interface

''' <summary>
''' A depend that controls parameters: the parameters it reads.
''' </summary>
Public Interface IControlingDepend
    ReadOnly Property Parameters() As CParameter()
End Interface
