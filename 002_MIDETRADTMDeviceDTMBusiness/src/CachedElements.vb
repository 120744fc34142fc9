' Supplies the small holder types the device DTM business layer passes around. CDtmTrigger is a
' process trigger that asks its GUI observer to show the GUI when processed, and maps the outcome
' onto the trigger result. CDtmServerContext bundles a runtime context with a data state and a
' communicator. It forwards tracing, XML, dictionary, logging and message-box calls to the runtime
' context and re-raises data-set changes as its own event. Cloning it yields a sub-server with
' copied state, while the other classes carry GUI data and client transaction details.
Imports System.Windows.Forms
Imports LANTAVIA.Libraries.ProcessModel
Imports MIDETRA.DTM.FDT.Runtime
Imports MIDETRA.DTM.GUI.Interface.Remoting
Imports MIDETRA.DTM.PrivateFunctions
Imports MIDETRA.DTM.Model.DataModel
Imports LANTAVIA.Libraries.Core
Imports System.Runtime.InteropServices

''' <summary>
''' The observer's InvokeId also identifies the trigger in the base process model; a trigger and its
''' clones share the same observer reference.
''' </summary>
<ComVisible(False)> _
Public Class CDtmTrigger
    Inherits CProcessTrigger

    Private m_Trigger As IGUIObserver = Nothing

    Public Sub New(ByVal aTrigger As IGUIObserver)
        ' aTrigger.InvokeId is read first, so passing Nothing throws here rather than later in
        ' Process.
        MyBase.New(aTrigger.InvokeId)
        m_Trigger = aTrigger
    End Sub

    Protected Sub New(ByVal aTrigger As CDtmTrigger)
        ' Copy constructor used by Clone: the base part is copied from the original trigger and
        ' the same observer is reused.
        MyBase.New(aTrigger)
        m_Trigger = aTrigger.m_Trigger
    End Sub

    ''' <summary>
    ''' With no observer the trigger reports Idle; otherwise it asks the observer to show the GUI.
    ''' Any exception from the observer is swallowed and reported as Error, and a normal return
    ''' reports Completed.
    ''' </summary>
    Protected Overrides Function Process(ByVal blockList As String) As LANTAVIA.Libraries.ProcessModel.CProcessTrigger.eResult
        If (m_Trigger Is Nothing) Then Return eResult.Idle
        Try
            m_Trigger.GUIEvent(IGUIObserver.GuiManEventType.ShowGui, Nothing)
        Catch ex As Exception
            Return eResult.Error
        End Try
        Return eResult.Completed
    End Function

    ''' <summary>
    ''' The clone provider is ignored; the clone comes from the protected copy constructor.
    ''' </summary>
    Public Overrides Function Clone(ByVal aProvider As LANTAVIA.Libraries.Core.ICloneProvider) As LANTAVIA.Libraries.ProcessModel.IProcessObject
        Return New CDtmTrigger(Me)
    End Function

End Class

