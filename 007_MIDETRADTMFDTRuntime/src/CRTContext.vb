Imports System.Windows.Forms
Imports MIDETRA.DTM.Global.Tracing

''' <summary>
''' The hub of a DTM instance: it holds the runtime objects (XML helpers, tracer, container and
''' communication, data state, device information, parameters, audit trail, user) and the
''' instance's environment (system tag, language, GUI label). Every runtime object reaches the
''' others through it.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CRTContext

    Private m_DtmInterface As CRTDtmInterface
    Private ReadOnly m_Tracer As CMethodTracer
    Private ReadOnly m_XmlHelpers As CRTXmlHelpers
    Private m_FDTContainer As CRTFdtContainerInterface
    Private ReadOnly m_Communicator As CRTCommunicator
    Private m_DataModel As IRTDataModel
    Private m_FunctionMan As CRTFunctionMan
    Private m_OnlineParameters As CRTOnlineParameters
    Private ReadOnly m_DtmDataState As CRTDtmDataState
    Private ReadOnly m_DtmDeviceInfo As CRTDtmInit
    Private ReadOnly m_DtmParameters As CRTDtmParameters
    Private ReadOnly m_AuditTrail As CRTAuditTrail
    Private ReadOnly m_UserInformation As CRTUserInformation
    Private ReadOnly m_PersistMan As CRTPersistMan
    Private m_Translator As IRTTranslator
    Private m_SystemTag As String = String.Empty
    Private m_SystemGuiLabel As String = String.Empty
    Private m_CurrentLanguageId As Integer = System.Globalization.CultureInfo.CurrentUICulture.LCID
    Private m_bPrivateDialogEnabled As Boolean = True
    Private m_bAsyncSaveBehavior As Boolean = False
    Private m_bAcceptCommRequestWhileGoingOffline As Boolean = True

    ''' <summary>Category of the runtime's own texts in the translator's dictionary.</summary>
    Public Const RUNTIME_DICTIONARY_CATEGORY As String = "Runtime"

    Public Sub New()
        m_Tracer = New CMethodTracer(Nothing)
        m_XmlHelpers = New CRTXmlHelpers
        m_FDTContainer = New CRTFdtContainerInterface(Me)
        m_Communicator = New CRTCommunicator(Me)
        m_DtmDataState = New CRTDtmDataState(Me)
        m_DtmDeviceInfo = New CRTDtmInit
        m_DtmParameters = New CRTDtmParameters
        m_AuditTrail = New CRTAuditTrail(Me)
        m_UserInformation = New CRTUserInformation
        m_PersistMan = New CRTPersistMan(Me)
        ' The device information is stored first, so it is read before the objects that need it.
        m_DtmDataState.RegisterPersistObject(m_DtmDeviceInfo, "DTMDeviceInfo")
        m_DtmDataState.RegisterPersistObject(m_PersistMan, "PersistMan")
    End Sub

#Region "Runtime objects"

    ''' <summary>The FDT-facing DTM object of this instance.</summary>
    Public Property DtmInterface() As CRTDtmInterface
        Get
            Return m_DtmInterface
        End Get
        Set(ByVal value As CRTDtmInterface)
            m_DtmInterface = value
        End Set
    End Property

    Public ReadOnly Property Tracer() As CMethodTracer
        Get
            Return m_Tracer
        End Get
    End Property

    Public ReadOnly Property XmlHelpers() As CRTXmlHelpers
        Get
            Return m_XmlHelpers
        End Get
    End Property

    Public Property FDTContainer() As CRTFdtContainerInterface
        Get
            Return m_FDTContainer
        End Get
        Set(ByVal value As CRTFdtContainerInterface)
            ' The frame's container object moves to the new wrapper.
            If value IsNot Nothing AndAlso m_FDTContainer IsNot Nothing AndAlso value.FdtContainer Is Nothing Then
                value.FdtContainer = m_FDTContainer.FdtContainer
            End If
            m_FDTContainer = value
        End Set
    End Property

    Public ReadOnly Property Communicator() As CRTCommunicator
        Get
            Return m_Communicator
        End Get
    End Property

    ''' <summary>The data model of the device; Nothing until the DTM has created it.</summary>
    Public Property DataModel() As IRTDataModel
        Get
            Return m_DataModel
        End Get
        Set(ByVal value As IRTDataModel)
            m_DataModel = value
        End Set
    End Property

    Public Property FunctionMan() As CRTFunctionMan
        Get
            Return m_FunctionMan
        End Get
        Set(ByVal value As CRTFunctionMan)
            m_FunctionMan = value
        End Set
    End Property

    ''' <summary>The upload/download transaction of the instance, made on first use.</summary>
    Public ReadOnly Property OnlineParameters() As CRTOnlineParameters
        Get
            If m_OnlineParameters Is Nothing Then m_OnlineParameters = New CRTOnlineParameters(Me)
            Return m_OnlineParameters
        End Get
    End Property

    Public ReadOnly Property DtmDataState() As CRTDtmDataState
        Get
            Return m_DtmDataState
        End Get
    End Property

    ''' <summary>The device type of the instance (from InitNew or the stored data set).</summary>
    Public ReadOnly Property DtmDeviceInfo() As CRTDtmInit
        Get
            Return m_DtmDeviceInfo
        End Get
    End Property

    Public ReadOnly Property DtmParameters() As CRTDtmParameters
        Get
            Return m_DtmParameters
        End Get
    End Property

    Public ReadOnly Property AuditTrail() As CRTAuditTrail
        Get
            Return m_AuditTrail
        End Get
    End Property

    Public ReadOnly Property UserInformation() As CRTUserInformation
        Get
            Return m_UserInformation
        End Get
    End Property

    ''' <summary>Named values of the instance stored with its data set.</summary>
    Public ReadOnly Property PersistMan() As CRTPersistMan
        Get
            Return m_PersistMan
        End Get
    End Property

    Public Property Translator() As IRTTranslator
        Get
            Return m_Translator
        End Get
        Set(ByVal value As IRTTranslator)
            m_Translator = value
        End Set
    End Property

#End Region

#Region "Environment"

    Public Property SystemTag() As String
        Get
            Return m_SystemTag
        End Get
        Set(ByVal value As String)
            m_SystemTag = CRTConvStr.NothingToEmptyString(value)
        End Set
    End Property

    ''' <summary>The label the frame shows for the instance (FDT 1.2.1); may be empty.</summary>
    Public Property SystemGuiLabel() As String
        Get
            Return m_SystemGuiLabel
        End Get
        Set(ByVal value As String)
            m_SystemGuiLabel = CRTConvStr.NothingToEmptyString(value)
        End Set
    End Property

    Public Property CurrentLanguageId() As Integer
        Get
            Return m_CurrentLanguageId
        End Get
        Set(ByVal value As Integer)
            m_CurrentLanguageId = value
        End Set
    End Property

    ''' <summary>False when the DTM must not open dialogs of its own (file dialogs).</summary>
    Public Property PrivateDialogEnabled() As Boolean
        Get
            Return m_bPrivateDialogEnabled
        End Get
        Set(ByVal value As Boolean)
            m_bPrivateDialogEnabled = value
        End Set
    End Property

    Public Property AsyncSaveBehavior() As Boolean
        Get
            Return m_bAsyncSaveBehavior
        End Get
        Set(ByVal value As Boolean)
            m_bAsyncSaveBehavior = value
        End Set
    End Property

    Public Property AcceptCommRequestWhileGoingOffline() As Boolean
        Get
            Return m_bAcceptCommRequestWhileGoingOffline
        End Get
        Set(ByVal value As Boolean)
            m_bAcceptCommRequestWhileGoingOffline = value
        End Set
    End Property

    ''' <summary>The frame's GUI label, else the system tag.</summary>
    Public Function GetAppropriateGuiLabel() As String
        If m_SystemGuiLabel.Length > 0 Then Return m_SystemGuiLabel
        Return m_SystemTag
    End Function

#End Region

#Region "Messages"

    ''' <summary>
    ''' The runtime text for a key from the translator (category Runtime); the key itself when
    ''' there is no translator or no entry.
    ''' </summary>
    Public Function GetRuntimeDictionaryMessage(ByVal aKey As String) As String
        Dim Text As String = Nothing
        If m_Translator IsNot Nothing AndAlso m_Translator.GetTextEntry(RUNTIME_DICTIONARY_CATEGORY, aKey, Nothing, Text) AndAlso Text IsNot Nothing Then
            Return Text
        End If
        Return aKey
    End Function

    ''' <summary>
    ''' Unless errors are not to be logged, hands the message to the frame's error output. It
    ''' traces nothing itself: the DTM's trace service forwards its warnings and errors here.
    ''' </summary>
    Public Sub LogErrorMessage(ByVal aMessage As String)
        If m_FDTContainer IsNot Nothing AndAlso m_FDTContainer.LogErrorsMode <> CRTFdtContainerInterface.RTLogErrorsMode.lemOff Then
            m_FDTContainer.OnErrorMessage(m_SystemTag, aMessage)
        End If
    End Sub

    ''' <summary>
    ''' Shows a message box titled with the GUI label (unless a title is given) and returns the
    ''' user's answer. With a help file the box offers its help.
    ''' </summary>
    Public Function DisplayMessage(ByVal aText As String, _
                                   Optional ByVal aTitle As String = Nothing, _
                                   Optional ByVal aButtons As MessageBoxButtons = MessageBoxButtons.OK, _
                                   Optional ByVal aIcon As MessageBoxIcon = MessageBoxIcon.Exclamation, _
                                   Optional ByVal aDefButton As MessageBoxDefaultButton = MessageBoxDefaultButton.Button1, _
                                   Optional ByVal aHelpFile As String = Nothing, _
                                   Optional ByVal aHelpContext As String = Nothing) As DialogResult
        If String.IsNullOrEmpty(aTitle) Then aTitle = GetAppropriateGuiLabel()
        m_Tracer.ReportMessage(aText, ITracer.RTSeverity.Information)
        If String.IsNullOrEmpty(aHelpFile) Then
            Return MessageBox.Show(aText, aTitle, aButtons, aIcon, aDefButton)
        End If
        Return MessageBox.Show(aText, aTitle, aButtons, aIcon, aDefButton, 0, aHelpFile, CRTConvStr.NothingToEmptyString(aHelpContext))
    End Function

#End Region

#Region "Shared"

    ''' <summary>A new invoke id (a GUID in braces).</summary>
    Public Shared Function CreateInvokeId() As String
        Return Guid.NewGuid().ToString("B").ToUpperInvariant()
    End Function

    ''' <summary>
    ''' True when both strings name the same GUID, whatever the case and braces; strings that are
    ''' no GUID must be equal ignoring case. Nothing counts as "".
    ''' </summary>
    Public Shared Function GuidStringsMatch(ByVal aFirst As String, ByVal aSecond As String) As Boolean
        Dim First As String = CRTConvStr.NothingToEmptyString(aFirst).Trim()
        Dim Second As String = CRTConvStr.NothingToEmptyString(aSecond).Trim()
        Dim FirstGuid As Guid, SecondGuid As Guid
        If Guid.TryParse(First, FirstGuid) AndAlso Guid.TryParse(Second, SecondGuid) Then
            Return FirstGuid = SecondGuid
        End If
        Return String.Equals(First, Second, StringComparison.OrdinalIgnoreCase)
    End Function

#End Region

End Class
