Imports Jigfdt.Fdt100

''' <summary>
''' The DTM's side of the frame's container: every call to the frame goes through here. Without a
''' container (before IDtm.Environment) the requests answer False and the notifications are
''' dropped.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CRTFdtContainerInterface
    Inherits CRTInterfaceWrapper

    ''' <summary>
    ''' How errors are reported: Auto shows them to the user as well as logging them, the others
    ''' log none, only failed accesses, or all of them.
    ''' </summary>
    Public Enum RTLogErrorsMode
        Auto
        lemOff
        lemLogErroneousAccess
        lemLogAll
    End Enum

    ''' <summary>
    ''' Held only through the FdtContainer property; every forwarding method checks it for Nothing
    ''' on each call, so it can be set or replaced at any point without other bookkeeping.
    ''' </summary>
    Private m_FdtContainer As IFdtContainer
    ''' <summary>
    ''' Only stored and returned by LogErrorsMode in this class; a new wrapper starts in Auto.
    ''' </summary>
    Private m_LogErrorsMode As RTLogErrorsMode = RTLogErrorsMode.Auto
    ''' <summary>
    ''' Written only by OnStartTransaction, which overwrites it on each call: a refused start sets
    ''' it, and a later accepted start sets it back to False.
    ''' </summary>
    Private m_bAuditTrailRejected As Boolean = False

    Public Sub New(ByVal aRTContext As CRTContext)
        ' The runtime context goes to the wrapper base; this class itself keeps no other reference
        ' to it.
        MyBase.New(aRTContext)
    End Sub

    ''' <summary>The frame's container object; Nothing until IDtm.Environment.</summary>
    Public Property FdtContainer() As IFdtContainer
        Get
            Return m_FdtContainer
        End Get
        Set(ByVal value As IFdtContainer)
            ' Assigning Nothing again makes every request answer False and drops every
            ' notification.
            m_FdtContainer = value
        End Set
    End Property

    Public Property LogErrorsMode() As RTLogErrorsMode
        Get
            Return m_LogErrorsMode
        End Get
        Set(ByVal value As RTLogErrorsMode)
            m_LogErrorsMode = value
        End Set
    End Property

    ''' <summary>True once the frame has refused to start an audit trail transaction.</summary>
    Public ReadOnly Property AuditTrailRejected() As Boolean
        Get
            Return m_bAuditTrailRejected
        End Get
    End Property

    ''' <summary>
    ''' The only Overridable forwarder here, so a subclass can change how save requests reach the
    ''' frame.
    ''' </summary>
    Public Overridable Function SaveRequest(ByVal aSystemTag As String) As Boolean
        ' No container gives False, the same answer as a refusal by the frame, so callers cannot
        ' tell the two apart from the result.
        If m_FdtContainer Is Nothing Then Return False
        Return m_FdtContainer.SaveRequest(aSystemTag)
    End Function

    Public Function LockDataSet(ByVal aSystemTag As String) As Boolean
        If m_FdtContainer Is Nothing Then Return False
        Return m_FdtContainer.LockDataSet(aSystemTag)
    End Function

    Public Function UnlockDataSet(ByVal aSystemTag As String) As Boolean
        If m_FdtContainer Is Nothing Then Return False
        Return m_FdtContainer.UnlockDataSet(aSystemTag)
    End Function

    Public Sub OnFunctionChanged(ByVal aSystemTag As String)
        ' Notifications have no result, so without a container they vanish with no trace to the
        ' caller.
        If m_FdtContainer IsNot Nothing Then m_FdtContainer.OnFunctionChanged(aSystemTag)
    End Sub

    Public Function CloseActiveXControlRequest(ByVal aInvokeId As String) As Boolean
        If m_FdtContainer Is Nothing Then Return False
        Return m_FdtContainer.CloseActiveXControlRequest(aInvokeId)
    End Function

    Public Sub OnApplicationClosed(ByVal aInvokeId As String)
        If m_FdtContainer IsNot Nothing Then m_FdtContainer.OnApplicationClosed(aInvokeId)
    End Sub

    ''' <summary>
    ''' aSuccess is passed on as given; this wrapper records no outcome of invoked functions.
    ''' </summary>
    Public Sub OnInvokedFunctionFinished(ByVal aInvokeId As String, ByVal aSuccess As Boolean)
        If m_FdtContainer IsNot Nothing Then m_FdtContainer.OnInvokedFunctionFinished(aInvokeId, aSuccess)
    End Sub

    Public Sub OnUploadFinished(ByVal aInvokeId As String, ByVal aSuccess As Boolean)
        If m_FdtContainer IsNot Nothing Then m_FdtContainer.OnUploadFinished(aInvokeId, aSuccess)
    End Sub

    Public Sub OnDownloadFinished(ByVal aInvokeId As String, ByVal aSuccess As Boolean)
        If m_FdtContainer IsNot Nothing Then m_FdtContainer.OnDownloadFinished(aInvokeId, aSuccess)
    End Sub

    ''' <summary>
    ''' aPercent and aShow pass through unchanged; no range check on the percentage happens here.
    ''' </summary>
    Public Sub OnProgress(ByVal aSystemTag As String, ByVal aTitle As String, ByVal aPercent As Short, ByVal aShow As Boolean)
        If m_FdtContainer IsNot Nothing Then m_FdtContainer.OnProgress(aSystemTag, aTitle, aPercent, aShow)
    End Sub

    Public Sub OnErrorMessage(ByVal aSystemTag As String, ByVal aMessage As String)
        If m_FdtContainer IsNot Nothing Then m_FdtContainer.OnErrorMessage(aSystemTag, aMessage)
    End Sub

    ''' <summary>The DTM object of another instance, or Nothing.</summary>
    Public Function GetDtmForSystemTag(ByVal aSystemTag As String) As Object
        ' With no container the result is Nothing, so callers must handle Nothing whether or not a
        ' frame is attached.
        If m_FdtContainer Is Nothing Then Return Nothing
        Return m_FdtContainer.GetDtmForSystemTag(aSystemTag)
    End Function

    Public Function ReleaseDtmForSystemTag(ByVal aSystemTag As String) As Boolean
        If m_FdtContainer Is Nothing Then Return False
        Return m_FdtContainer.ReleaseDtmForSystemTag(aSystemTag)
    End Function

    Public Sub OnAuditTrailEvent(ByVal aSystemTag As String, ByVal aAuditTrailEvent As String)
        If m_FdtContainer IsNot Nothing Then m_FdtContainer.OnAuditTrailEvent(aSystemTag, aAuditTrailEvent)
    End Sub

    ''' <summary>
    ''' Starts the frame's audit trail transaction. A refusal, or no container, marks the audit
    ''' trail as rejected.
    ''' </summary>
    Public Function OnStartTransaction(ByVal aSystemTag As String) As Boolean
        ' AndAlso keeps the frame from being called when there is no container, so bStarted is
        ' False then; e.g. a container whose OnStartTransaction answers True gives bStarted True
        ' and clears the rejected flag.
        Dim bStarted As Boolean = m_FdtContainer IsNot Nothing AndAlso m_FdtContainer.OnStartTransaction(aSystemTag)
        ' Set from every outcome, not only failures, so the flag reflects the most recent start
        ' attempt.
        m_bAuditTrailRejected = Not bStarted
        Return bStarted
    End Function

    ''' <summary>
    ''' Leaves AuditTrailRejected untouched, so ending a transaction keeps what the last start
    ''' attempt recorded.
    ''' </summary>
    Public Function OnEndTransaction(ByVal aSystemTag As String) As Boolean
        If m_FdtContainer Is Nothing Then Return False
        Return m_FdtContainer.OnEndTransaction(aSystemTag)
    End Function

    Public Sub OnItemListResponse(ByVal aInvokeId As String, ByVal aResponse As String)
        ' The response is keyed by invoke id and passed through unchanged; with no container it is
        ' lost.
        If m_FdtContainer IsNot Nothing Then m_FdtContainer.OnItemListResponse(aInvokeId, aResponse)
    End Sub

    Public Sub OnReadResponse(ByVal aInvokeId As String, ByVal aResponse As String)
        If m_FdtContainer IsNot Nothing Then m_FdtContainer.OnReadResponse(aInvokeId, aResponse)
    End Sub

    Public Sub OnWriteResponse(ByVal aInvokeId As String, ByVal aResponse As String)
        If m_FdtContainer IsNot Nothing Then m_FdtContainer.OnWriteResponse(aInvokeId, aResponse)
    End Sub

    Public Sub OnDeviceItemListChanged(ByVal aSystemTag As String)
        If m_FdtContainer IsNot Nothing Then m_FdtContainer.OnDeviceItemListChanged(aSystemTag)
    End Sub

    Public Sub OnInstanceItemListChanged(ByVal aSystemTag As String)
        If m_FdtContainer IsNot Nothing Then m_FdtContainer.OnInstanceItemListChanged(aSystemTag)
    End Sub

End Class
