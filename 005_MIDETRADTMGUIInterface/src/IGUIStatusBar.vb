''' <summary>
''' Exposes status bar panels by index as the default property, typed as Object.
''' </summary>
Public Interface IGUIStatusBar

    Default ReadOnly Property Panel(ByVal aIndex As Integer) As Object

End Interface
