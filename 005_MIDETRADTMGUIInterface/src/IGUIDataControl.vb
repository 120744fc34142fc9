Imports System.Windows.Forms

''' <summary>
''' The members are numbered from 0 in declaration order.
''' </summary>
Public Enum UpdateDataAction

    DataModel

    ''' <summary>
    ''' Only apply data to data model, no transfering
    ''' </summary>
    Apply

    SetCommunication

    ''' <summary>
    ''' Check the data again, for example after a communication timeout.
    ''' </summary>
    RevalidateData

    ' The names that the GUI controls and the external controls write, each with the value of
    ' its meaning: load the data model's data into the control, apply the control's data to the
    ' data model, tell the control that the communication changed.
    [Update] = DataModel
    ValueUpdate = DataModel
    updateLoadData = DataModel
    SetData = Apply
    updateOfflineData = Apply
    CommunicationReady = SetCommunication
    UpdateLocks = SetCommunication
    updateOnlineData = SetCommunication

End Enum

''' <summary>
''' GuiDataControl behavior interface
''' </summary>
Public Interface IGUIDataControl

    ReadOnly Property IsExternal() As Boolean
    ReadOnly Property FormControl() As Control

    ''' <summary>
    ''' The language is passed as a string here, while IGUIMirror uses integer language ids.
    ''' </summary>
    Sub SetLanguage(ByVal astrLanguage As String)
    Function Close() As Boolean

    Function UpdateData(ByVal aUpdateAction As UpdateDataAction) As Boolean
End Interface
