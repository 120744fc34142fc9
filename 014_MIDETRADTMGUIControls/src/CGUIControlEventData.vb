Imports System.Reflection
Imports MIDETRA.DTM.GUI.Interface
Imports MIDETRA.DTM.GUI.Interface.Remoting

''' <summary>
''' The arguments for all events raised by the DT.NET SDK GUI controls.
''' </summary>
Public Class CGUIControlEventData
    Inherits CGUIEventServerData

    ''' <summary>
    ''' Initializes a new instance of the <see cref="CGUIControlEventData"/> class.
    ''' </summary>
    ''' <param name="eventId">The event id ID.</param>
    Public Sub New(ByVal eventId As Integer)
        ' Each constructor fills only the field for its kind of event. All other fields keep their
        ' defaults (Nothing, 0, False, or Information for Severity), so a handler must read the
        ' field that matches the event id.
        MyBase.New(eventId)
    End Sub
    ''' <summary>
    ''' Initializes a new instance of the <see cref="CGUIControlEventData"/> class.
    ''' </summary>
    ''' <param name="eventId">The event id ID.</param>
    ''' <param name="aDataServer">The GUI data server.</param>
    Public Sub New(ByVal eventId As Integer, ByVal aDataServer As [Interface].Remoting.IGUIDataServer)
        MyBase.New(eventId, aDataServer)
    End Sub
    ''' <summary>
    ''' Initializes a new instance of the <see cref="CGUIControlEventData"/> class.
    ''' </summary>
    ''' <param name="aException">The m_Exception.</param>
    ''' <param name="aMethod">The m_Method.</param>
    Public Sub New(ByVal aException As System.Exception, ByVal aMethod As MethodBase)
        ' The event id is fixed to CustomException. Message stays Nothing and Severity stays
        ' Information.
        MyBase.New(GUIEventCodes.CustomException)
        m_Method = aMethod
        m_Exception = aException
    End Sub
    ''' <summary>
    ''' Initializes a new instance of the <see cref="CGUIControlEventData"/> class.
    ''' </summary>
    ''' <param name="aMessage">The m_Message.</param>
    ''' <param name="aMethod">The m_Method.</param>
    Public Sub New(ByVal aMessage As String, ByVal aMethod As MethodBase)
        ' The event id is fixed to CustomMessage, and Severity keeps its default of Information.
        MyBase.New(GUIEventCodes.CustomMessage)
        m_Method = aMethod
        m_Message = aMessage
    End Sub
    ''' <summary>
    ''' Initializes a new instance of the <see cref="CGUIControlEventData"/> class.
    ''' </summary>
    ''' <param name="aMessage">The m_Message.</param>
    ''' <param name="aMethod">The m_Method.</param>
    ''' <param name="aSeverity">The m_Severity.</param>
    Public Sub New(ByVal aMessage As String, ByVal aMethod As MethodBase, ByVal aSeverity As MIDETRA.DTM.Global.Tracing.ITracer.RTSeverity)
        MyBase.New(GUIEventCodes.CustomMessage)
        m_Method = aMethod
        m_Message = aMessage
        Severity = aSeverity
    End Sub
    ''' <summary>
    ''' Initializes a new instance of the <see cref="CGUIControlEventData"/> class.
    ''' </summary>
    ''' <param name="eventId">The event id ID.</param>
    ''' <param name="aSetCommunication">Is the comminucation set.</param>
    Public Sub New(ByVal eventId As Integer, ByVal aSetCommunication As Boolean)
        ' The (Integer, value) constructors are chosen by the type of the second argument: Boolean
        ' here, each enum type below, Int32 for UserLevel and Int16 for Percent.
        MyBase.New(eventId)
        m_CommunicationIsSet = aSetCommunication
    End Sub
    ''' <summary>
    ''' Initializes a new instance of the <see cref="CGUIControlEventData"/> class.
    ''' </summary>
    ''' <param name="eventId">The event id ID.</param>
    ''' <param name="aConnectionState">The m_ConnectionState.</param>
    Public Sub New(ByVal eventId As Integer, ByVal aConnectionState As Remoting.ConnectionStates)
        MyBase.New(eventId)
        m_ConnectionState = aConnectionState
    End Sub
    ''' <summary>
    ''' Initializes a new instance of the <see cref="CGUIControlEventData"/> class.
    ''' </summary>
    ''' <param name="eventId">The event id ID.</param>
    ''' <param name="aCommunicationInProgressState">The m_CommunicationInProgressState.</param>
    Public Sub New(ByVal eventId As Integer, ByVal aCommunicationInProgressState As Remoting.CommunicationInProgressStates)
        MyBase.New(eventId)
        m_CommunicationInProgressState = aCommunicationInProgressState
    End Sub
    ''' <summary>
    ''' Initializes a new instance of the <see cref="CGUIControlEventData"/> class.
    ''' </summary>
    ''' <param name="eventId">The event id ID.</param>
    ''' <param name="aDataSourceState">The m_DataSourceState.</param>
    Public Sub New(ByVal eventId As Integer, ByVal aDataSourceState As Remoting.DataSourceStates)
        MyBase.New(eventId)
        m_DataSourceState = aDataSourceState
    End Sub
    ''' <summary>
    ''' Initializes a new instance of the <see cref="CGUIControlEventData"/> class.
    ''' </summary>
    ''' <param name="eventId">The event id ID.</param>
    ''' <param name="aInstanceDataSet">The m_InstanceDataSet.</param>
    Public Sub New(ByVal eventId As Integer, ByVal aInstanceDataSet As Remoting.InstanceDataSetStates)
        MyBase.New(eventId)
        m_InstanceDataSet = aInstanceDataSet
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the <see cref="CGUIControlEventData"/> class.
    ''' </summary>
    ''' <param name="eventId">The event id ID.</param>
    ''' <param name="aDeviceDiagnosisState">The m_DeviceDiagnosisState.</param>
    Public Sub New(ByVal eventId As Integer, ByVal aDeviceDiagnosisState As [Interface].DeviceDiagnosisStates)
        MyBase.New(eventId)
        m_DeviceDiagnosisState = aDeviceDiagnosisState
    End Sub

    Public Sub New(ByVal eventId As Integer, ByVal aFDTUserRole As [Interface].UserRoleStates)
        MyBase.New(eventId)
        m_FDTUserRole = aFDTUserRole
    End Sub

    ''' <summary>
    ''' Any Integer second argument lands here, including an integer literal meant as a percentage
    ''' or an enum value converted to Integer. For example, New CGUIControlEventData(id, 40) sets
    ''' UserLevel, not Percent.
    ''' </summary>
    Public Sub New(ByVal eventId As Integer, ByVal aUserLevel As Int32)
        MyBase.New(eventId)
        m_UserLevel = aUserLevel
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the <see cref="CGUIControlEventData"/> class.
    ''' </summary>
    ''' <param name="eventId">The event id ID.</param>
    ''' <param name="aPercent">The m_Percent.</param>
    Public Sub New(ByVal eventId As Integer, ByVal aPercent As Int16)
        ' This constructor is reached only with an Int16 argument, for example New
        ' CGUIControlEventData(id, CShort(40)), which sets Percent to 40. The value is stored
        ' unchecked, so negative values or values above 100 pass through.
        MyBase.New(eventId)
        m_Percent = aPercent
    End Sub

    Public Sub New(ByVal aIExternalControl As Remoting.IGUIExternalControl)
        ' The event id is fixed to UIClosed. This is the only place IExternalControl is set.
        MyBase.New(GUIEventCodes.UIClosed)
        m_IExternalControl = aIExternalControl
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the <see cref="CGUIControlEventData"/> class.
    ''' </summary>
    ''' <param name="eventId">The event id ID.</param>
    ''' <param name="aNode">The node.</param>
    ''' <param name="aGuiCommunicationRequest">The GUIDataServer communication request.</param>
    Public Sub New(ByVal eventId As Integer, ByVal aNode As Remoting.IGUINavigationNode, ByVal aGuiCommunicationRequest As GuiCommunicationRequest)
        ' The node and the request are stored as given, and either may be Nothing.
        MyBase.New(eventId)
        m_IGUINavigationNode = aNode
        m_GuiCommunicationRequest = aGuiCommunicationRequest
    End Sub
    ''' <summary>
    ''' The occured GUIDataServer exception.
    ''' </summary>
    Public Property Exception() As Exception
        Get
            Return m_Exception
        End Get
        Set(ByVal Value As Exception)
            m_Exception = Value
        End Set
    End Property
    ''' <summary>
    ''' Set by the exception constructor or the setter, and Nothing for other events.
    ''' </summary>
    Private m_Exception As Exception
    ''' <summary>
    ''' The method
    ''' </summary>
    Public Property Method() As MethodBase
        Get
            Return m_Method
        End Get
        Set(ByVal Value As MethodBase)
            m_Method = Value
        End Set
    End Property
    Private m_Method As MethodBase
    ''' <summary>
    ''' The custom message.
    ''' </summary>
    Public Property Message() As String
        Get
            Return m_Message
        End Get
        Set(ByVal Value As String)
            m_Message = Value
        End Set
    End Property
    ''' <summary>
    ''' Set by the two message constructors, and Nothing otherwise.
    ''' </summary>
    Private m_Message As String
    ''' <summary>
    ''' Severity code, indicates how bad is this event from logger point of view
    ''' </summary>
    Public Property Severity() As MIDETRA.DTM.Global.Tracing.ITracer.RTSeverity
        Get
            Return m_Severity
        End Get
        Set(ByVal Value As MIDETRA.DTM.Global.Tracing.ITracer.RTSeverity)
            m_Severity = Value
        End Set
    End Property
    ''' <summary>
    ''' Information is the default for every event except those from the three-argument message
    ''' constructor, which overrides it through the Severity setter.
    ''' </summary>
    Private m_Severity As MIDETRA.DTM.Global.Tracing.ITracer.RTSeverity = MIDETRA.DTM.Global.Tracing.ITracer.RTSeverity.Information
    ''' <summary>
   ''' Role of the FDT project
   ''' </summary>
    Public Property FDTUserRole() As [Interface].UserRoleStates
        Get
            Return m_FDTUserRole
        End Get
        Set(ByVal Value As [Interface].UserRoleStates)
            ' The inequality test only skips storing an equal value. No notification follows, so
            ' the setter always ends with the field equal to Value.
            If m_FDTUserRole <> Value Then
                m_FDTUserRole = Value
            End If
        End Set
    End Property
    ''' <summary>
    ''' Holds the enum's zero value unless the UserRoleStates constructor or the setter assigns it.
    ''' </summary>
    Private m_FDTUserRole As [Interface].UserRoleStates


    ''' <summary>
    ''' Set by the Int32 constructor, and 0 otherwise.
    ''' </summary>
    Private m_UserLevel As Int32
    Public Property UserLevel() As Int32
        Get
            Return m_UserLevel
        End Get
        Set(ByVal Value As Int32)
            If m_UserLevel <> Value Then
                m_UserLevel = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Is the communication set
    ''' </summary>
    Public Property CommunicationIsSet() As Boolean
        Get
            Return m_CommunicationIsSet
        End Get
        Set(ByVal Value As Boolean)
            If m_CommunicationIsSet <> Value Then
                m_CommunicationIsSet = Value
            End If
        End Set
    End Property
    Private m_CommunicationIsSet As Boolean
    ''' <summary>
    ''' State of the connection to the device
    ''' </summary>
    Public Property ConnectionState() As Remoting.ConnectionStates
        Get
            Return m_ConnectionState
        End Get
        Set(ByVal Value As Remoting.ConnectionStates)
            If m_ConnectionState <> Value Then
                m_ConnectionState = Value
            End If
        End Set
    End Property
    Private m_ConnectionState As Remoting.ConnectionStates
    ''' <summary>
    ''' The CommunicationInProgressState.
    ''' </summary>
    Public Property CommunicationInProgressState() As Remoting.CommunicationInProgressStates
        Get
            Return m_CommunicationInProgressState
        End Get
        Set(ByVal Value As Remoting.CommunicationInProgressStates)
            If m_CommunicationInProgressState <> Value Then
                m_CommunicationInProgressState = Value
            End If
        End Set
    End Property
    Private m_CommunicationInProgressState As Remoting.CommunicationInProgressStates
    ''' <summary>
    ''' The DataSourceState.
    ''' </summary>
    Public Property DataSourceState() As Remoting.DataSourceStates
        Get
            Return m_DataSourceState
        End Get
        Set(ByVal Value As Remoting.DataSourceStates)
            If m_DataSourceState <> Value Then
                m_DataSourceState = Value
            End If
        End Set
    End Property
    Private m_DataSourceState As Remoting.DataSourceStates
    ''' <summary>
    ''' The InstanceDataSet state
    ''' </summary>
    Public Property InstanceDataSet() As Remoting.InstanceDataSetStates
        Get
            Return m_InstanceDataSet
        End Get
        Set(ByVal Value As Remoting.InstanceDataSetStates)
            If m_InstanceDataSet <> Value Then
                m_InstanceDataSet = Value
            End If
        End Set
    End Property
    Private m_InstanceDataSet As Remoting.InstanceDataSetStates

    ''' <summary>
    ''' The device diagnosis state.
    ''' </summary>
    Public Property DeviceDiagnosisState() As [Interface].DeviceDiagnosisStates
        Get
            Return m_DeviceDiagnosisState
        End Get
        Set(ByVal Value As [Interface].DeviceDiagnosisStates)
            If m_DeviceDiagnosisState <> Value Then
                m_DeviceDiagnosisState = Value
            End If
        End Set
    End Property
    Private m_DeviceDiagnosisState As [Interface].DeviceDiagnosisStates
    ''' <summary>
    ''' The percentage of a progress.
    ''' </summary>
    Public Property Percent() As Int16
        Get
            Return m_Percent
        End Get
        Set(ByVal Value As Int16)
            If m_Percent <> Value Then
                m_Percent = Value
            End If
        End Set
    End Property
    Private m_Percent As Int16
    ''' <summary>
    ''' The language.
    ''' </summary>
    Public Property LanguageId() As Integer
        Get
            Return m_LanguageID
        End Get
        Set(ByVal Value As Integer)
            If m_LanguageID <> Value Then
                m_LanguageID = Value
            End If
        End Set
    End Property
    ''' <summary>
    ''' No constructor sets the language, so it is 0 until the setter is called.
    ''' </summary>
    Private m_LanguageID As Integer

    Private m_IExternalControl As Remoting.IGUIExternalControl
    Public ReadOnly Property IExternalControl() As Remoting.IGUIExternalControl
        Get
            Return m_IExternalControl
        End Get
    End Property

    ''' <summary>
    ''' No constructor sets this, so it is Nothing until assigned.
    ''' </summary>
    Private m_IGUIDataControl As [Interface].IGUIDataControl
    Public Property IGUIDataControl() As [Interface].IGUIDataControl
        Get
            Return m_IGUIDataControl
        End Get
        Set(ByVal Value As [Interface].IGUIDataControl)
            m_IGUIDataControl = Value
        End Set
    End Property

    ''' <summary>
    ''' Set only by the navigation constructor, and Nothing for every other event.
    ''' </summary>
    Private m_IGUINavigationNode As Remoting.IGUINavigationNode
    ''' <summary>
    ''' The navigation node.
    ''' </summary>
    Public ReadOnly Property IGUINavigationNode() As Remoting.IGUINavigationNode
        Get
            Return m_IGUINavigationNode
        End Get
    End Property
    ''' <summary>
    ''' DataServer communication request.
    ''' </summary>
    Public ReadOnly Property GuiCommunicationRequest() As GuiCommunicationRequest
        Get
            Return m_GuiCommunicationRequest
        End Get
    End Property
    Private m_GuiCommunicationRequest As GuiCommunicationRequest

    ''' <summary>
    ''' Is cyclic updating of the parameters on GUI on.
    ''' </summary>
    Public Property CyclicUpdate() As Boolean
        Get
            Return m_CyclicUpdate
        End Get
        Set(ByVal Value As Boolean)
            If m_CyclicUpdate <> Value Then
                m_CyclicUpdate = Value
            End If
        End Set
    End Property
    ''' <summary>
    ''' Only the setter changes this, and it is False by default.
    ''' </summary>
    Private m_CyclicUpdate As Boolean
End Class
