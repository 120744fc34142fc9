Namespace Remoting

    Public Enum CommunicationInProgressStates
        None
        CommunicationInProgress
    End Enum

    Public Enum ConnectionStates
        None
        Connecting
        Validating
        ValidConnected
        InvalidConnected
        Disconnecting
        Disconnected
        Disturbed
        CommunicationSet
    End Enum

    ''' <summary>
    ''' Each value combines the sources with a Locked mark per source. The values are sequential,
    ''' not flags, so compare them with equality, never with And.
    ''' </summary>
    Public Enum DataSourceStates
        None
        Initial
        InitialLocked
        Dataset
        DatasetLocked
        Device
        DeviceLocked
        DatasetDevice
        DatasetLockedDevice
        DatasetDeviceLocked
        DatasetLockedDeviceLocked
    End Enum

End Namespace 'MIDETRA.DTM.GUI.Interface.Remoting
