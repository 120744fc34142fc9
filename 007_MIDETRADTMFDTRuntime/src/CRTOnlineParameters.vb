' Runs parameter upload, download and their validation variants as a transaction group.
' DownloadRequest and UploadRequest go through RequestUpDownload, which loads the command list,
' starts execution, and records the active FDT invoke id and transaction state. Progress callbacks
' raise a single Started event per invoke id and pass the percentage to the container. When
' processing finishes, OnProcessFinished takes the end-process locks and, if there is no
' originator, calls EndProcess. EndProcess writes the audit trail, reports the result through
' FinishFDTOnlineProcess and DTM events, and releases the locks. CancelUpDownload unwinds the same
' state early. The methods that read or change this shared state take m_CommLock.
Option Strict On

Imports System.Diagnostics.CodeAnalysis

<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CRTOnlineParameters
    Inherits CRTTransactionGroup

    ''' <summary>
    ''' There are five distinct values. The second set of names are aliases with the same numbers.
    ''' For example, Validating equals otsUploadValidating and DevCheck equals
    ''' otsDownloadValidating, so comparisons treat each pair identically.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Enum RTOnlineTransactionState
        otsNone
        otsUploading
        otsDownloading
        otsUploadValidating
        otsDownloadValidating
        ' Other spellings of the same states.
        Idle = otsNone
        Uploading = otsUploading
        Downloading = otsDownloading
        Validating = otsUploadValidating
        DevCheck = otsDownloadValidating
    End Enum

    Private m_OnlineTransactionState As RTOnlineTransactionState
    Private m_ProgressTitle As String
    Private m_FDTInvokeId As String
    ''' <summary>
    ''' Holds the invoke id for which a Started DTM event has already been raised, so the 0%
    ''' progress callback announces each invoke id only once.
    ''' </summary>
    Private m_LastStartedFDTInvokeId As String
    ''' <summary>
    ''' These two flags record what SetEndProcessLock actually acquired, so ReleaseEndProcessLock
    ''' gives back exactly that: the data lock and the held connection.
    ''' </summary>
    Private m_bEndProcessLock As Boolean = False
    Private m_bEndProcessKeepCommOpen As Boolean = False
    ''' <summary>
    ''' Holds the id returned by AuditTrail.StartSequence. RequestUpDownload starts a new sequence
    ''' only while this is empty.
    ''' </summary>
    Private m_AuditTrailId As String = String.Empty

    ''' <summary>
    ''' Every public entry point and callback that touches the state fields takes this lock. Nested
    ''' calls on the same thread, such as EndProcess from RequestUpDownload or OnProcessFinished,
    ''' re-enter it because SyncLock uses a reentrant monitor.
    ''' </summary>
    Private m_CommLock As Object = New Object


    Public Sub New(ByVal aRTContext As CRTContext)
        MyBase.New(aRTContext)
        m_OnlineTransactionState = RTOnlineTransactionState.otsNone
        m_ProgressTitle = ""
        m_FDTInvokeId = ""
        m_LastStartedFDTInvokeId = ""
    End Sub


    ''' <summary>
    ''' Acts only while the inherited IsExecuting is still true. It keeps an already connected
    ''' communicator open when OpenConnection succeeds, and it locks the data set when HaveLocked
    ''' and LockData both return true. Each flag is set at most once, so repeated calls take nothing
    ''' twice.
    ''' </summary>
    Private Sub SetEndProcessLock()
        If IsExecuting Then
            If Not m_bEndProcessKeepCommOpen Then
                With RTContext.Communicator
                    If .IsConnected Then
                        If .OpenConnection Then
                            m_bEndProcessKeepCommOpen = True
                        End If
                    End If
                End With
            End If
            If Not m_bEndProcessLock Then
                With RTContext.DtmDataState
                    If .HaveLocked AndAlso .LockData Then
                        m_bEndProcessLock = True
                    End If
                End With
            End If
        End If
    End Sub

    ''' <summary>
    ''' Releases in reverse order of need: first the data lock, then the connection. Each flag is
    ''' cleared first, so a second call does nothing.
    ''' </summary>
    Private Sub ReleaseEndProcessLock()
        If m_bEndProcessLock Then
            m_bEndProcessLock = False
            RTContext.DtmDataState.UnlockData()
        End If
        If m_bEndProcessKeepCommOpen Then
            m_bEndProcessKeepCommOpen = False
            RTContext.Communicator.ReleaseConnection()
        End If
    End Sub


    ''' <summary>
    ''' Returns tgsRepeatedExecErr at once if the group is already executing. Otherwise the start is
    ''' tried at most twice. After a failed attempt, when tryCount is below 2 and the connection is
    ''' connected and valid, communication is aborted and the loop runs again. For example, attempt
    ''' 1 fails, so it aborts and retries; attempt 2 (tryCount 2) fails and returns that failure.
    ''' </summary>
    Public Function RequestUpDownload(ByVal aFDTInvokeId As String, _
                                      ByVal aCommandList As Comm.IRTCommandList, _
                                      ByVal aDownload As Boolean, _
                                      ByVal aValidation As Boolean, _
                                      ByVal aDisplayProgress As Boolean, _
                                      ByVal aOriginator As IRTProgress, _
                                      ByVal aExtraData As Object) _
                                      As CRTTransactionGroup.RTTransactionGroupStatus
        Dim result As RTTransactionGroupStatus
        SyncLock m_CommLock
            If IsExecuting Then
                Return RTTransactionGroupStatus.tgsRepeatedExecErr
            End If
            ' A different invoke id means a previous transaction may be finished but not yet
            ' ended. EndProcess closes it first. It does nothing if that transaction is still
            ' executing or if no transaction is active.
            If aFDTInvokeId <> m_FDTInvokeId Then
                ' End previous no end process
                EndProcess(Nothing)
            End If

            Dim tryCount As Integer
            Dim bInvokeFaultHandler As Boolean
            Do
                bInvokeFaultHandler = False
                tryCount += 1

                Dim bStartedTransaction As Boolean
                Dim bStartAuditSequence As Boolean

                With RTContext

                    ' Save current state data
                    Dim prevProgressTitle As String = m_ProgressTitle
                    ' The previous title, state and invoke id are kept so that a failed start
                    ' restores them and leaves the object as it was before the call.
                    Dim prevTransactionState As RTOnlineTransactionState = m_OnlineTransactionState
                    Dim prevFDTInvokeId As String = m_FDTInvokeId

                    ' Validation takes precedence for the title, so a download with validation
                    ' shows the validating message.
                    If aDisplayProgress Then
                        If aValidation Then
                            m_ProgressTitle = .GetRuntimeDictionaryMessage("validating_params")
                        ElseIf aDownload Then
                            m_ProgressTitle = .GetRuntimeDictionaryMessage("downloading_params")
                        Else
                            m_ProgressTitle = .GetRuntimeDictionaryMessage("uploading_params")
                        End If
                    Else
                        m_ProgressTitle = ""
                    End If
                    If aValidation Then
                        If aDownload Then
                            m_OnlineTransactionState = RTOnlineTransactionState.otsDownloadValidating
                        Else
                            m_OnlineTransactionState = RTOnlineTransactionState.otsUploadValidating
                        End If
                    Else
                        If aDownload Then
                            m_OnlineTransactionState = RTOnlineTransactionState.otsDownloading
                        Else
                            m_OnlineTransactionState = RTOnlineTransactionState.otsUploading
                        End If
                    End If

                    ' Old requests are dropped before the new command list is added, so a retry
                    ' never executes leftovers from the failed attempt.
                    RemoveRequests()

                    m_FDTInvokeId = aFDTInvokeId
                    bStartAuditSequence = False
                    result = AddRequests(aCommandList)
                    ' The audit sequence is opened only when the requests were added and no
                    ' sequence id is held. bStartAuditSequence is true only if this call opened
                    ' it, so the started event is written once per fresh sequence. The transaction
                    ' counts as started only if ExecuteRequests returns tgsOK.
                    If result = RTTransactionGroupStatus.tgsOK Then
                        If m_AuditTrailId.Length = 0 Then
                            m_AuditTrailId = .AuditTrail.StartSequence(CStr(IIf(aDownload, "Download", "Upload")), _
                                                                       CRTAuditTrail.RTAuditTrailEventType.attpVariableEvent, _
                                                                       CRTAuditTrail.RTAuditTrailEventTarget.attgDevice)
                            bStartAuditSequence = m_AuditTrailId.Length > 0
                        End If
                        ' start  request
                        result = ExecuteRequests(aOriginator, aExtraData, True, True, True, True, "")
                        bStartedTransaction = (result = RTTransactionGroupStatus.tgsOK)
                    End If
                    If bStartedTransaction Then
                        If bStartAuditSequence Then
                            .AuditTrail.OnEvents(m_AuditTrailId, _
                                                {New CRTAuditTrail.CRTAuditTrailFunctionEvent( _
                                                                .GetRuntimeDictionaryMessage(CStr(IIf(aDownload,
                                                                                                 "download_started",
                                                                                                 "upload_started"))))})
                        End If
                    Else
                        ' On failure, the open audit sequence is ended, the requests are cleared,
                        ' and the saved state is put back before the retry check below.
                        If m_AuditTrailId.Length > 0 Then
                            .AuditTrail.EndSequence(m_AuditTrailId)
                        End If

                        Clear()

                        ' restore state
                        m_OnlineTransactionState = prevTransactionState
                        m_ProgressTitle = prevProgressTitle
                        m_FDTInvokeId = prevFDTInvokeId

                        ' Only the first failure (tryCount 1) on a connected, valid connection
                        ' leads to an abort and one more attempt. Otherwise the loop exits with
                        ' the failing status.
                        With RTContext.Communicator

                            ' abort communication on error
                            If .IsConnected And .ConnectionIsValid AndAlso tryCount < 2 Then
                                .AbortCommunication()
                                bInvokeFaultHandler = True
                            End If
                        End With
                    End If
                End With

            Loop While bInvokeFaultHandler

        End SyncLock

        Return result
    End Function

    ''' <summary>
    ''' Acts only when no invoke id is active or aFDTInvokeId matches it by GuidStringsMatch, and
    ''' returns True in both cases, even with no transfer running. Otherwise it returns False and
    ''' changes nothing. The state is reset and the progress bar sent to 0. Requests are cancelled
    ''' and cleared, the audit sequence gets a cancel event and is ended, and the end-process locks
    ''' are released.
    ''' </summary>
    Public Function CancelUpDownload(ByVal aFDTInvokeId As String) As Boolean
        Dim bResult As Boolean = False

        SyncLock m_CommLock
            If (m_FDTInvokeId = "" Or _
               CRTContext.GuidStringsMatch(m_FDTInvokeId, aFDTInvokeId)) Then

                Dim prevTransactionState As RTOnlineTransactionState
                Dim msgKey As String

                With RTContext
                    ' save old state
                    prevTransactionState = m_OnlineTransactionState

                    ' new state
                    m_OnlineTransactionState = RTOnlineTransactionState.otsNone

                    If m_ProgressTitle <> "" Then
                        .FDTContainer.OnProgress(.SystemTag, m_ProgressTitle, 0, False)
                        m_ProgressTitle = ""
                    End If

                    ' cancel requests
                    CancelRequests()

                    ' remove requests
                    Clear()


                    ' msgKey holds already translated text. Both download states use the download
                    ' wording. Upload and upload validation use the upload wording.
                    If prevTransactionState = RTOnlineTransactionState.otsDownloading Or _
                       prevTransactionState = RTOnlineTransactionState.otsDownloadValidating Then
                        msgKey = .GetRuntimeDictionaryMessage("param_download_canceled")
                    Else
                        msgKey = .GetRuntimeDictionaryMessage("param_upload_canceled")
                    End If
                    If m_AuditTrailId.Length > 0 Then
                        .AuditTrail.OnEvents(m_AuditTrailId, { _
                                    New CRTAuditTrail.CRTAuditTrailFunctionEvent(msgKey)})
                        .AuditTrail.EndSequence(m_AuditTrailId)
                    End If

                    ' Cancel eventually running OnlineAction
                    If m_FDTInvokeId <> "" Then
                        m_FDTInvokeId = ""
                        .LogErrorMessage(msgKey)
                        m_LastStartedFDTInvokeId = ""
                        If prevTransactionState = RTOnlineTransactionState.otsDownloading Or _
                           prevTransactionState = RTOnlineTransactionState.otsDownloadValidating Then
                            .DtmInterface.DtmEvent(CRTDtmInterface.RTDtmEventType.FdtDownloadEnded, False)
                        Else
                            .DtmInterface.DtmEvent(CRTDtmInterface.RTDtmEventType.FdtUploadEnded, False)
                        End If
                    End If

                    ReleaseEndProcessLock()

                    bResult = True
                End With

            End If
        End SyncLock

        Return bResult
    End Function

    ''' <summary>
    ''' Does nothing when the state is otsNone or the invoke id is empty. abSuccess is ByRef and can
    ''' be turned to False: a validation whose communication succeeded still fails when
    ''' abValidationError is Nothing or True. Example: upload validation with abSuccess True and
    ''' abValidationError Nothing logs validation_failed, sets abSuccess False and calls
    ''' OnUploadFinished(id, False).
    ''' </summary>
    Public Sub FinishFDTOnlineProcess(ByVal aFDTInvokeId As String, _
                                      ByVal aTransactionState As RTOnlineTransactionState, _
                                      ByVal abValidationError As Object, _
                                      ByRef abSuccess As Boolean)


        SyncLock m_CommLock

            If aTransactionState <> RTOnlineTransactionState.otsNone AndAlso _
                aFDTInvokeId <> "" Then
                With RTContext
                    Dim bIsValidation As Boolean = (aTransactionState = RTOnlineTransactionState.otsUploadValidating Or _
                                                    aTransactionState = RTOnlineTransactionState.otsDownloadValidating)
                    Dim msgKey As String = Nothing


                    ' A communication failure picks its message by state. Upload validation and
                    ' download validation share one key. The plain upload key covers every
                    ' non-download state that reaches this branch.
                    If Not abSuccess Then
                        If bIsValidation Then
                            msgKey = "comm_err_at_device_validation"
                        Else
                            If aTransactionState = RTOnlineTransactionState.otsDownloading Then
                                msgKey = "comm_err_at_param_download"
                            Else
                                msgKey = "comm_err_at_param_upload"
                            End If
                        End If
                        msgKey = .GetRuntimeDictionaryMessage(msgKey)
                    ElseIf bIsValidation Then
                        If abValidationError Is Nothing OrElse CBool(abValidationError) Then
                            abSuccess = False
                            msgKey = .GetRuntimeDictionaryMessage("validation_failed")
                        End If
                    End If
                    If msgKey IsNot Nothing Then
                        .LogErrorMessage(msgKey & Environment.NewLine & Environment.NewLine & _
                                         .GetRuntimeDictionaryMessage("comm_recover_hint"))
                    End If

                    ' Only a successful non-validation transfer marks the data set as fully
                    ' loaded. A validation leaves DataSetState untouched even on success.
                    If abSuccess And Not bIsValidation Then
                        .DtmDataState.DataSetState = CRTDtmDataState.RTDtmDataSetState.dssAllDataLoaded
                    End If

                    ' Both download states report through OnDownloadFinished. Upload and upload
                    ' validation report through OnUploadFinished.
                    If aTransactionState = RTOnlineTransactionState.otsDownloading Or _
                       aTransactionState = RTOnlineTransactionState.otsDownloadValidating Then
                        .FDTContainer.OnDownloadFinished(aFDTInvokeId, abSuccess)
                    Else
                        .FDTContainer.OnUploadFinished(aFDTInvokeId, abSuccess)
                    End If

                End With
            End If
        End SyncLock

    End Sub

    ''' <summary>
    ''' Ends the current transaction only when one is active and no longer executing. Success is
    ''' taken from the inherited LastResultStatus. The progress bar is sent to 100, the audit
    ''' sequence gets a result event and is ended, and the container and DTM are notified. The
    ''' end-process locks are released on every call, even when nothing was ended.
    ''' </summary>
    Public Sub EndProcess(ByVal abValidationError As Object)
        Dim result As RTTransactionGroupStatus
        Dim prevFDTInvokeId As String
        Dim prevTransactionState As RTOnlineTransactionState

        SyncLock m_CommLock
            If m_OnlineTransactionState <> RTOnlineTransactionState.otsNone AndAlso _
                Not IsExecuting Then

                With RTContext
                    ' save old state
                    prevTransactionState = m_OnlineTransactionState
                    result = LastResultStatus

                    ' new state
                    m_OnlineTransactionState = RTOnlineTransactionState.otsNone

                    If m_ProgressTitle <> "" Then
                        .FDTContainer.OnProgress(.SystemTag, m_ProgressTitle, 100, False)
                        m_ProgressTitle = ""
                    End If

                    ' remove request
                    Clear()

                    Dim bSuccess As Boolean = (result = RTTransactionGroupStatus.tgsOK)

                    ' Trail
                    If m_AuditTrailId.Length > 0 Then
                        Dim msgKey As String = String.Empty
                        ' The audit text depends on the previous state and the result. Validation
                        ' reports a communication error or validation_failed. Download and upload
                        ' each report their own error or finished message.
                        If prevTransactionState = RTOnlineTransactionState.otsUploadValidating Or _
                           prevTransactionState = RTOnlineTransactionState.otsDownloadValidating Then
                            If Not bSuccess Then
                                msgKey = "comm_err_at_device_validation"
                            ElseIf abValidationError Is Nothing OrElse CBool(abValidationError) Then
                                msgKey = "validation_failed"
                            End If
                        ElseIf prevTransactionState = RTOnlineTransactionState.otsDownloading Then
                            If Not bSuccess Then
                                msgKey = "comm_err_at_param_download"
                            Else
                                msgKey = "download_finished"
                            End If
                        Else
                            If Not bSuccess Then
                                msgKey = "comm_err_at_param_upload"
                            Else
                                msgKey = "upload_finished"
                            End If
                        End If
                        .AuditTrail.OnEvents(m_AuditTrailId, _
                                    {New CRTAuditTrail.CRTAuditTrailFunctionEvent( _
                                                .GetRuntimeDictionaryMessage(msgKey))})
                        .AuditTrail.EndSequence(m_AuditTrailId)
                    End If

                    ' Cancel eventually running OnlineAction
                    If m_FDTInvokeId <> "" Then
                        prevFDTInvokeId = m_FDTInvokeId
                        m_FDTInvokeId = ""
                        FinishFDTOnlineProcess(prevFDTInvokeId, _
                                               prevTransactionState, abValidationError, _
                                               bSuccess)
                        m_LastStartedFDTInvokeId = ""
                        If prevTransactionState = RTOnlineTransactionState.otsDownloading Or _
                           prevTransactionState = RTOnlineTransactionState.otsDownloadValidating Then
                            .DtmInterface.DtmEvent(CRTDtmInterface.RTDtmEventType.FdtDownloadEnded, bSuccess)
                        Else
                            .DtmInterface.DtmEvent(CRTDtmInterface.RTDtmEventType.FdtUploadEnded, bSuccess)
                        End If
                    End If
                End With
            End If
            ' This sits outside the If, so locks taken by SetEndProcessLock are dropped even when
            ' there was no transaction left to end.
            ReleaseEndProcessLock()
        End SyncLock
    End Sub


    ''' <summary>
    ''' Refuses to start when the data set is dssInvalidModified or dssZombie, logging that message
    ''' and returning False. Otherwise it requests a download and returns True only for tgsOK.
    ''' </summary>
    Public Function DownloadRequest(ByVal aFDTInvokeId As String, _
                                    ByVal aCommandList As Comm.IRTCommandList, _
                                    ByVal aValidation As Boolean, _
                                    Optional ByVal aDisplayProgress As Boolean = True, _
                                    Optional ByVal aOriginator As IRTProgress = Nothing, _
                                    Optional ByVal aExtraData As Object = Nothing) As Boolean

        Dim bResult As Boolean

        With RTContext
            Select Case .DtmDataState.DataSetState
                Case CRTDtmDataState.RTDtmDataSetState.dssInvalidModified, _
                     CRTDtmDataState.RTDtmDataSetState.dssZombie
                    bResult = False
                    .LogErrorMessage(.GetRuntimeDictionaryMessage("cannot_start_incon_param_download"))
                Case Else
                    Dim result As CRTTransactionGroup.RTTransactionGroupStatus = RequestUpDownload(aFDTInvokeId, _
                                                                                        aCommandList, _
                                                                                        True, aValidation, _
                                                                                        aDisplayProgress, aOriginator, aExtraData)
                    bResult = (result = CRTTransactionGroup.RTTransactionGroupStatus.tgsOK)
                    ' On failure the message is chosen in order: no first command in the list
                    ' (asked with True), then tgsLockErr, then a general start failure. Messages
                    ' are logged only when this is not a validation request.
                    If Not bResult Then
                        Dim msgKey As String

                        Dim firstCmd As Comm.IRTCommand = Nothing
                        aCommandList.First(firstCmd, True)
                        If firstCmd Is Nothing Then
                            msgKey = .GetRuntimeDictionaryMessage("no_commands_for_param_download")
                        Else
                            If result = CRTTransactionGroup.RTTransactionGroupStatus.tgsLockErr Then
                                msgKey = .GetRuntimeDictionaryMessage("cannot_start_comm_locked_dataset")
                            Else
                                msgKey = .GetRuntimeDictionaryMessage("cannot_start_param_download")
                            End If
                        End If
                        If Not aValidation Then
                            .LogErrorMessage(msgKey)
                        End If
                    End If
            End Select
        End With

        Return bResult
    End Function


    ''' <summary>
    ''' Works like DownloadRequest but has no data set state check, and it queries the command
    ''' list's first command with False.
    ''' </summary>
    Public Function UploadRequest(ByVal aFDTInvokeId As String, _
                                  ByVal aCommandList As Comm.IRTCommandList, _
                                  ByVal aValidation As Boolean, _
                                  Optional ByVal aDisplayProgress As Boolean = True, _
                                  Optional ByVal aOriginator As IRTProgress = Nothing, _
                                  Optional ByVal aExtraData As Object = Nothing) As Boolean

        Dim bResult As Boolean

        With RTContext
            Dim result As CRTTransactionGroup.RTTransactionGroupStatus = RequestUpDownload(aFDTInvokeId, _
                                                                                aCommandList, _
                                                                                False, aValidation, _
                                                                                aDisplayProgress, aOriginator, aExtraData)
            bResult = (result = CRTTransactionGroup.RTTransactionGroupStatus.tgsOK)
            ' The message is chosen in the same order as for downloads: no commands, locked data
            ' set, then general failure. It is logged only outside validation.
            If Not bResult Then
                Dim msgKey As String

                Dim firstCmd As Comm.IRTCommand = Nothing
                aCommandList.First(firstCmd, False)
                If firstCmd Is Nothing Then
                    msgKey = .GetRuntimeDictionaryMessage("no_commands_for_param_upload")
                Else
                    If result = RTTransactionGroupStatus.tgsLockErr Then
                        msgKey = .GetRuntimeDictionaryMessage("cannot_start_comm_locked_dataset")
                    Else
                        msgKey = .GetRuntimeDictionaryMessage("cannot_start_param_upload")
                    End If
                End If
                If Not aValidation Then
                    .LogErrorMessage(msgKey)
                End If
            End If
        End With

        Return bResult
    End Function

    ''' <summary>
    ''' Ignores callbacks for other groups. The locks are taken before the base call, while
    ''' IsExecuting may still hold, because SetEndProcessLock acts only then. Originator is read
    ''' before the base call, and that value decides the next step. Without an originator,
    ''' EndProcess runs here. With one, ending is left to a later EndProcess call.
    ''' </summary>
    Protected Overrides Sub OnProcessFinished( _
                                ByVal aInvokeId As String, _
                                ByVal aExtraData As Object)

        SyncLock m_CommLock
            If IsMyGroupId(aInvokeId) Then
                With RTContext
                    Dim origin As IRTProgress = Originator

                    SetEndProcessLock()
                    MyBase.OnProcessFinished(aInvokeId, aExtraData)
                    If origin Is Nothing Then
                        EndProcess(Nothing)
                    End If

                End With
            End If
        End SyncLock
    End Sub

    Protected Overrides Sub OnProcessProgress(ByVal aInvokeId As String, _
                                              ByVal aPercent As Short, _
                                              ByVal aExtraData As Object)
        SyncLock m_CommLock
            If IsMyGroupId(aInvokeId) Then
                With RTContext
                    ' A 0% callback for an active invoke id not yet announced raises the Started
                    ' event once. Upload and upload validation raise FdtUploadStarted. Every other
                    ' state raises FdtDownloadStarted.
                    If aPercent = 0 AndAlso m_FDTInvokeId <> "" AndAlso m_FDTInvokeId <> m_LastStartedFDTInvokeId Then
                        m_LastStartedFDTInvokeId = m_FDTInvokeId
                        If OnlineTransactionState = RTOnlineTransactionState.otsUploading Or _
                           OnlineTransactionState = RTOnlineTransactionState.otsUploadValidating Then
                            .DtmInterface.DtmEvent(CRTDtmInterface.RTDtmEventType.FdtUploadStarted, Nothing)
                        Else
                            .DtmInterface.DtmEvent(CRTDtmInterface.RTDtmEventType.FdtDownloadStarted, Nothing)
                        End If

                    End If
                    MyBase.OnProcessProgress(aInvokeId, aPercent, aExtraData)
                    ' The container sees progress only when RequestUpDownload set a title, which
                    ' happens when aDisplayProgress was true.
                    If m_ProgressTitle <> "" Then
                        .FDTContainer.OnProgress(.SystemTag, m_ProgressTitle, aPercent, True)
                    End If
                End With
            End If
        End SyncLock
    End Sub


    '
    ' Properties
    '
    Public ReadOnly Property OnlineTransactionState() As RTOnlineTransactionState
        Get
            Return m_OnlineTransactionState
        End Get
    End Property


End Class
