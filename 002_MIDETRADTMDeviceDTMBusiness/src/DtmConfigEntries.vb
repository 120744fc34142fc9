' Collects the names of known configuration settings together with their defaults. Each setting
' has a dotted string constant ending in _KEY, prefixed with its section (Trace, FDT, GUI or
' Model), and a typed constant ending in _DEF that holds its default value. Because these are
' Const, their values are compiled into every assembly that uses them, so changing one requires
' rebuilding those assemblies.
Imports MIDETRA.DTM.Global.Tracing

<System.Runtime.InteropServices.ComVisible(False)> _
Public Module DtmConfigEntries

    ' Definitions of known MIDETRA_DTM configuration keys.

#Region "Trace"

    Public Const TRACE_DESTINATION_KEY As String = "Trace.Destination"
    ''' <summary>
    ''' The destination and severity defaults are typed with the tracing library's enums, so
    ''' changing either one means choosing another member of CTraceService.TraceDestination or
    ''' ITracer.RTSeverity.
    ''' </summary>
    Public Const TRACE_DESTINATION_DEF As CTraceService.TraceDestination = CTraceService.TraceDestination.Windows

    Public Const TRACE_LEVEL_KEY As String = "Trace.Level"
    Public Const TRACE_LEVEL_DEF As ITracer.RTSeverity = ITracer.RTSeverity.Warning

    Public Const TRACE_LOGNAME_KEY As String = "Trace.LogName"
    Public Const TRACE_LOGNAME_DEF As String = "MIDETRA_DTM-Master"

    Public Const TRACE_ENSURED_LOGSIZE_IN_KB_KEY As String = "Trace.EnsuredLogSizeInKB"
    Public Const TRACE_ENSURED_LOGSIZE_IN_KB_DEF As Integer = 256

    Public Const TRACE_TRACE_DATAMODEL_ERRORS_KEY As String = "Trace.TraceDataModelErrors"
    Public Const TRACE_TRACE_DATAMODEL_ERRORS_DEF As Boolean = True

    Public Const TRACE_MAX_ARGUMENT_LENGTH_KEY As String = "Trace.MaxArgumentLength"
    Public Const TRACE_MAX_ARGUMENT_LENGTH_DEF As Integer = 750

#End Region

#Region "Fdt"

    Public Const FDT_ASYNC_SAVE_BEHAVIOR_KEY As String = "FDT.AsyncSaveBehavior"
    Public Const FDT_ASYNC_SAVE_BEHAVIOR_DEF As Boolean = False

    Public Const FDT_AUTO_SAVE_REQUEST_KEY As String = "FDT.AutoSaveRequest"
    ''' <summary>
    ''' This default comes from CDtmServer's AutoSaveRequestLevels enum, which ties this module to
    ''' that server type.
    ''' </summary>
    Public Const FDT_AUTO_SAVE_REQUEST_DEF As CDtmServer.AutoSaveRequestLevels = CDtmServer.AutoSaveRequestLevels.None

    Public Const FDT_COMMUNICATION_TIMEOUT_KEY As String = "FDT.CommunicationTimeout"
    Public Const FDT_COMMUNICATION_TIMEOUT_DEF As Integer = 60

    Public Const FDT_COMMUNICATION_PROCEED_ON_ERROR_KEY As String = "FDT.CommunicationProceedOnError"
    Public Const FDT_COMMUNICATION_PROCEED_ON_ERROR_DEF As Boolean = False

    Public Const FDT_TRANSIENT_AFTER_DATASET_STATE_CHANGE_KEY As String = "FDT.TransientAfterDataSetStateChange"
    Public Const FDT_TRANSIENT_AFTER_DATASET_STATE_CHANGE_DEF As Boolean = True

    ' If TRUE, FDT server will never send the interface modifier IfaceNull to the Device DTM.
    Public Const FDT_ACCEPT_DEVICE_NULL_COMMUNICATION_KEY As String = "FDT.AcceptDeviceNullCommunication"
    Public Const FDT_ACCEPT_DEVICE_NULL_COMMUNICATION_DEF As Boolean = False

    Public Const FDT_ACCEPT_COMM_REQUEST_WHILE_GOING_OFFLINE_KEY As String = "FDT.AcceptCommRequestWhileGoingOffline"
    Public Const FDT_ACCEPT_COMM_REQUEST_WHILE_GOING_OFFLINE_DEF As Boolean = True

#End Region

#Region "Gui"

    ''' <summary>
    ''' Every GUI and Model default is False, so each of those switches is off by default.
    ''' </summary>
    Public Const GUI_ASYNC_BEHAVIOR_KEY As String = "GUI.AsyncBehavior"
    Public Const GUI_ASYNC_BEHAVIOR_DEF As Boolean = False

    Public Const GUI_SHOW_INVISIBLE_PARAMETER_KEY As String = "GUI.ShowInvisibleParameter"
    Public Const GUI_SHOW_INVISIBLE_PARAMETER_DEF As Boolean = False

    Public Const GUI_PRIVATE_MESSAGEBOX_KEY As String = "GUI.PrivateMessageBox"
    Public Const GUI_PRIVATE_MESSAGEBOX_DEF As Boolean = False

#End Region

#Region "Model"

    Public Const MODEL_SUPPRESS_VALIDATION_KEY As String = "Model.SuppressValidation"
    Public Const MODEL_SUPPRESS_VALIDATION_DEF As Boolean = False

#End Region

End Module
