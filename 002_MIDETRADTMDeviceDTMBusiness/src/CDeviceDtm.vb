Imports System.Reflection
Imports System.Windows.Forms
Imports Jigfdt.Fdt100
Imports MIDETRA.DTM.FDT.Runtime
Imports MIDETRA.DTM.GUI.Interface.Remoting
Imports MIDETRA.DTM.DeviceDTM.Business.Remoting
Imports LANTAVIA.Libraries.ProcessModel

''' <summary>
''' The device DTM base: it creates the function manager, the data model and the data server
''' (through the factories a device DTM overrides), keeps the default function, hands the GUI
''' controls their remoting root and passes the DTM events on to the open GUIs.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public MustInherit Class CDeviceDtm
    Inherits CDtmBusiness

    ''' <summary>Main parameter holding the instance's default function id.</summary>
    Private Const DEFAULT_FUNCTION_PARAMETER As String = "_MAIN.DTM_DEFAULT_FUNCTION"
    Private Const DATAMODEL_PERSIST_KEY As String = "DtmDataModel"

    Private m_DataServer As CDtmServer = Nothing
    Private m_RemotingRoot As CDtmRemotingRoot = Nothing

#Region "Constructor"

    ''' <summary>
    ''' The factories run here, so an override must not rely on fields its own constructor sets.
    ''' </summary>
    Public Sub New(ByVal aRtContext As CRTContext, ByVal aInstallationPath As String)
        MyBase.New(aRtContext, aInstallationPath)

        RTContext.FunctionMan = CreateFunctionMan(aRtContext)

        Dim DataModel As CDtmDataModel = CreateDataModel(aRtContext)
        m_DataServer = CreateServer(aRtContext)
        m_DataServer.SetGUIObserver(m_GuiObserver)
        AttachDataModel(DataModel)
        DataModel.Create(m_DataServer)
    End Sub

#End Region

#Region "Factories"

    Protected Overridable Function CreateDataModel(ByVal aRtContext As CRTContext) As CDtmDataModel
        Return New CDtmDataModel(aRtContext)
    End Function

    Protected Overridable Function CreateServer(ByVal aRtContext As CRTContext) As CDtmServer
        Return New CDtmServer(aRtContext)
    End Function

    Protected Overridable Function CreateFunctionMan(ByVal aRtContext As CRTContext) As CDtmFunctionMan
        Return New CDtmFunctionMan(aRtContext)
    End Function

#End Region

#Region "Data model"

    ''' <summary>
    ''' Makes the model the context's data model and stores it with the instance data. A model
    ''' the data model replaces itself with (DataModelRecreated) takes its place.
    ''' </summary>
    Private Sub AttachDataModel(ByVal aDataModel As CDtmDataModel)
        Dim OldModel As CDtmDataModel = TryCast(RTContext.DataModel, CDtmDataModel)
        If OldModel IsNot Nothing Then
            RemoveHandler OldModel.DataModelRecreated, AddressOf OnDataModelRecreated
            RTContext.DtmDataState.UnregisterPersistObject(OldModel)
        End If
        RTContext.DataModel = aDataModel
        AddHandler aDataModel.DataModelRecreated, AddressOf OnDataModelRecreated
        RTContext.DtmDataState.RegisterPersistObject(aDataModel, DATAMODEL_PERSIST_KEY)
    End Sub

    Private Sub OnDataModelRecreated(ByVal aNewModel As CDtmDataModel)
        AttachDataModel(aNewModel)
    End Sub

    ''' <summary>The main data server of the instance.</summary>
    Public ReadOnly Property DataServer() As CDtmServer
        Get
            Return m_DataServer
        End Get
    End Property

    ''' <summary>
    ''' A parameter of the instance by name; Nothing while the data model is not created yet or
    ''' when it has no such parameter.
    ''' </summary>
    Public Function GetInstanceParameter(ByVal aName As String) As CDtmParameter
        If m_DataServer Is Nothing OrElse m_DataServer.DtmMirror Is Nothing Then Return Nothing
        Return m_DataServer.GetParameter(aName)
    End Function

    ''' <summary>A text of the device's dictionary, looked up in all languages.</summary>
    Public Function GetAllDictionaryText(ByVal aKey As String) As String
        Return m_DataServer.GetAllDictonaryText(aKey)
    End Function

#End Region