''' <summary>
''' The root instance builds fresh state from a runtime context, while each clone is a sub-server
''' that shares that runtime context but holds its own copies of data state and communicator.
''' </summary>
<ComVisible(False)> _
Public Class CDtmServerContext
    Implements ICloneSource

    ''' <summary>
    ''' Raised with this context as sender whenever its own data state reports a data-set change.
    ''' </summary>
    Public Event DataSetChanged As EventHandler

    Private m_RTContext As CRTContext
    Private m_DataState As CDtmDataState
    Private m_DtmCommunicator As CDtmCommunicator
    Private m_bIsSubServer As Boolean
    ''' <summary>
    ''' Client identifier set from outside; it starts empty and the clone constructor does not copy
    ''' it.
    ''' </summary>
    Private m_ClientKey As String = String.Empty


    ''' <summary>
    ''' Root constructor: data state and communicator are built from the runtime context, and
    ''' IsSubServer stays False.
    ''' </summary>
    Public Sub New(ByVal aRTContext As CRTContext)
        m_RTContext = aRTContext
        m_DataState = New CDtmDataState(aRTContext)
        m_DtmCommunicator = New CDtmCommunicator(aRTContext.Communicator)
        m_bIsSubServer = False
        ' Without this subscription, changes in the data state would never reach listeners of
        ' DataSetChanged on this context.
        AddHandler m_DataState.DataSetChanged, AddressOf OnDataSetChanged
    End Sub

    ''' <summary>
    ''' The runtime context is shared, data state and communicator come from the original's through
    ''' their copy constructors, and the instance is marked as a sub-server. The new data state gets
    ''' its own handler, so its changes are raised by the clone only.
    ''' </summary>
    Public Sub New(ByVal aOriginalContext As CDtmServerContext)
        m_RTContext = aOriginalContext.m_RTContext
        m_DataState = New CDtmDataState(aOriginalContext.m_DataState)
        m_DtmCommunicator = New CDtmCommunicator(aOriginalContext.m_DtmCommunicator)
        m_bIsSubServer = True
        AddHandler m_DataState.DataSetChanged, AddressOf OnDataSetChanged
    End Sub

    Public ReadOnly Property RTContext() As CRTContext
        Get
            Return m_RTContext
        End Get
    End Property

    Public ReadOnly Property IsSubServer() As Boolean
        Get
            Return m_bIsSubServer
        End Get
    End Property

    Public Property ClientKey() As String
        Get
            Return m_ClientKey
        End Get
        Set(ByVal Value As String)
            m_ClientKey = Value
        End Set
    End Property

    Public ReadOnly Property DtmDataState() As CDtmDataState
        Get
            Return m_DataState
        End Get
    End Property

    Public ReadOnly Property DtmCommunicator() As CDtmCommunicator
        Get
            Return m_DtmCommunicator
        End Get
    End Property

    Public ReadOnly Property Tracer() As MIDETRA.DTM.Global.Tracing.CMethodTracer
        Get
            Return m_RTContext.Tracer
        End Get
    End Property

    'implementing runtime helpers
    Public ReadOnly Property XmlHelpers() As CRTXmlHelpers
        Get
            Return m_RTContext.XmlHelpers
        End Get
    End Property

    ''' <summary>
    ''' This call and the logging and message-box calls below are passed straight to the runtime
    ''' context.
    ''' </summary>
    Public Function GetRuntimeDictionaryMessage(ByVal aKey As String) As String
        Return m_RTContext.GetRuntimeDictionaryMessage(aKey)
    End Function

    Public Sub LogErrorMessage(ByVal aMessageText As String)
        m_RTContext.LogErrorMessage(aMessageText)
    End Sub

    Public Function DisplayMessage( _
        ByVal aMsgText As String, _
        Optional ByVal aTitle As String = Nothing, _
        Optional ByVal aButtons As MessageBoxButtons = MessageBoxButtons.OK _
        , Optional ByVal aIcon As MessageBoxIcon = MessageBoxIcon.Warning _
        , Optional ByVal aDefButton As MessageBoxDefaultButton = MessageBoxDefaultButton.Button1 _
        , Optional ByVal aHelpFile As String = Nothing _
        , Optional ByVal aHelpContext As String = Nothing) As DialogResult
        Return m_RTContext.DisplayMessage(aMsgText, aTitle, aButtons, aIcon, aDefButton, aHelpFile, aHelpContext)
    End Function

    ''' <summary>
    ''' Clones made through the clone provider are always sub-servers built by the copy constructor.
    ''' </summary>
    Private Function SelfClone(ByVal provider As LANTAVIA.Libraries.Core.ICloneProvider) As LANTAVIA.Libraries.Core.ICloneSource Implements LANTAVIA.Libraries.Core.ICloneSource.SelfClone
        Return New CDtmServerContext(Me)
    End Function

    Private Function [Resume](ByVal reEntryPoint As LANTAVIA.Libraries.Core.ICloneReEntryPoint, ByVal original As LANTAVIA.Libraries.Core.ICloneSource, ByVal provider As LANTAVIA.Libraries.Core.ICloneProvider) As Boolean Implements LANTAVIA.Libraries.Core.ICloneSource.[Resume]
        'No Resume for clones implemented
        Return False
    End Function

    ''' <summary>
    ''' The data state is replaced as sender by this context, and the original event arguments are
    ''' dropped in favour of new empty EventArgs.
    ''' </summary>
    Public Sub OnDataSetChanged(ByVal sender As Object, ByVal e As EventArgs)
        RaiseEvent DataSetChanged(Me, New EventArgs)
    End Sub

End Class

''' <summary>
''' Read-only GUI settings; ParameterImageList and ValueImageList both return the same table given
''' to the constructor.
''' </summary>
<ComVisible(False)> _
Friend Class CGUIApplicationData
    Implements IGUIApplicationArea

    Private m_ValueImageList As Hashtable = Nothing
    ''' <summary>
    ''' Assigning Nothing to a Boolean gives False, so the value is False until the constructor sets
    ''' it.
    ''' </summary>
    Private m_bShowInvisibleParameter As Boolean = Nothing

    Public Sub New(ByVal aValueImageList As Hashtable, ByVal abShowInvisibleParameter As Boolean)
        MyBase.New()
        m_ValueImageList = aValueImageList
        m_bShowInvisibleParameter = abShowInvisibleParameter
    End Sub

    Public ReadOnly Property ParameterImageList() As Hashtable Implements IGUIApplicationArea.ParameterImageList
        Get
            Return m_ValueImageList
        End Get
    End Property

    Public ReadOnly Property ShowInvisibleParameter() As Boolean Implements IGUIApplicationArea.ShowInvisibleParameter
        Get
            Return m_bShowInvisibleParameter
        End Get
    End Property

    Public ReadOnly Property ValueImageList() As System.Collections.Hashtable Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIApplicationArea.ValueImageList
        Get
            Return m_ValueImageList
        End Get
    End Property

End Class

''' <summary>
''' Read-only identification header for the GUI: three text lines, plus local and URL paths for the
''' company and device images.
''' </summary>
<ComVisible(False)> _
Friend Class CGUIIdentificationData
    Implements IGUIIdentificationData

    Private m_strLinesText() As String = Nothing
    Private m_strCompanyImagePath As String = String.Empty
    Private m_strDeviceImagePath As String = String.Empty
    Private m_strCompanyImageUrlPath As String = String.Empty
    Private m_strDeviceImageUrlPath As String = String.Empty

    Public Sub New(ByVal astrLine1Text As String, ByVal astrLine2Text As String, ByVal astrLine3Text As String, ByVal astrCompanyImagePath As String, ByVal astrDeviceImagePath As String, ByVal astrCompanyImageUrlPath As String, ByVal astrDeviceImageUrlPath As String)
        MyBase.New()
        ' The three lines are kept in one array, so Line1Text to Line3Text read indices 0 to 2;
        ' Nothing values are stored as given.
        m_strLinesText = New String() {astrLine1Text, astrLine2Text, astrLine3Text}
        m_strCompanyImagePath = astrCompanyImagePath
        m_strDeviceImagePath = astrDeviceImagePath
        m_strCompanyImageUrlPath = astrCompanyImageUrlPath
        m_strDeviceImageUrlPath = astrDeviceImageUrlPath
    End Sub

    Public ReadOnly Property Line1Text() As String Implements IGUIIdentificationData.Line1Text
        Get
            Return m_strLinesText(0)
        End Get
    End Property

    Public ReadOnly Property Line2Text() As String Implements IGUIIdentificationData.Line2Text
        Get
            Return m_strLinesText(1)
        End Get
    End Property

    Public ReadOnly Property Line3Text() As String Implements IGUIIdentificationData.Line3Text
        Get
            Return m_strLinesText(2)
        End Get
    End Property

    Public ReadOnly Property CompanyImagePath() As String Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIIdentificationData.CompanyImagePath
        Get
            Return m_strCompanyImagePath
        End Get
    End Property

    Public ReadOnly Property DeviceImagePath() As String Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIIdentificationData.DeviceImagePath
        Get
            Return m_strDeviceImagePath
        End Get
    End Property

    Public ReadOnly Property CompanyImageUrlPath() As String Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIIdentificationData.CompanyImageUrlPath
        Get
            Return m_strCompanyImageUrlPath
        End Get
    End Property

    Public ReadOnly Property DeviceImageUrlPath() As String Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIIdentificationData.DeviceImageUrlPath
        Get
            Return m_strDeviceImageUrlPath
        End Get
    End Property

End Class

''' <summary>
''' Mutable record tying a client's invoke id to its progress callback; AuditTrailText and
''' ServerInvokeId are not set by the constructor and start empty.
''' </summary>
<ComVisible(False)> _
Friend Class CClientTransaction

#Region " Variables "

    Public ClientInvokeId As String = String.Empty
    Public Client As IRTProgress = Nothing
    Public AuditTrailText As String = String.Empty

    Public ServerInvokeId As String = String.Empty
#End Region

    Public Sub New(ByVal aClientInvokeId As String, ByVal aClient As IRTProgress)
        MyBase.New()
        ClientInvokeId = aClientInvokeId
        Client = aClient
    End Sub

End Class
