Namespace Remoting


    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Represents the common DTM Communicator(FDT or Standart).
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    ''' 
    Public Interface IGUICommunicator

        ''' <summary>
        ''' Tells FDT communication apart from the standard communicator.
        ''' </summary>
        ReadOnly Property IsFdtCommunication() As Boolean

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Current connection state of the communication.
        ''' </summary>
        ''' -----------------------------------------------------------------------------
        ''' 
        ReadOnly Property CommState() As ConnectionStates

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Current CommState in Progess
        ''' </summary>
        ''' -----------------------------------------------------------------------------
        ''' 
        ReadOnly Property CommunicationInProgressState() As CommunicationInProgressStates

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' True if an external instance are trying to commumicate disturbing the own 
        ''' communication. Returns true only one time and resets false.
        ''' </summary>
        ''' <remarks>
        ''' After this state the dataset state of parameters are invalid. Disturbed state
        ''' needs to report every GUI Observer. After last Observer received the state
        ''' useas as disturbed state, the disturbed state has to reset from GUI Manager.
        ''' </remarks>
        ''' -----------------------------------------------------------------------------
        ''' 
        ReadOnly Property Disturbed() As Boolean
        ''' <summary>
        ''' The GUI Manager resets Disturbed through this method once the last GUI observer has seen
        ''' the disturbed state. Until then, dataset states of parameters are to be treated as
        ''' invalid.
        ''' </summary>
        Sub SetDisturbed(ByVal abValue As Boolean)

        Function OpenConnection() As Boolean
        Sub CloseConnection()

    End Interface 'IGUICommunicator 

End Namespace
