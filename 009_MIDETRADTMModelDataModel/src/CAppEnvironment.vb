Imports System.Windows.Forms
Imports LANTAVIA.Libraries.EventLog
Imports MIDETRA.DTM.PrivateFunctions

''' <summary>
''' The environment that the data model and its private functions run in: paths, language, user
''' level, the communication of the data server and the event log. The host derives from it
''' (002 CDtmAppEnvironment) and gives paths, messages and configuration values; each sub-server
''' works on a clone bound to its own communication.
''' </summary>
Public MustInherit Class CAppEnvironment
    Implements IAppEnvironment

    Private m_Communication As ICommunication = Nothing
    Private m_EventLog As IEventLog = Nothing
    Private m_bEventLogCreated As Boolean = False
    Private m_nUserLevel As Integer = 0
    Private m_strLanguage As String = String.Empty
    Private m_CurrentAction As TCurrentAction = 0

    Protected Sub New()
    End Sub

    ''' <summary>
    ''' The clone keeps user level, language and event log of its source and takes aServer as its
    ''' communication.
    ''' </summary>
    Protected Sub New(ByVal aEnvironment As CAppEnvironment, ByVal aServer As ICommunication)
        m_Communication = aServer
        m_EventLog = aEnvironment.m_EventLog
        m_bEventLogCreated = aEnvironment.m_bEventLogCreated
        m_nUserLevel = aEnvironment.m_nUserLevel
        m_strLanguage = aEnvironment.m_strLanguage
    End Sub

    Public MustOverride Function Clone(ByVal aServer As ICommunication) As CAppEnvironment

#Region "Overridables"
    ''' <summary>
    ''' Called once, on the first access to EventLog. Nothing means no event log.
    ''' </summary>
    Public Overridable Function CreateEventLog() As IEventLog
        Return Nothing
    End Function

    ''' <summary>
    ''' Name of the assembly that the private functions see as the calling application.
    ''' </summary>
    Public Overridable ReadOnly Property MainAssemblyName() As String
        Get
            Return System.Reflection.Assembly.GetExecutingAssembly.GetName.Name
        End Get
    End Property

    Public Overridable Sub LogErrorMessage(ByVal aMsgText As String)
        CTraceLog.TraceErrorCC(EventLog, "{0}", aMsgText)
    End Sub

    Public Overridable ReadOnly Property AppPath() As String Implements IAppEnvironment.AppPath
        Get
            Return System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location)
        End Get
    End Property

    Public Overridable ReadOnly Property AppropriateGuiLabel() As String Implements IAppEnvironment.AppropriateGuiLabel
        Get
            Return String.Empty
        End Get
    End Property

    Public Overridable ReadOnly Property ApplicationRemoteControl() As IApplicationRemoteControl Implements IAppEnvironment.ApplicationRemoteControl
        Get
            Return Nothing
        End Get
    End Property

    Public Overridable Function GetObjectFromToken(ByVal a_strToken As String) As Object Implements IAppEnvironment.GetObjectFromToken
        Return Nothing
    End Function

    Public Overridable Function GetConfigValue(ByVal astrKey As String, ByVal aDefaultValue As Object) As Object Implements IAppEnvironment.GetConfigValue
        Return aDefaultValue
    End Function

    Public Overridable ReadOnly Property OperationPhase() As TOperationPhase Implements IAppEnvironment.OperationPhase
        Get
            Return TOperationPhase.opNone
        End Get
    End Property

    Public Overridable ReadOnly Property PrivateDialogEnabled() As Boolean Implements IAppEnvironment.PrivateDialogEnabled
        Get
            Return True
        End Get
    End Property

    Public Overridable Function ShowMessage(ByVal a_strMessage As String, ByVal a_strCaption As String, ByVal a_buttons As MessageBoxButtons, _
                                            ByVal a_Icon As MessageBoxIcon, ByVal a_defaultButton As MessageBoxDefaultButton) As DialogResult Implements IAppEnvironment.ShowMessage
        Return MessageBox.Show(a_strMessage, a_strCaption, a_buttons, a_Icon, a_defaultButton)
    End Function

    Public Overridable ReadOnly Property SystemTag() As String Implements IAppEnvironment.SystemTag
        Get
            Return String.Empty
        End Get
    End Property

    Public Overridable ReadOnly Property VersionInformationName() As String Implements IAppEnvironment.VersionInformationName
        Get
            Return MainAssemblyName
        End Get
    End Property
#End Region

#Region "State"
    Public ReadOnly Property EventLog() As IEventLog
        Get
            If Not m_bEventLogCreated Then
                m_EventLog = CreateEventLog()
                m_bEventLogCreated = True
            End If
            Return m_EventLog
        End Get
    End Property

    Public Overridable ReadOnly Property Communication() As ICommunication Implements IAppEnvironment.Communication
        Get
            Return m_Communication
        End Get
    End Property

    Public Sub SetCommunication(ByVal aCommunication As ICommunication)
        m_Communication = aCommunication
    End Sub

    Public Overridable Property UserLevel() As Integer Implements IAppEnvironment.UserLevel
        Get
            Return m_nUserLevel
        End Get
        Set(ByVal value As Integer)
            m_nUserLevel = value
        End Set
    End Property

    Public Overridable Property Language() As String Implements IAppEnvironment.Language
        Get
            Return m_strLanguage
        End Get
        Set(ByVal value As String)
            m_strLanguage = value
        End Set
    End Property

    Public Property CurrentAction() As TCurrentAction Implements IAppEnvironment.CurrentAction
        Get
            Return m_CurrentAction
        End Get
        Set(ByVal value As TCurrentAction)
            m_CurrentAction = value
        End Set
    End Property

    ''' <summary>
    ''' Sets CurrentAction for a call of a private function in the given action: a device read
    ''' is READ_DEVICE, a write or an update from or to the device is eMachineAction, anything
    ''' else none.
    ''' </summary>
    Public Sub SetCurrentAction(ByVal aAction As CCallContext.eAction)
        Select Case aAction
            Case CCallContext.eAction.aaReadDevice, CCallContext.eAction.acReadFromOnline
                m_CurrentAction = TCurrentAction.READ_DEVICE
            Case CCallContext.eAction.aaWriteDevice, CCallContext.eAction.acWriteToOnline, CCallContext.eAction.acTotalWrite
                m_CurrentAction = TCurrentAction.eMachineAction
            Case Else
                m_CurrentAction = 0
        End Select
    End Sub
#End Region

End Class
