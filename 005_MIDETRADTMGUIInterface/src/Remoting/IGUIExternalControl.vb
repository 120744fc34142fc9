Namespace Remoting

    ''' <summary>
    ''' A control that a navigation node or a parameter offers in place of the parameter view.
    ''' The GUI only passes it on to IGUINotification.CreateExternalControl, which turns it into
    ''' an IGUIDataControl; the data server's own interface that extends this one says what it
    ''' holds.
    ''' </summary>
    Public Interface IGUIExternalControl
    End Interface

End Namespace
