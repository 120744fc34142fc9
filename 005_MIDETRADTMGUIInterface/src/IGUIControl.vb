''' <summary>
''' Contract between the GUI manager and a hosted GUI control. It covers identification of the
''' function call the control serves, life-cycle calls, state setters the manager pushes, callbacks
''' when reads and writes are done, and tracing. InitGUIControl gives the control the IGUIDataServer
''' through which it reaches data, tables and the mirror. The interface is hidden from COM.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Interface IGUIControl

    ReadOnly Property IsOnline() As Boolean
    ReadOnly Property FunctionCall() As String
    ReadOnly Property FunctionId() As String
    ReadOnly Property InvokeId() As String
    ''' <summary>
    ''' ParameterState is a Flags enum, so the returned state may combine several bits, such as
    ''' Changed with Invalide.
    ''' </summary>
    ReadOnly Property GetGUIDataSetState() As ParameterState

    ''' <summary>
    ''' Property tells an gui control that the GUI Manager
    ''' is requested to close this gui control.
    ''' </summary>
    ''' <remarks>
    ''' GUI Control must return with Close: True or false,
    ''' if "false" the gui maneger will close with a 
    ''' confirm message dialog put to the user.
    ''' </remarks>
    Property CloseRequestedByActionArea() As Boolean

#Region "Life cycle"

    Function InitGUIControl(ByVal aGUIDataServer As Remoting.IGUIDataServer) As Boolean
    Function ExitGUIControl() As Boolean
    Sub ValidateGUIControl()
    Sub DoApplyToDataSource()
    Sub UpdateGUIControl(ByVal bUpdateState As Boolean)
    Sub AllowFinalPrepareToRelease()

#End Region

#Region "States the GUI manager sets"

    Function SetGUILanguage(ByVal LanguageId As Integer) As Boolean
    Function GuiDisable() As Boolean
    Function GuiEnable() As Boolean
    Function GuiLock() As Boolean
    Function GuiUnLock() As Boolean
    Function SetGUICommunication(ByVal aSetCommunication As Boolean) As Boolean
    ''' <summary>
    ''' Several Remoting state enums give one value more than one name; Online, Connected and
    ''' ValidConnected are equal, for example. Comparisons inside a control therefore cannot tell
    ''' such names apart.
    ''' </summary>
    Function SetGUIConnenctionState(ByVal aConnectionState As Remoting.ConnectionStates) As Boolean
    Function SetGUICommunicationInProgressState(ByVal aCommunicationInProgressState As Remoting.CommunicationInProgressStates) As Boolean
    Function SetGUIDataSourceState(ByVal aDataSourceState As Remoting.DataSourceStates) As Boolean
    Function SetGUIInstanceDataSetState(ByVal aInstanceDataSetState As Remoting.InstanceDataSetStates) As Boolean
    Function SetGUIDeviceDiagnosisState(ByVal aDeviceDiagnosisState As DeviceDiagnosisStates) As Boolean
    ''' <summary>
    ''' The role and the numeric user level arrive separately; node and item checks elsewhere take
    ''' only the numeric level.
    ''' </summary>
    Function SetGUIUserLevel(ByVal aFDTUserRole As UserRoleStates, ByVal aUserLevel As Int32) As Boolean
    ''' <summary>
    ''' aPercent -1 ends the progress of the communication aCommInvokeId.
    ''' </summary>
    Function SetGUIProcessProgress(ByVal aCommInvokeId As String, ByVal aPercent As Short, ByVal aIsCyclic As Boolean) As Boolean

#End Region

#Region "Communication done"

    Function SetGUIDoneReadNodeParameter(ByVal astrCommRequestedByGuiId As String) As Boolean
    Function SetGUIDoneWriteNodeParameter(ByVal astrCommRequestedByGuiId As String) As Boolean
    Function SetGUIDoneWriteParameter(ByVal astrParameterActionId As String) As Boolean
    Function SetGUIDoWriteParameter() As Boolean
    Sub GuiCyclicRefresh(ByVal aCyclicRefreshContinued As Boolean, ByVal aCyclicRefreshId As String)
    Function IsValidCyclicRefreshId(ByVal aCyclicRefreshId As String) As Boolean

#End Region

#Region "Tracing"

    ''' <summary>
    ''' When no severity is given, the default is Information.
    ''' </summary>
    Sub TraceMessage(ByVal aMessage As String, ByVal aMethod As System.Reflection.MethodBase, _
                     Optional ByVal aSeverity As Global.MIDETRA.DTM.Global.Tracing.ITracer.RTSeverity = Global.MIDETRA.DTM.Global.Tracing.ITracer.RTSeverity.Information)
    Sub TraceException(ByVal aEx As Exception, ByVal aMethod As System.Reflection.MethodBase)

#End Region

End Interface
