Namespace Remoting

    Public Enum CommunicationInProgressStates
        None
        CommunicationInProgress

        ' The names that the GUI controls and the data server write, each with the value of its
        ' meaning.
        InProgress = CommunicationInProgress
        DataExchange_InProgress = CommunicationInProgress
        CommInProgressIncrement = CommunicationInProgress
        NONE_InProgress = None
        CommInProgressReset = None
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

        ' The names that the GUI controls and the data server write, each with the value of its
        ' meaning.
        Undefined = None
        inConnectMask = Validating
        Connected = ValidConnected
        Online = ValidConnected
        InCommunicationMask = InvalidConnected
        Offline = Disconnected
        DisconnectedMask = Disturbed
        Kommunikation_Disturbed = Disturbed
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

        ''' <summary>
        ''' Access to the data source, which locks the GUI while it lasts.
        ''' </summary>
        Read
        ReadWrite
        Upload
        UploadDownload

        ' The names that the GUI controls and the data server write, each with the value of its
        ' meaning. The device file is the DTM's own initial data, the DTM library file the
        ' instance data set.
        InitialLockedByBatch = InitialLocked
        DatasetLockedByBatch = DatasetLocked
        DeviceLockedByBatch = DeviceLocked
        DatasetDeviceLockedByBatch = DatasetDeviceLocked
        DatasetLockedDeviceLockedByBatch = DatasetLockedDeviceLocked
        DeviceFile = Initial
        DeviceFile_Locked = InitialLocked
        DtmLibraryFile = Dataset
        DtmLibraryFile_Locked = DatasetLocked
        DeviceFile_LoadedByUser = DatasetDevice
        DeviceFile_LoadedByUser_Locked = DatasetLockedDeviceLocked
        DataSourceDevice = Device
        ParameterLoadedFromDevice = Device
        DataSetLoadedFromDevice = DatasetDevice
        DataSourceApplication = Dataset
        DataSetLoadedFromApplication = Dataset
        ParameterLoadedFromApplication = Dataset
    End Enum

End Namespace 'MIDETRA.DTM.GUI.Interface.Remoting
