Option Explicit On
Option Strict On

Imports System.Windows.Forms

''' <summary>
''' The DTM's device communication as a private function uses it: asynchronous reads and
''' writes of communication items, answered through the three events.
''' </summary>
Public Interface ICommunication

    Event ErrorAsyncEvent As CommunicationResultEventHandler
    Event ReadAsyncEvent As ReadResultEventHandler
    Event WriteAsyncEvent As CommunicationResultEventHandler

    Sub abortAllAsync()
    ''' <summary>
    ''' The control on whose thread the events are raised.
    ''' </summary>
    Property invokeControl() As Control
    Function openConnection(ByVal anValidate As TValidateType) As Boolean
    Sub closeConnection()

    Sub readAsync(ByVal a_strItem As String)
    Sub readAsync(ByVal a_strRequestParameters() As String, ByVal a_strRequestParameterValues() As String, ByVal a_strItem As String)
    Sub readAsyncGroup(ByVal a_strItems() As String)
    Sub readAsyncGroup(ByVal a_strRequestParameters() As String, ByVal a_strRequestParameterValues() As String, ByVal a_strItems() As String)
    Sub writeAsync(ByVal a_strItem As String, ByVal a_strValue As String)
    Sub writeAsyncGroup(ByVal a_strItems() As String, ByVal a_strValues() As String)
    Sub readCompleteDeviceAsync(ByVal a_ProgressDelegate As ProgressDelegate)
    Sub writeCompleteDeviceAsync(ByVal a_ProgressDelegate As ProgressDelegate)

End Interface

''' <summary>
''' The answer for one communication item.
''' </summary>
Public Interface ICommunicationItemEventArgs

    ReadOnly Property Item() As String
    ReadOnly Property ResponseCode() As Int32()
    ReadOnly Property ResponseCodeClass() As TResponseCodeClass
    ReadOnly Property ResponseCodeText() As String
    ''' <summary>
    ''' 0 (CommunicationStatus.NoError) or the transport's error code.
    ''' </summary>
    ReadOnly Property CommunicationStatus() As Int32
    ReadOnly Property DeviceStatus() As Int32

End Interface

''' <summary>
''' The answer for one item that was read: the value in its three forms.
''' </summary>
Public Interface IReadItemEventArgs
    Inherits ICommunicationItemEventArgs

    ReadOnly Property Value() As String
    ReadOnly Property DoubleValue() As Double
    ReadOnly Property IntValue() As Integer

End Interface
