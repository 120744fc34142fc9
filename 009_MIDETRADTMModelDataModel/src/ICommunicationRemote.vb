Imports MIDETRA.DTM.PrivateFunctions

''' <summary>
''' The communication of the data server as the presentation reaches it: the private-function
''' communication plus the end of the connection and the announcement of a batch of results.
''' </summary>
Public Interface ICommunicationRemote
    Inherits ICommunication
    Event OnDisconnect(ByVal bNotifyGUI As Boolean)
    ''' <summary>
    ''' Raised with the number of result events that follow.
    ''' </summary>
    Event CreateEventStream(ByVal nSize As Integer)
End Interface
