' The server side that a GUI reaches. It offers observer registration per controlling context, the
' mirror, language and dictionary texts, configuration tables, application and identification
' data, data and device state, the communicator, and save, terminate and close requests.
' StartSubServer returns another IGUIDataServer for a named function.
Imports System.Collections

Namespace Remoting

''' <summary>
''' The GUI Dataserver has the capabilities of the Dataserver for accesing
''' the datamodel and event management.
''' </summary>
Public Interface IGUIDataServer

    ReadOnly Property IsRemote() As Boolean
    Function StartSubServer(ByVal astrFunction As String) As IGUIDataServer

    ''' <summary>
    ''' Deregistration takes the same context and observer pair as registration. RegisteredGuiCount
    ''' reports how many observers are registered.
    ''' </summary>
    Function RegisterGuiObserver(ByVal anContext As IGUIObserver.eControlingContext, ByVal aGuiObserver As IGUIObserver) As Boolean
    Function DeregisterGuiObserver(ByVal anContext As IGUIObserver.eControlingContext, ByVal aGuiObserver As IGUIObserver) As Boolean
    ReadOnly Property RegisteredGuiCount() As Integer

    ReadOnly Property Mirror() As IGUIMirror

    Function GetLanguageText(ByVal astrKey As String) As String
    Function GetDictionaryTexts(ByVal astrDictionary As String, ByVal astrKeys() As String) As String()

    ''' <summary>
    ''' The table name is a string; the TableNames enum supplies these names through [Enum].GetName.
    ''' </summary>
    Function GetTableEntries(ByVal astrTableName As String) As Hashtable
    Function GetMainTableEntries() As Hashtable
    Function GetHelpMenuEntries() As Hashtable

    ReadOnly Property ApplicationData() As IGUIApplicationArea
    ReadOnly Property IdentificationData() As IGUIIdentificationData

    Function IsDeviceDataSource() As Boolean
    ReadOnly Property DataState() As IGUIDataState
    ReadOnly Property DeviceState() As Integer

    Function GetFunctionCall(ByVal astrFunctionCall As String) As IGUIFunctionCall
    ReadOnly Property Communicator() As IGUICommunicator

    Function SetDataSetModified(ByVal astrFuncId As String) As Boolean
    Function OnTerminateGUI(ByVal abIsDeviceDataSource As Boolean, ByVal astrInvokeId As String) As Boolean
    Function DoSaveRequest() As Boolean
    Function CloseActiveXControlRequest(ByVal astrInvokeId As String) As Boolean

End Interface

End Namespace
