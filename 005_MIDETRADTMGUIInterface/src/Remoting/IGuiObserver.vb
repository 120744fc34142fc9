Namespace Remoting

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Represents a System as a client of EventGeneration and the DataModel.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    ''' 
    Public Interface IGUIObserver

        ''' <summary>
        ''' ccComplete (3) is ccDataModel (1) plus ccCommunication (2) by value, but the enum has no
        ''' Flags attribute.
        ''' </summary>
        Enum eControlingContext
            ccUnknown = 0
            ccDataModel = 1
            ccCommunication = 2
            ccComplete = 3
            ''' <summary>
            ''' A control property: global updates only, no GUI events.
            ''' </summary>
            CtxControlProperty = 4
        End Enum 'eControlingContext 

        ''' <summary>
        ''' The values are numbered implicitly from 0, so inserting a member renumbers every later
        ''' one. This matters wherever the values are stored or sent as integers.
        ''' </summary>
        Enum GuiManEventType

            GuiInit

            GuiEnable
            GuiDisable

            GuiLock
            GuiUnlock

            GuiUnlockUserDialog
            GuiUnlockUserDialogRespLock

            GuiAppropriateGuiLabelChanged

            GuiUpdateAll
            GuiCloseAll
            GuiValidateData
            GuiExit
            GuiCyclicRefresh
            GuiUpdateStates

            DataModelCreated

            DoWriteParameter 'InterChange

            FdtUploadEnded
            FdtDownloadEnded

            DoneReadNodeParameter
            DoneWriteNodeParameter
            DoneWriteParameter

            SetCommunicationInProgressState  '-> Progressbar
            SetCommunication  'InterChange

            SetConnectionState
            SetDataSourceState
            SetInstanceDataSet
            SetDeviceDiagnosisState
            SetUserLevel
            SetProcessProgress
            SetLanguage

            ActionUpdateGUI
            DataModelUpdate

            ' The names that the data server writes, each with the value of its meaning.
            ShowGui = GuiUpdateAll
            CommunicationStateChanged = SetCommunicationInProgressState
            TransactionStateChanged = SetProcessProgress
            ParameterStateChanged = SetDataSourceState
            DataSetLoadedStateChanged = SetDataSourceState
            DataArrived = DataModelUpdate
        End Enum 'GuiManEventType 

        ''' <summary>
        ''' aEventParameter is untyped, so its content depends on the event type.
        ''' </summary>
        Function GUIEvent(ByVal aEvent As GuiManEventType, Optional ByVal aEventParameter As Object = Nothing) As Boolean
        ReadOnly Property InvokeId() As String
        Function Release() As Integer

    End Interface 'IGUIObserver 

End Namespace