#Region "Default function"

    ''' <summary>
    ''' Sets the function the frame opens by default (an empty id: none). The id is kept in the
    ''' instance's main parameter as well; a change calls OnDefaultFunctionIDChanged.
    ''' </summary>
    Public Sub SetDefaultFunction(ByVal aFunctionId As String)
        If aFunctionId Is Nothing Then aFunctionId = String.Empty
        Dim DefaultParameter As CDtmParameter = GetInstanceParameter(DEFAULT_FUNCTION_PARAMETER)
        If DefaultParameter IsNot Nothing AndAlso CStr(DefaultParameter.Value) <> aFunctionId Then
            DefaultParameter.ValueFromString(aFunctionId)
        End If
        If RTContext.FunctionMan.DtmFunctions.DefaultFunctionID = aFunctionId Then Return
        RTContext.FunctionMan.DtmFunctions.DefaultFunctionID = aFunctionId
        OnDefaultFunctionIDChanged()
    End Sub

    ''' <summary>The default function changed: the frame is told that the function list changed.</summary>
    Protected Overridable Sub OnDefaultFunctionIDChanged()
        RTContext.FDTContainer.OnFunctionChanged(RTContext.SystemTag)
    End Sub

#End Region

#Region "IDtm"

    ''' <summary>The frame's environment call without frame information.</summary>
    Protected Overloads Overrides Function IDtm_Environment(ByVal SystemTag As String, ByVal container As IFdtContainer) As Boolean
        Return SetEnvironment(SystemTag, container, Nothing)
    End Function

    ''' <summary>
    ''' Environment with the frame information, the label the frame shows for the instance
    ''' (Nothing: the frame gave none).
    ''' </summary>
    Protected Overridable Function SetEnvironment(ByVal aSystemTag As String, ByVal aContainer As IFdtContainer, ByVal aFrameInfo As String) As Boolean
        If aFrameInfo IsNot Nothing Then
            RTContext.SystemGuiLabel = aFrameInfo
        End If
        Return MyBase.IDtm_Environment(aSystemTag, aContainer)
    End Function

    ''' <summary>
    ''' Creates the data model for the device type, applies the DTM configuration to the data
    ''' server and restores the DTM language.
    ''' </summary>
    Protected Overrides Function IDtm_InitNew(ByVal deviceType As String) As Boolean
        Tracer.EnterMethod(MethodInfo.GetCurrentMethod, deviceType)
        Dim RetValue As Boolean = False
        Try
            RetValue = Configure(MyBase.IDtm_InitNew(deviceType))
        Catch Exc As Exception
            Tracer.ReportException(Exc)
            RetValue = False
        Finally
            Tracer.LeaveMethod(RetValue)
        End Try
        Return RetValue
    End Function

    ''' <summary>A stored instance the frame loads in place of InitNew is configured as after InitNew.</summary>
    Protected Overrides Function IDtm_Load(ByVal aPropBag As CRTPropertyBag) As Boolean
        Return Configure(MyBase.IDtm_Load(aPropBag))
    End Function

    ''' <summary>
    ''' Once the data model is created (abCreated), applies the DTM configuration to the data
    ''' server and restores the DTM language; returns abCreated.
    ''' </summary>
    Private Function Configure(ByVal abCreated As Boolean) As Boolean
        If abCreated Then
            m_DataServer.SetConfig(DTMConfigFile)
            IDtm_SetLanguage(m_CurrentFrameLanguageId)
        End If
        Return abCreated
    End Function

    ''' <summary>
    ''' The function list. A default function id the instance holds in its main parameter
    ''' (changed in the GUI or loaded) becomes the default function first.
    ''' </summary>
    Protected Overrides Function IDtm_GetFunctions(ByVal OperationState As String) As String
        Dim DefaultParameter As CDtmParameter = GetInstanceParameter(DEFAULT_FUNCTION_PARAMETER)
        If DefaultParameter IsNot Nothing Then
            SetDefaultFunction(CStr(DefaultParameter.Value))
        End If
        Return MyBase.IDtm_GetFunctions(OperationState)
    End Function

    ''' <summary>
    ''' A channel gets the communication protocol of the active bus category, made by the data
    ''' model's protocol factory.
    ''' </summary>
    Protected Overrides Function IDtm_SetCommunication(ByVal communication As IFdtCommunication) As Boolean
        If communication IsNot Nothing AndAlso RTContext.Communicator.CommProtocolObject Is Nothing Then
            Dim DataModel As CDtmDataModel = TryCast(RTContext.DataModel, CDtmDataModel)
            If DataModel IsNot Nothing Then
                RTContext.Communicator.CommProtocolObject = DataModel.ProtocolFactory.CreateCommProtocolObject()
            End If
        End If
        Return MyBase.IDtm_SetCommunication(communication)
    End Function

    ''' <summary>The data server shuts down before the environment is freed.</summary>
    Protected Overrides Sub ReleaseEnvironment()
        Dim DataModel As CDtmDataModel = TryCast(RTContext.DataModel, CDtmDataModel)
        If DataModel IsNot Nothing Then DataModel.Clear()
        MyBase.ReleaseEnvironment()
    End Sub

