Namespace DataServer

    ''' <summary>
    ''' The device side of a transaction server: connecting to the device and the begin and end of
    ''' each transaction, which the server counts and reports as progress.
    ''' </summary>
    Public Interface IDeviceProvider
        Function Connect(ByVal astrProtocol As String) As Boolean
        Function Disconnect() As Boolean
        Function OnDoTransaction(ByVal aProgress As CCommunicationProgress) As Boolean
        Function OnTransactionDone(ByVal aProgress As CCommunicationProgress) As Boolean
        Sub CancelPendingTransaction(ByVal aOrder As MIDETRA.DTM.Model.DataModel.COrder)
    End Interface

End Namespace
