Imports System.Runtime.InteropServices
Imports Jigfdt.Fdt100
Imports MIDETRA.DTM.FDT.Channels
Imports MIDETRA.DTM.Global.Tracing

''' <summary>
''' The FDT-facing DTM object: it implements the DTM interfaces the frame calls and hands each
''' call to the runtime objects of its context (device information, functions, parameters,
''' online transfer, diagnosis, single data access, channels, data state, communicator). Every
''' call runs with the call queue locked, so calls queued meanwhile run after it. Derived classes
''' supply the device's data model and functions and override the Protected IDtm_ members.
''' </summary>
<ComVisible(True)> _
<ClassInterface(ClassInterfaceType.None)> _
Public Class CRTDtmInterface
    Inherits CRTInterfaceWrapper
    Implements IDtm, IDtmParameter, IDtmOnlineParameter, IDtmDocumentation, IDtmChannel, _
               IDtmDiagnosis, IDtmOnlineDiagnosis, IDtmSingleDeviceDataAccess, IDtmSingleInstanceDataAccess, _
               IFdtCommunicationEvents, IDtmEvents, IDtmInformation2, IPersistPropertyBag

#Region "Sub types"

    ''' <summary>
    ''' Events inside the DTM (DtmEvent). LanguageChanged is RTLCIDChanged.
    ''' </summary>
    <ComVisible(False)> _
    Public Enum RTDtmEventType
        ''' <summary>The FDT state changed; the parameter is the new state.</summary>
        RTCoreEvent
        ''' <summary>
        ''' Raised by IDtm_SetLanguage with the new language id as its parameter. LanguageChanged is
        ''' only a second name for the same value, so the members after it keep counting on:
        ''' FDTEventRequestAfterLoad is 2.
        ''' </summary>
        RTLCIDChanged
        LanguageChanged = RTLCIDChanged
        ''' <summary>
        ''' Raised by IDtm_InitNew and IDtm_Load after the state is already dfsConfigured, so
        ''' handlers see the configured state and the created data model.
        ''' </summary>
        FDTEventRequestAfterLoad
        FDTEventRequestBeforeSave
        ''' <summary>
        ''' Raised by IDtm_SetCommunication, IDtm_ReleaseCommunication and OnCommStateChanged. Its
        ''' parameter is the communicator's connection state.
        ''' </summary>
        CommunicationStateChanged
        FdtDownloadStarted
        FdtDownloadEnded
        FdtUploadStarted
        FdtUploadEnded
        FdtLock
        FdtUnlock
        GuiAppropriateGuiLabelChanged
        GuiUpdateAll
        GuiValidateData
        ReversableParamUpdateStart
        ReversableParamUpdateEnd
    End Enum

    ''' <summary>
    ''' The FDT state of the DTM, in the order it goes through them. Configured (after InitNew or
    ''' load) is also ApplicationLoaded, DeviceConfigurationMode; offline with a channel is
    ''' dfsCommunicationSet (DeviceOffline); dfsOnline is DeviceOnline (DeviceOnlineMode).
    ''' </summary>
    <ComVisible(False)> _
    Public Enum RTDtmFdtState
        ''' <summary>
        ''' The numbers are relied on. OnCommStateChanged, IDtm_SetCommunication and
        ''' IDtm_ReleaseCommunication compare ranges. States 3 to 6 mean a communication is set, and
        ''' 7 or more means the DTM is being released. Reordering these members would change those
        ''' checks.
        ''' </summary>
        dfsCreated = 0
        dfsEnvironmentSet = 1
        dfsConfigured = 2
        Configured = dfsConfigured
        ApplicationLoaded = dfsConfigured
        DeviceConfigurationMode = dfsConfigured
        dfsCommunicationSet = 3
        DeviceOffline = dfsCommunicationSet
        dfsGoingOnline = 4
        DeviceOfflineToOnline = dfsGoingOnline
        dfsOnline = 5
        DeviceOnline = dfsOnline
        DeviceOnlineMode = dfsOnline
        dfsGoingOffline = 6
        DeviceOnlineToOffline = dfsGoingOffline
        dfsAborting = 7
        Aborting = dfsAborting
        dfsTerminated = 8
        Terminated = dfsTerminated
    End Enum

    ''' <summary>Operations ProhibitKeyOperation may veto.</summary>
    <ComVisible(False)> _
    Public Enum RTKeyOperation
        RTConfigure
        RTDownload
        RTOnline
        RTInclude
        RTCommission
        LoadData
        SaveData
    End Enum

#End Region

    ''' <summary>
    ''' The id of the runtime's own data set format. It is used by both the format and the list of
    ''' supported formats, so the two always agree.
    ''' </summary>
    Private Const GENERIC_DATASET_ID As String = "{7A0F5BB4-3E61-4D0C-9F3B-2B51F6D7D0C1}"
    ''' <summary>Name under which the instance's data set lies in the frame's property bag.</summary>
    Private Const DATASET_PROPERTY_NAME As String = "DTMSpecificStorage"

    ''' <summary>
    ''' A single instance shared by every DTM of the process. It is built once with the id and a
    ''' display name.
    ''' </summary>
    Private Shared ReadOnly m_GenericDataSetFormat As New CRTDtmInit.RTDataSetFormat(GENERIC_DATASET_ID, "Runtime data set")
    ''' <summary>
    ''' The supported list has exactly one entry. It has the same id and name as the generic format,
    ''' plus the third argument "full".
    ''' </summary>
    Private Shared ReadOnly m_SupportedGenericDataSetFormats As CRTDtmInit.RTDataSetFormat() = _
        New CRTDtmInit.RTDataSetFormat() {New CRTDtmInit.RTDataSetFormat(GENERIC_DATASET_ID, "Runtime data set", "full")}

    ''' <summary>
    ''' Starts at dfsCreated. It is written only through SetFdtState, so every change goes through
    ''' the event logic there.
    ''' </summary>
    Private m_FdtState As RTDtmFdtState = RTDtmFdtState.dfsCreated
    ''' <summary>
    ''' Locked and unlocked around each frame call by EnterCall and LeaveCall.
    ''' </summary>
    Private ReadOnly m_InQueue As CRTCallQueue
    Private ReadOnly m_Diagnosis As CRTDiagnosis
    Private ReadOnly m_SingleData As CRTDtmSingleData

    ''' <summary>
    ''' Registers itself as the context's DtmInterface before its helpers are built. Objects that
    ''' reach the DTM through the context can then find this instance.
    ''' </summary>
    Public Sub New(ByVal aRTContext As CRTContext)
        MyBase.New(aRTContext)
        aRTContext.DtmInterface = Me
        ' Constructed with False. The diagnosis and single data helpers below share the same
        ' context.
        m_InQueue = New CRTCallQueue(False)
        m_Diagnosis = New CRTDiagnosis(aRTContext)
        m_SingleData = New CRTDtmSingleData(aRTContext)
    End Sub

#Region "Runtime members"

    ''' <summary>The data set format the runtime writes (shared by all DTMs of the runtime).</summary>
    Public Shared ReadOnly Property GenericDataSetFormat() As CRTDtmInit.RTDataSetFormat
        Get
            ' Returns the shared object itself, not a copy.
            Return m_GenericDataSetFormat
        End Get
    End Property

    Public Shared ReadOnly Property SupportedGenericDataSetFormats() As CRTDtmInit.RTDataSetFormat()
        Get
            ' Returns the shared array itself. Its elements are the same objects for every caller.
            Return m_SupportedGenericDataSetFormats
        End Get
    End Property

    ''' <summary>The FDT version the DTM implements.</summary>
    Public Overridable ReadOnly Property DtmFdtVersion() As CRTFdtVersionInfo.FdtVersion
        Get
            ' Derived classes override this to report another version. The default reports 1.2.1.
            Return CRTFdtVersionInfo.FdtVersion121
        End Get
    End Property

    ''' <summary>
    ''' Read-only from outside. Derived classes change it through SetFdtState.
    ''' </summary>
    Public ReadOnly Property FdtState() As RTDtmFdtState
        Get
            Return m_FdtState
        End Get
    End Property

    ''' <summary>Sets the FDT state and raises RTCoreEvent for a change.</summary>
    Protected Sub SetFdtState(ByVal aState As RTDtmFdtState)
        ' Setting the current state again does nothing, so RTCoreEvent fires only for real
        ' changes.
        If m_FdtState = aState Then Return
        m_FdtState = aState
        ' The field is set before the event, so a handler that reads FdtState already gets the new
        ' state.
        DtmEvent(RTDtmEventType.RTCoreEvent, aState)
    End Sub

    ''' <summary>
    ''' Exposed so other runtime objects can queue calls that run once the current frame call
    ''' unlocks the queue.
    ''' </summary>
    Public ReadOnly Property InQueue() As CRTCallQueue
        Get
            Return m_InQueue
        End Get
    End Property

    ''' <summary>Events inside the DTM; derived classes react to them.</summary>
    Public Overridable Sub DtmEvent(ByVal aEvent As RTDtmEventType, Optional ByVal aEventParameter As Object = Nothing)
        ' The base version only writes a Debug trace line with the event and its parameter.
        Tracer.ReportMessage(String.Format("DtmEvent {0} ({1})", aEvent, aEventParameter), ITracer.RTSeverity.Debug)
    End Sub

    ''' <summary>True vetoes the operation; by default nothing is vetoed.</summary>
    Public Overridable Function ProhibitKeyOperation(ByVal aOperationKey As RTKeyOperation) As Boolean
        ' Of the calls shown here, only Download asks this, with RTDownload. A derived class
        ' returns True to make the download answer False without starting a transfer.
        Return False
    End Function

    ''' <summary>
    ''' The communicator's connection changed: the online states follow it.
    ''' </summary>
    Friend Sub OnCommStateChanged(ByVal aState As CRTCommunicator.RTCommunicatorCommState)
        ' Only acts while a communication is set and the DTM is not being released, that is in
        ' states 3 to 6. For example, a Connected report in dfsConfigured (2) is ignored. In
        ' dfsCommunicationSet (3) it moves the DTM to dfsOnline (5).
        If m_FdtState < RTDtmFdtState.dfsCommunicationSet OrElse m_FdtState >= RTDtmFdtState.dfsAborting Then Return
        Dim NewState As RTDtmFdtState
        Select Case aState
            Case CRTCommunicator.RTCommunicatorCommState.Connecting
                NewState = RTDtmFdtState.dfsGoingOnline
            Case CRTCommunicator.RTCommunicatorCommState.Connected
                NewState = RTDtmFdtState.dfsOnline
            Case CRTCommunicator.RTCommunicatorCommState.Disconnecting
                NewState = RTDtmFdtState.dfsGoingOffline
            ' Any communicator state other than the three named above puts the DTM back to offline
            ' with a channel.
            Case Else
                NewState = RTDtmFdtState.dfsCommunicationSet
        End Select
        ' On a real change, RTCoreEvent fires first (from SetFdtState), then
        ' CommunicationStateChanged. A repeated report raises neither.
        If NewState <> m_FdtState Then
            SetFdtState(NewState)
            DtmEvent(RTDtmEventType.CommunicationStateChanged, aState)
        End If
    End Sub

    ''' <summary>
    ''' Traces the entry with the arguments before taking the lock. The result is always True, and
    ''' every caller ignores it.
    ''' </summary>
    Private Function EnterCall(ByVal aMethod As System.Reflection.MethodBase, ByVal ParamArray aArgs() As Object) As Boolean
        Tracer.EnterMethod(aMethod, aArgs)
        m_InQueue.LockQueue()
        Return True
    End Function

    ''' <summary>
    ''' Undoes EnterCall in reverse order. The Finally makes sure the leave trace is written even
    ''' when unlocking throws.
    ''' </summary>
    Private Sub LeaveCall(ByVal aResult As Object)
        Try
            m_InQueue.UnlockQueue()
        Finally
            Tracer.LeaveMethod(aResult)
        End Try
    End Sub

    ''' <summary>
    ''' One call of the frame: traced with its arguments and run with the call queue locked. An
    ''' exception is reported and the call answers aFailed.
    ''' </summary>
    Private Function FdtCall(Of T)(ByVal aMethod As System.Reflection.MethodBase, ByVal aFailed As T, ByVal aCall As Func(Of T), ByVal ParamArray aArgs() As Object) As T
        ' Starts from aFailed, so if aCall throws, Result keeps the failure value. LeaveCall then
        ' traces that value, and it is what the frame gets.
        Dim Result As T = aFailed
        EnterCall(aMethod, aArgs)
        Try
            ' The exception goes no further than the trace. The frame only sees the failure value,
            ' False or String.Empty in the callers below.
            Result = aCall()
        Catch ex As Exception
            Tracer.ReportException(ex)
        Finally
            ' Runs on success and on failure, so the queue is always unlocked and calls that
            ' waited on it can run.
            LeaveCall(Result)
        End Try
        Return Result
    End Function

#End Region

#Region "IDtm"

    Protected Overridable Function IDtm_Environment(ByVal SystemTag As String, ByVal container As IFdtContainer) As Boolean
        ' The context's setter stores Nothing as an empty string.
        RTContext.SystemTag = SystemTag
        ' Hands the container to the existing wrapper rather than replacing the wrapper. Code
        ' holding the wrapper sees the new container.
        RTContext.FDTContainer.FdtContainer = container
        ' The state only moves forward here. A repeated call from, say, dfsOnline (5) changes the
        ' tag and container but not the state.
        If m_FdtState < RTDtmFdtState.dfsEnvironmentSet Then SetFdtState(RTDtmFdtState.dfsEnvironmentSet)
        Return True
    End Function

    ''' <summary>
    ''' Reads the device type (an fdt:DtmDeviceType document), initializes the registered persist
    ''' objects and creates the data model.
    ''' </summary>
    Protected Overridable Function IDtm_InitNew(ByVal deviceType As String) As Boolean
        ' The device type is parsed into a new object first. If parsing fails, the call answers
        ' False before any state, data or model has changed.
        Dim DtmInit As New CRTDtmInit
        If Not DtmInit.ReadXML(deviceType, RTContext) Then Return False
        ' The parsed device type reaches the registered persist objects through the data state,
        ' the device information among them.
        RTContext.DtmDataState.InitNew(DtmInit)
        ' The model is created only if a derived class has already assigned one. It is built after
        ' the device information is set, so it sees the new device type.
        If RTContext.DataModel IsNot Nothing Then RTContext.DataModel.CreateDataModel(RTContext.DtmDeviceInfo)
        SetFdtState(RTDtmFdtState.dfsConfigured)
        DtmEvent(RTDtmEventType.FDTEventRequestAfterLoad, Nothing)
        Return True
    End Function

    ''' <summary>
    ''' Loads a stored instance in place of InitNew: the bag's device type, one the DTM publishes
    ''' (DTMInformation), creates the data model, which the bag's data set then fills.
    ''' </summary>
    Protected Overridable Function IDtm_Load(ByVal aPropBag As CRTPropertyBag) As Boolean
        ' The device type is read from the bag before anything else. The check below needs it
        ' before any state is touched.
        Dim lDtmInit As New CRTDtmInit
        lDtmInit.ReadFromPropBag(aPropBag)
        Dim lInformation As New CRTDtmInformation
        ' The load is refused if the DTM's published information cannot be loaded, or if none of
        ' its device types matches the stored one with ddmOK.
        If Not lInformation.LoadDtmInformation(RTContext) OrElse _
           Not Array.Exists(lInformation.DtmDeviceTypes, Function(aType) aType.MatchesWithDtmInit(lDtmInit) = CRTDtmInit.DtmDeviceMatch.ddmOK) Then
            ' The dictionary text is used as a format string with manufacturer, device type and
            ' sub type. Without a translator the key itself is the format, and since it has no
            ' placeholders the logged message is just the key.
            RTContext.LogErrorMessage(String.Format(RTContext.GetRuntimeDictionaryMessage("devtype_x_y_z_not_supported"), lDtmInit.ManufacturerId, lDtmInit.DeviceTypeId, lDtmInit.SubDeviceType))
            Return False
        End If
        ' Unlike IDtm_InitNew, the device information is set directly. The other persist objects
        ' get their values from the bag's data set further down.
        RTContext.DtmDeviceInfo.InitNew(lDtmInit)
        ' The data model must exist before ReadFromPropBag, because the stored data set fills the
        ' model.
        If RTContext.DataModel IsNot Nothing Then RTContext.DataModel.CreateDataModel(RTContext.DtmDeviceInfo)
        RTContext.DtmDataState.ReadFromPropBag(aPropBag)
        SetFdtState(RTDtmFdtState.dfsConfigured)
        DtmEvent(RTDtmEventType.FDTEventRequestAfterLoad, Nothing)
        Return True
    End Function

    Protected Overridable Function IDtm_Config(ByVal userInformation As String) As Boolean
        ' The answer is just whether the user information document could be read.
        Return RTContext.UserInformation.ReadXML(userInformation, RTContext)
    End Function

    Protected Overridable Function IDtm_SetLanguage(ByVal LanguageId As Integer) As Boolean
        ' The id is stored unchecked, and the event carries the same value.
        RTContext.CurrentLanguageId = LanguageId
        DtmEvent(RTDtmEventType.RTLCIDChanged, LanguageId)
        Return True
    End Function

    Protected Overridable Function IDtm_GetInformation(ByVal parameterPath As String) As String
        ' parameterPath is not used. Every call returns the whole information document.
        Return New CRTDtmInformation().CreateXML(RTContext)
    End Function

    ''' <summary>The function list for the operation phase of the operationState document.</summary>
    Protected Overridable Function IDtm_GetFunctions(ByVal OperationState As String) As String
        ' Without a function manager, or with an operationState document that cannot be read, the
        ' frame gets an empty string.
        If RTContext.FunctionMan Is Nothing Then Return String.Empty
        Dim Phase As New CRTOperationPhase
        If Not Phase.ReadXML(OperationState, RTContext) Then Return String.Empty
        Return RTContext.FunctionMan.GetFunctionsXML(Phase.OperationPhase)
    End Function

    Protected Overridable Function IDtm_InvokeFunctionRequest(ByVal invokeId As String, ByVal functionCall As String) As Boolean
        If RTContext.FunctionMan Is Nothing Then Return False
        Dim FuncCall As New CRTFunctionCall
        If Not FuncCall.ReadXML(functionCall, RTContext) Then Return False
        ' The invoke id is passed on unchanged, for the function manager to answer the request
        ' under it.
        Return RTContext.FunctionMan.InvokeFunctionRequest(invokeId, FuncCall)
    End Function

    Protected Overridable Function IDtm_SetCommunication(ByVal communication As IFdtCommunication) As Boolean
        ' Allowed only in states 2 to 6. Before configuration, or once aborting or terminated, the
        ' call logs an error and answers False without touching the communicator.
        If m_FdtState < RTDtmFdtState.dfsConfigured OrElse m_FdtState >= RTDtmFdtState.dfsAborting Then
            RTContext.LogErrorMessage(String.Format(RTContext.GetRuntimeDictionaryMessage("operation_invalid_fdt_state"), "SetCommunication"))
            Return False
        End If
        RTContext.Communicator.FdtCommunication = communication
        ' Nothing means the channel is withdrawn. From any allowed state, including dfsOnline, the
        ' DTM then drops straight to dfsConfigured.
        SetFdtState(If(communication Is Nothing, RTDtmFdtState.dfsConfigured, RTDtmFdtState.dfsCommunicationSet))
        ' The event is raised even when the state did not change, for example when a second
        ' channel replaces the first.
        DtmEvent(RTDtmEventType.CommunicationStateChanged, RTContext.Communicator.CommState)
        Return True
    End Function

    Protected Overridable Function IDtm_PrepareToReleaseCommunication() As Boolean
        ' Only a connected or busy communicator is aborted. Either way the frame gets True.
        If RTContext.Communicator.IsConnected OrElse RTContext.Communicator.CommunicationIsBusy Then
            RTContext.Communicator.AbortCommunication()
        End If
        Return True
    End Function

    Protected Overridable Function IDtm_ReleaseCommunication() As Boolean
        ' The channel is dropped in every state. The state moves back only if it was one of the
        ' communication states 3 to 6.
        RTContext.Communicator.FdtCommunication = Nothing
        If m_FdtState >= RTDtmFdtState.dfsCommunicationSet AndAlso m_FdtState < RTDtmFdtState.dfsAborting Then
            SetFdtState(RTDtmFdtState.dfsConfigured)
            DtmEvent(RTDtmEventType.CommunicationStateChanged, RTContext.Communicator.CommState)
        End If
        Return True
    End Function

    Protected Overridable Function IDtm_PrepareToRelease() As Boolean
        ' Once aborting, OnCommStateChanged ignores connection changes and IDtm_SetCommunication
        ' refuses new channels.
        SetFdtState(RTDtmFdtState.dfsAborting)
        Return True
    End Function

    Protected Overridable Function IDtm_PrepareToDelete() As Boolean
        ' Nothing to prepare. Deletion is always accepted.
        Return True
    End Function

    ''' <summary>Frees what the environment gave the DTM; the DTM is terminated afterwards.</summary>
    Protected Overridable Sub ReleaseEnvironment()
        ' Clears the container inside the wrapper. The wrapper object itself stays in the context.
        RTContext.Communicator.FdtCommunication = Nothing
        RTContext.FDTContainer.FdtContainer = Nothing
        SetFdtState(RTDtmFdtState.dfsTerminated)
    End Sub

    Private Function Environment(ByVal systemTag As String, ByVal container As IFdtContainer) As Boolean Implements IDtm.Environment
        ' Only the system tag is traced. The container object is not among the traced arguments.
        Return FdtCall(System.Reflection.MethodBase.GetCurrentMethod(), False, Function() IDtm_Environment(systemTag, container), systemTag)
    End Function

    Private Function Config(ByVal userInformation As String) As Boolean Implements IDtm.Config
        Return FdtCall(System.Reflection.MethodBase.GetCurrentMethod(), False, Function() IDtm_Config(userInformation), userInformation)
    End Function

    Private Function InitNew(ByVal deviceType As String) As Boolean Implements IDtm.InitNew
        Return FdtCall(System.Reflection.MethodBase.GetCurrentMethod(), False, Function() IDtm_InitNew(deviceType), deviceType)
    End Function

    Private Function SetLanguage(ByVal languageId As Integer) As Boolean Implements IDtm.SetLanguage
        Return FdtCall(System.Reflection.MethodBase.GetCurrentMethod(), False, Function() IDtm_SetLanguage(languageId), languageId)
    End Function

    Private Function GetInformation(ByVal parameterPath As String) As String Implements IDtm.GetInformation
        Return FdtCall(System.Reflection.MethodBase.GetCurrentMethod(), String.Empty, Function() IDtm_GetInformation(parameterPath), parameterPath)
    End Function

    Private Function GetFunctions(ByVal operationState As String) As String Implements IDtm.GetFunctions
        Return FdtCall(System.Reflection.MethodBase.GetCurrentMethod(), String.Empty, Function() IDtm_GetFunctions(operationState), operationState)
    End Function

    Private Function InvokeFunctionRequest(ByVal invokeId As String, ByVal functionCall As String) As Boolean Implements IDtm.InvokeFunctionRequest
        Return FdtCall(System.Reflection.MethodBase.GetCurrentMethod(), False, Function() IDtm_InvokeFunctionRequest(invokeId, functionCall), invokeId, functionCall)
    End Function

    Private Function SetCommunication(ByVal communication As IFdtCommunication) As Boolean Implements IDtm.SetCommunication
        ' The communication object is not passed to the trace.
        Return FdtCall(System.Reflection.MethodBase.GetCurrentMethod(), False, Function() IDtm_SetCommunication(communication))
    End Function

    Private Function PrepareToReleaseCommunication() As Boolean Implements IDtm.PrepareToReleaseCommunication
        Return FdtCall(System.Reflection.MethodBase.GetCurrentMethod(), False, Function() IDtm_PrepareToReleaseCommunication())
    End Function

    Private Function ReleaseCommunication() As Boolean Implements IDtm.ReleaseCommunication
        Return FdtCall(System.Reflection.MethodBase.GetCurrentMethod(), False, Function() IDtm_ReleaseCommunication())
    End Function

    ''' <summary>
    ''' The frame releases the DTM: Aborting, then the environment is freed (Terminated).
    ''' </summary>
    Private Function PrepareToRelease() As Boolean Implements IDtm.PrepareToRelease
        ' Not routed through FdtCall, because two steps run under one lock. The environment is
        ' freed only when IDtm_PrepareToRelease answered True.
        Dim bRet As Boolean = False
        EnterCall(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            bRet = IDtm_PrepareToRelease()
            If bRet Then ReleaseEnvironment()
        Catch ex As Exception
            Tracer.ReportException(ex)
        Finally
            LeaveCall(bRet)
        End Try
        Return bRet
    End Function

    Private Function PrepareToDelete() As Boolean Implements IDtm.PrepareToDelete
        Return FdtCall(System.Reflection.MethodBase.GetCurrentMethod(), False, Function() IDtm_PrepareToDelete())
    End Function

#End Region

#Region "IDtmParameter, IDtmOnlineParameter, IDtmDocumentation, IDtmChannel"

    Private Function GetParameters(ByVal parameterPath As String) As String Implements IDtmParameter.GetParameters
        ' Stays empty when no data model exists or the call throws.
        Dim sRet As String = String.Empty
        EnterCall(System.Reflection.MethodBase.GetCurrentMethod(), parameterPath)
        Try
            If RTContext.DataModel IsNot Nothing Then
                ' The data model picks the parameters for the path, and DtmParameters writes them
                ' as the XML answer.
                sRet = RTContext.DtmParameters.CreateXML(RTContext, RTContext.DataModel.GetParameterList(parameterPath))
            End If
        Catch ex As Exception
            Tracer.ReportException(ex)
        Finally
            LeaveCall(sRet)
        End Try
        Return sRet
    End Function

    Private Function SetParameters(ByVal parameterPath As String, ByVal xmlDocument As String) As Boolean Implements IDtmParameter.SetParameters
        Dim bRet As Boolean = False
        EnterCall(System.Reflection.MethodBase.GetCurrentMethod(), parameterPath, xmlDocument)
        Try
            If RTContext.DataModel IsNot Nothing Then
                ' The document is read into the parameter list the data model gives for the path.
                ' The answer is whether that read succeeded.
                bRet = RTContext.DtmParameters.ReadXML(xmlDocument, RTContext, RTContext.DataModel.GetParameterList(parameterPath))
            End If
        Catch ex As Exception
            Tracer.ReportException(ex)
        Finally
            LeaveCall(bRet)
        End Try
        Return bRet
    End Function

    Private Function Upload(ByVal invokeId As String, ByVal parameterPath As String) As Boolean Implements IDtmOnlineParameter.Upload
        Dim bRet As Boolean = False
        EnterCall(System.Reflection.MethodBase.GetCurrentMethod(), invokeId, parameterPath)
        Try
            ' False selects the upload direction of the transfer.
            If RTContext.DataModel IsNot Nothing Then bRet = RTContext.DataModel.TriggerUpDownload(invokeId, parameterPath, False)
        Catch ex As Exception
            Tracer.ReportException(ex)
        Finally
            LeaveCall(bRet)
        End Try
        Return bRet
    End Function

    Private Function Download(ByVal invokeId As String, ByVal parameterPath As String) As Boolean Implements IDtmOnlineParameter.Download
        Dim bRet As Boolean = False
        EnterCall(System.Reflection.MethodBase.GetCurrentMethod(), invokeId, parameterPath)
        Try
            ' A vetoed download answers False, just as a missing data model does.
            If RTContext.DataModel IsNot Nothing AndAlso Not ProhibitKeyOperation(RTKeyOperation.RTDownload) Then
                ' True selects the download direction.
                bRet = RTContext.DataModel.TriggerUpDownload(invokeId, parameterPath, True)
            End If
        Catch ex As Exception
            Tracer.ReportException(ex)
        Finally
            LeaveCall(bRet)
        End Try
        Return bRet
    End Function

    Private Function CancelAction(ByVal invokeId As String) As Boolean Implements IDtmOnlineParameter.CancelAction
        Dim bRet As Boolean = False
        EnterCall(System.Reflection.MethodBase.GetCurrentMethod(), invokeId)
        Try
            ' The cancel is answered by the data model for that invoke id.
            If RTContext.DataModel IsNot Nothing Then bRet = RTContext.DataModel.CancelUpDownload(invokeId)
        Catch ex As Exception
            Tracer.ReportException(ex)
        Finally
            LeaveCall(bRet)
        End Try
        Return bRet
    End Function

    Private Function GetDocumentation(ByVal functionCall As String) As String Implements IDtmDocumentation.GetDocumentation
        Dim sRet As String = String.Empty
        EnterCall(System.Reflection.MethodBase.GetCurrentMethod(), functionCall)
        Try
            Dim FuncCall As New CRTFunctionCall
            ' With no function manager the document is not parsed at all, and the answer stays
            ' empty.
            If RTContext.FunctionMan IsNot Nothing AndAlso FuncCall.ReadXML(functionCall, RTContext) Then
                sRet = RTContext.FunctionMan.GetDocumentationXML(FuncCall)
            End If
        Catch ex As Exception
            Tracer.ReportException(ex)
        Finally
            LeaveCall(sRet)
        End Try
        Return sRet
    End Function

    ''' <summary>The data model's channels, each as an IFdtChannel keyed by its id.</summary>
    Private Function GetChannels() As IFdtChannelCollection Implements IDtmChannel.GetChannels
        ' Created before the lock, so channels added before an exception are still returned.
        Dim Channels As New CRTFdtChannelCollection
        EnterCall(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            Dim ChannelList As IRTChannelList = Nothing
            If RTContext.DataModel IsNot Nothing Then ChannelList = RTContext.DataModel.GetChannelList()
            If ChannelList IsNot Nothing Then
                ' Walks the list from First through NextOf until it gives Nothing. An empty list
                ' yields an empty collection.
                Dim Channel As IRTChannel = ChannelList.First()
                While Channel IsNot Nothing
                    ' Each channel is wrapped for the frame and keyed by its own ChannelId.
                    Channels.AddChannel(New CRTDtmChannelInterface(RTContext, Channel, Tracer), Channel.ChannelId)
                    Channel = ChannelList.NextOf(Channel)
                End While
            End If
        Catch ex As Exception
            Tracer.ReportException(ex)
        Finally
            ' Only the number of channels is traced as the result.
            LeaveCall(Channels.Count)
        End Try
        Return Channels
    End Function

#End Region

#Region "IDtmDiagnosis, IDtmOnlineDiagnosis"

    Private Function InitCompare(ByVal systemTag As String) As Boolean Implements IDtmDiagnosis.InitCompare
        Return FdtCall(System.Reflection.MethodBase.GetCurrentMethod(), False, Function() m_Diagnosis.InitCompare(systemTag), systemTag)
    End Function

    Private Function Compare() As Boolean Implements IDtmDiagnosis.Compare
        Return FdtCall(System.Reflection.MethodBase.GetCurrentMethod(), False, Function() m_Diagnosis.Compare())
    End Function

    Private Function ReleaseCompare() As Boolean Implements IDtmDiagnosis.ReleaseCompare
        Return FdtCall(System.Reflection.MethodBase.GetCurrentMethod(), False, Function() m_Diagnosis.ReleaseCompare())
    End Function

    Private Function OnlineCompare() As String Implements IDtmOnlineDiagnosis.OnlineCompare
        Dim sRet As String = String.Empty
        ' Without the in-queue lock: the read's finish comes through the in-queue while this waits.
        Tracer.EnterMethod(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            ' An exception is traced and the frame gets an empty string.
            sRet = m_Diagnosis.OnlineCompare()
        Catch ex As Exception
            Tracer.ReportException(ex)
        Finally
            Tracer.LeaveMethod(sRet)
        End Try
        Return sRet
    End Function

    Private Function GetDeviceStatus() As String Implements IDtmOnlineDiagnosis.GetDeviceStatus
        Dim sRet As String = String.Empty
        ' Without the in-queue lock: the read's finish comes through the in-queue while this waits.
        Tracer.EnterMethod(System.Reflection.MethodBase.GetCurrentMethod())
        Try
            ' Like OnlineCompare, failures give an empty status string.
            sRet = m_Diagnosis.ReadDeviceStatus()
        Catch ex As Exception
            Tracer.ReportException(ex)
        Finally
            Tracer.LeaveMethod(sRet)
        End Try
        Return sRet
    End Function

#End Region

#Region "IDtmSingleDeviceDataAccess, IDtmSingleInstanceDataAccess"

    Private Function ItemListRequest(ByVal invokeId As String) As Boolean Implements IDtmSingleDeviceDataAccess.ItemListRequest
        Return FdtCall(System.Reflection.MethodBase.GetCurrentMethod(), False, Function()
                                                                                     ' The call answers True as soon as the request
                                                                                     ' returns. Only an exception gives False.
                                                                                     m_SingleData.DeviceItemListRequest(invokeId)
                                                                                     Return True
                                                                                 End Function, invokeId)
    End Function

    Private Function ReadRequest(ByVal invokeId As String, ByVal itemSelectionList As String) As Boolean Implements IDtmSingleDeviceDataAccess.ReadRequest
        Return FdtCall(System.Reflection.MethodBase.GetCurrentMethod(), False, Function()
                                                                                     m_SingleData.DeviceReadRequest(invokeId, itemSelectionList)
                                                                                     Return True
                                                                                 End Function, invokeId, itemSelectionList)
    End Function

    Private Function WriteRequest(ByVal invokeId As String, ByVal itemList As String) As Boolean Implements IDtmSingleDeviceDataAccess.WriteRequest
        Return FdtCall(System.Reflection.MethodBase.GetCurrentMethod(), False, Function()
                                                                                     m_SingleData.DeviceWriteRequest(invokeId, itemList)
                                                                                     Return True
                                                                                 End Function, invokeId, itemList)
    End Function

    Private Function CancelRequest(ByVal invokeId As String) As Boolean Implements IDtmSingleDeviceDataAccess.CancelRequest
        ' Unlike the other device requests, the answer here comes from the single data access
        ' itself.
        Return FdtCall(System.Reflection.MethodBase.GetCurrentMethod(), False, Function() m_SingleData.DeviceCancelRequest(invokeId), invokeId)
    End Function

    Private Function GetItemList() As String Implements IDtmSingleInstanceDataAccess.GetItemList
        ' On an exception the frame gets an empty item list.
        Return FdtCall(System.Reflection.MethodBase.GetCurrentMethod(), String.Empty, Function() m_SingleData.CreateInstanceItemList())
    End Function

    Private Function Read(ByVal itemSelectionList As String) As String Implements IDtmSingleInstanceDataAccess.Read
        Return FdtCall(System.Reflection.MethodBase.GetCurrentMethod(), String.Empty, Function() m_SingleData.ReadInstanceData(itemSelectionList), itemSelectionList)
    End Function

    Private Function Write(ByVal itemList As String) As String Implements IDtmSingleInstanceDataAccess.Write
        Return FdtCall(System.Reflection.MethodBase.GetCurrentMethod(), String.Empty, Function() m_SingleData.WriteInstanceData(itemList), itemList)
    End Function

#End Region

#Region "IDtmInformation2, IPersistPropertyBag"

    ''' <summary>The identification of the requested device type (fdt:DtmDeviceType) for the protocol.</summary>
    Private Function GetDeviceIdentificationInformation(ByVal deviceTypeId As String, ByVal protocolId As String) As String Implements IDtmInformation2.GetDeviceIdentificationInformation
        Return FdtCall(System.Reflection.MethodBase.GetCurrentMethod(), String.Empty, Function()
                                                                                          Dim lRequest As New CRTDtmDeviceTypeIdent.CRTTypeRequest
                                                                                          ' A request document that cannot be read gives an
                                                                                          ' empty string.
                                                                                          If Not lRequest.ReadXML(deviceTypeId, RTContext) Then Return String.Empty
                                                                                          Dim lIdent As New CRTDtmDeviceTypeIdent
                                                                                          lIdent.DtmDeviceType = lRequest.DtmDeviceType
                                                                                          ' The protocol id is taken as given and only written
                                                                                          ' into the answer.
                                                                                          lIdent.ProtocolId = protocolId
                                                                                          Return lIdent.CreateXML(RTContext)
                                                                                      End Function, deviceTypeId, protocolId)
    End Function

    Private Function Load(ByVal propBag As IPropertyBag, ByVal errorLog As Object) As Boolean Implements IPersistPropertyBag.Load
        Return FdtCall(System.Reflection.MethodBase.GetCurrentMethod(), False, Function()
                                                                                     Dim lContents As Object = Nothing
                                                                                     ' Reads the data set under the same name that Save
                                                                                     ' writes.
                                                                                     propBag.Read(DATASET_PROPERTY_NAME, lContents, errorLog)
                                                                                     Dim lBag As New CRTPropertyBag
                                                                                     ' If the bag holds something other than a byte
                                                                                     ' array, the cast throws. FdtCall traces it and the
                                                                                     ' load answers False.
                                                                                     lBag.Contents = CType(lContents, Byte())
                                                                                     ' Goes through the overridable load, so derived
                                                                                     ' classes see stored instances the same way.
                                                                                     Return IDtm_Load(lBag)
                                                                                 End Function)
    End Function

    ''' <summary>Writes the instance's data set into the frame's bag; clearDirty: it counts as saved.</summary>
    Private Function Save(ByVal propBag As IPropertyBag, ByVal clearDirty As Boolean, ByVal saveAllProperties As Boolean) As Boolean Implements IPersistPropertyBag.Save
        Return FdtCall(System.Reflection.MethodBase.GetCurrentMethod(), False, Function()
                                                                                     Dim lBag As New CRTPropertyBag
                                                                                     ' The data state writes each registered persist
                                                                                     ' object into a fresh bag, starting with the device
                                                                                     ' information.
                                                                                     RTContext.DtmDataState.WriteToPropBag(lBag)
                                                                                     Dim lContents As Object = lBag.Contents
                                                                                     propBag.Write(DATASET_PROPERTY_NAME, lContents)
                                                                                     ' The dirty mark is cleared only after the write to
                                                                                     ' the frame's bag has returned.
                                                                                     If clearDirty Then RTContext.DtmDataState.DataPersistState = IRTPersist.RTDataPersistState.dpsPersistent
                                                                                     Return True
                                                                                 End Function, clearDirty)
    End Function

#End Region

#Region "IFdtCommunicationEvents, IDtmEvents"

    Private Sub OnConnectResponse(ByVal invokeId As String, ByVal response As String) Implements IFdtCommunicationEvents.OnConnectResponse
        ' Communication events bypass FdtCall. They are neither traced here nor run under the
        ' in-queue lock.
        RTContext.Communicator.OnConnectResponse(invokeId, response)
    End Sub

    Private Sub OnDisconnectResponse(ByVal invokeId As String, ByVal response As String) Implements IFdtCommunicationEvents.OnDisconnectResponse
        RTContext.Communicator.OnDisconnectResponse(invokeId, response)
    End Sub

    Private Sub OnTransactionResponse(ByVal invokeId As String, ByVal response As String) Implements IFdtCommunicationEvents.OnTransactionResponse
        RTContext.Communicator.OnTransactionResponse(invokeId, response)
    End Sub

    Private Sub OnAbort(ByVal communicationReference As String) Implements IFdtCommunicationEvents.OnAbort
        RTContext.Communicator.OnAbort(communicationReference)
    End Sub

    Private Function OnLockDataSet(ByVal systemTag As String, ByVal userName As String) As Boolean Implements IDtmEvents.OnLockDataSet
        ' The frame always gets True, whatever the data state does with the lock.
        RTContext.DtmDataState.OnLockDataSet(systemTag, userName)
        Return True
    End Function

    Private Function OnUnlockDataSet(ByVal systemTag As String, ByVal userName As String) As Boolean Implements IDtmEvents.OnUnlockDataSet
        ' Unlike the lock, the unlock answer comes from the data state.
        Return RTContext.DtmDataState.OnUnlockDataSet(systemTag, userName)
    End Function

    Private Function OnParameterChanged(ByVal systemTag As String, ByVal parameterPath As String) As Boolean Implements IDtmEvents.OnParameterChanged
        ' The change is reported to the data state, and the frame always gets True.
        RTContext.DtmDataState.OnParameterChanged(systemTag, parameterPath)
        Return True
    End Function

    Private Function OnChildParameterChanged(ByVal systemTag As String) As Boolean Implements IDtmEvents.OnChildParameterChanged
        ' Always answers True after the data state has been told.
        RTContext.DtmDataState.OnChildParameterChanged(systemTag)
        Return True
    End Function

#End Region

End Class