#End Region

#Region "Events and GUI"

    ''' <summary>
    ''' After the business layer, a language change reaches the data model, and the events the
    ''' GUIs show go to every open GUI.
    ''' </summary>
    Public Overrides Sub DtmEvent(ByVal aEvent As CRTDtmInterface.RTDtmEventType, Optional ByVal aEventParameter As Object = Nothing)
        MyBase.DtmEvent(aEvent, aEventParameter)
        Dim GuiEvent As IGUIObserver.GuiManEventType
        Dim GuiParameter As Object = aEventParameter
        Select Case aEvent
            Case RTDtmEventType.LanguageChanged
                Dim DataModel As CDtmDataModel = TryCast(RTContext.DataModel, CDtmDataModel)
                If DataModel IsNot Nothing Then DataModel.SetLanguage(RTContext.CurrentLanguageId)
                GuiEvent = IGUIObserver.GuiManEventType.SetLanguage
                GuiParameter = RTContext.CurrentLanguageId
            Case RTDtmEventType.CommunicationStateChanged
                ' Whether the frame gave a channel goes to the GUIs before the connection state.
                If m_GuiObserver IsNot Nothing Then m_GuiObserver.GUIEvent(IGUIObserver.GuiManEventType.SetCommunication, RTContext.Communicator.FdtCommunication IsNot Nothing)
                GuiEvent = IGUIObserver.GuiManEventType.SetConnectionState
            Case RTDtmEventType.FdtUploadEnded
                GuiEvent = IGUIObserver.GuiManEventType.FdtUploadEnded
            Case RTDtmEventType.FdtDownloadEnded
                GuiEvent = IGUIObserver.GuiManEventType.FdtDownloadEnded
            Case RTDtmEventType.FdtLock
                GuiEvent = IGUIObserver.GuiManEventType.GuiLock
            Case RTDtmEventType.FdtUnlock
                GuiEvent = IGUIObserver.GuiManEventType.GuiUnlock
            Case RTDtmEventType.GuiAppropriateGuiLabelChanged
                GuiEvent = IGUIObserver.GuiManEventType.GuiAppropriateGuiLabelChanged
            Case RTDtmEventType.GuiUpdateAll
                GuiEvent = IGUIObserver.GuiManEventType.GuiUpdateAll
            Case RTDtmEventType.GuiValidateData
                GuiEvent = IGUIObserver.GuiManEventType.GuiValidateData
            Case Else
                Return
        End Select
        If m_GuiObserver IsNot Nothing Then m_GuiObserver.GUIEvent(GuiEvent, GuiParameter)
    End Sub

    ''' <summary>
    ''' The root the GUI controls connect through; remoting is started for it first.
    ''' </summary>
    Protected Overrides Function GetRemotingRoot() As MarshalByRefObject
        StartServerRemoting()
        If m_RemotingRoot Is Nothing Then
            m_RemotingRoot = New CDtmRemotingRoot(m_DataServer, Tracer)
        End If
        Return m_RemotingRoot
    End Function

    ''' <summary>Opens the DTM's remoting channel (once per process).</summary>
    Public Overridable Sub StartServerRemoting()
        MIDETRA.DTM.Remoting.CRemoteService.startServerRemoting()
    End Sub

    ''' <summary>Shows the DTM's name and version.</summary>
    Public Overridable Sub AboutDialog()
        Dim DtmAssembly As System.Reflection.Assembly = Me.GetType.Assembly
        RTContext.DisplayMessage(MIDETRA.DTM.Global.Tracing.CMethodTracer.GetAssemblyTitle(DtmAssembly) & " " & DtmAssembly.GetName.Version.ToString(), _
                                 Nothing, MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

#End Region

End Class
