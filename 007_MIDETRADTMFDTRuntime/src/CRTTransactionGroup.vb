Imports MIDETRA.DTM.FDT.Runtime.Comm

''' <summary>
''' A list of commands executed together through the communicator under one group id. The
''' originator (IRTProgress) hears the progress and the end with the group id and the extra data
''' given to ExecuteRequests.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CRTTransactionGroup

    ''' <summary>
    ''' tgsOK (Succeeded, Done) is a started request or an execution whose every command was
    ''' answered; tgsError (Error) an execution with a failed command; tgsDisturbed (Disturbed) one
    ''' ended by a lost connection. The others are refusals to start.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Enum RTTransactionGroupStatus
        tgsOK = 0
        Succeeded = tgsOK
        Done = tgsOK
        tgsError = 1
        [Error] = tgsError
        tgsDisturbed = 2
        Disturbed = tgsDisturbed
        tgsLockErr = 3
        tgsRepeatedExecErr = 4
        tgsConnectErr = 5
        tgsNoRequests = 6
    End Enum

    Private ReadOnly m_RTContext As CRTContext
    Private m_GroupId As String = String.Empty
    Private m_Transactions As New List(Of CRTTransaction)
    Private m_Originator As IRTProgress
    Private m_ExtraData As Object
    Private m_bExecuting As Boolean = False
    Private m_bAbortOnError As Boolean = False
    Private m_bLockedData As Boolean = False
    Private m_nOpenedConnections As Integer = 0
    Private m_bExecConnection As Boolean = False
    Private m_AuditTrailId As String = String.Empty
    Private m_LastResultStatus As RTTransactionGroupStatus = RTTransactionGroupStatus.tgsOK
    Private ReadOnly m_Finished As New CRTSyncAsync
    Private ReadOnly m_Lock As New Object

    Public Sub New(ByVal aRTContext As CRTContext)
        m_RTContext = aRTContext
        m_GroupId = CRTContext.CreateInvokeId()
    End Sub

    Public ReadOnly Property RTContext() As CRTContext
        Get
            Return m_RTContext
        End Get
    End Property

    Public ReadOnly Property GroupId() As String
        Get
            Return m_GroupId
        End Get
    End Property

    Public Sub AssignGroupId(ByVal aGroupId As String)
        m_GroupId = aGroupId
    End Sub

    Public Function IsMyGroupId(ByVal aId As String) As Boolean
        Return m_GroupId.Length > 0 AndAlso CRTContext.GuidStringsMatch(m_GroupId, aId)
    End Function

    Public ReadOnly Property IsExecuting() As Boolean
        Get
            Return m_bExecuting
        End Get
    End Property

    Public ReadOnly Property Originator() As IRTProgress
        Get
            Return m_Originator
        End Get
    End Property

    Public ReadOnly Property LastResultStatus() As RTTransactionGroupStatus
        Get
            Return m_LastResultStatus
        End Get
    End Property

    Friend ReadOnly Property Transactions() As CRTTransaction()
        Get
            SyncLock m_Lock
                Return m_Transactions.ToArray()
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Opens a connection held by the group until Clear. tgsConnectErr when none can be opened.
    ''' </summary>
    Public Function OpenConnection() As RTTransactionGroupStatus
        If m_RTContext.Communicator.OpenConnection() Then
            m_nOpenedConnections += 1
            Return RTTransactionGroupStatus.tgsOK
        End If
        Return RTTransactionGroupStatus.tgsConnectErr
    End Function

    ''' <summary>
    ''' Adds every command of the list, in the list's order and direction. tgsNoRequests when the
    ''' list holds none, tgsRepeatedExecErr while executing.
    ''' </summary>
    Public Function AddRequests(ByVal aCommandList As IRTCommandList) As RTTransactionGroupStatus
        If m_bExecuting Then Return RTTransactionGroupStatus.tgsRepeatedExecErr
        Dim Command As IRTCommand = Nothing
        Dim Download As Boolean
        Dim nAdded As Integer = 0
        If aCommandList IsNot Nothing Then
            aCommandList.First(Command, Download)
            While Command IsNot Nothing
                SyncLock m_Lock
                    m_Transactions.Add(New CRTTransaction(Me, Command, Download))
                End SyncLock
                nAdded += 1
                aCommandList.NextElement(Command, Download)
            End While
        End If
        If nAdded = 0 Then Return RTTransactionGroupStatus.tgsNoRequests
        Return RTTransactionGroupStatus.tgsOK
    End Function

    ''' <summary>
    ''' Sends the requests. aLockDataSet holds the data set lock and aOpenConnection a connection
    ''' for the execution; aAbortOnError drops the remaining commands after the first failure or
    ''' refusal (a command answered with a CommError) and ends with tgsError;
    ''' a non-empty audit trail text records the execution as one audit sequence. Without aAsync
    ''' the call returns after the end.
    ''' </summary>
    Public Function ExecuteRequests(ByVal aOriginator As IRTProgress, ByVal aExtraData As Object, _
                                    ByVal aAsync As Boolean, ByVal aOpenConnection As Boolean, _
                                    ByVal aLockDataSet As Boolean, ByVal aAbortOnError As Boolean, _
                                    ByVal aAuditTrailText As String) As RTTransactionGroupStatus
        SyncLock m_Lock
            If m_bExecuting Then Return RTTransactionGroupStatus.tgsRepeatedExecErr
            If m_Transactions.Count = 0 Then Return RTTransactionGroupStatus.tgsNoRequests
            If aLockDataSet Then
                If Not m_RTContext.DtmDataState.LockData() Then Return RTTransactionGroupStatus.tgsLockErr
                m_bLockedData = True
            End If
            If aOpenConnection Then
                If Not m_RTContext.Communicator.OpenConnection() Then
                    ReleaseExecutionResources()
                    Return RTTransactionGroupStatus.tgsConnectErr
                End If
                m_bExecConnection = True
            End If
            If Not String.IsNullOrEmpty(aAuditTrailText) Then
                m_AuditTrailId = m_RTContext.AuditTrail.StartSequence(aAuditTrailText, CRTAuditTrail.RTAuditTrailEventType.attpVariableEvent, CRTAuditTrail.RTAuditTrailEventTarget.attgDevice)
            End If
            For Each Transaction As CRTTransaction In m_Transactions
                Transaction.Completed = False
                Transaction.StatusCode = CRTCommPacket.RTCommErrorCode.cecNone
            Next
            m_Originator = aOriginator
            m_ExtraData = aExtraData
            m_bAbortOnError = aAbortOnError
            m_bExecuting = True
        End SyncLock
        m_RTContext.Communicator.ExecuteTransactions(Me)
        If Not aAsync Then m_Finished.WaitWithMessageLoop()
        Return RTTransactionGroupStatus.tgsOK
    End Function

    ''' <summary>
    ''' Stops an execution: the commands not yet answered are dropped and the group ends with
    ''' tgsError.
    ''' </summary>
    Public Sub CancelRequests()
        If Not m_bExecuting Then Return
        m_RTContext.Communicator.CancelTransactions(Me)
        Finish(RTTransactionGroupStatus.tgsError)
    End Sub

    ''' <summary>Drops the commands (not while executing).</summary>
    Public Sub RemoveRequests()
        If m_bExecuting Then Return
        SyncLock m_Lock
            m_Transactions.Clear()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Drops the commands, the connection opened by OpenConnection and the originator. The group
    ''' id stays.
    ''' </summary>
    Public Sub Clear()
        If m_bExecuting Then CancelRequests()
        RemoveRequests()
        While m_nOpenedConnections > 0
            m_nOpenedConnections -= 1
            m_RTContext.Communicator.ReleaseConnection()
        End While
        m_Originator = Nothing
        m_ExtraData = Nothing
    End Sub

    ''' <summary>
    ''' Called by the communicator for each answered (or failed) transaction: reports progress
    ''' and ends the group after the last one, or after the first failure with aAbortOnError.
    ''' </summary>
    Friend Sub TransactionCompleted(ByVal aTransaction As CRTTransaction)
        If Not m_bExecuting Then Return
        Dim nDone As Integer = 0, nTotal As Integer
        Dim bAnyError As Boolean = False, bDisturbed As Boolean = False
        SyncLock m_Lock
            nTotal = m_Transactions.Count
            For Each Transaction As CRTTransaction In m_Transactions
                If Transaction.Completed Then
                    nDone += 1
                    If Transaction.StatusCode <> CRTCommPacket.RTCommErrorCode.cecNone Then
                        bAnyError = True
                        If Transaction.IsConnectionError Then bDisturbed = True
                    ElseIf m_bAbortOnError AndAlso Transaction.Command.CommError <> CRTCommPacket.RTCommErrorCode.cecNone Then
                        ' The device answered and refused the command.
                        bAnyError = True
                    End If
                End If
            Next
        End SyncLock
        Dim bEnd As Boolean = nDone >= nTotal OrElse (bAnyError AndAlso (m_bAbortOnError OrElse bDisturbed))
        If Not bEnd Then
            OnProcessProgress(m_GroupId, CShort(nDone * 100 \ Math.Max(nTotal, 1)), m_ExtraData)
            Return
        End If
        If nDone < nTotal Then m_RTContext.Communicator.CancelTransactions(Me)
        If bDisturbed Then
            Finish(RTTransactionGroupStatus.tgsDisturbed)
        ElseIf bAnyError Then
            Finish(RTTransactionGroupStatus.tgsError)
        Else
            OnProcessProgress(m_GroupId, 100, m_ExtraData)
            Finish(RTTransactionGroupStatus.tgsOK)
        End If
    End Sub

    Private Sub Finish(ByVal aStatus As RTTransactionGroupStatus)
        m_LastResultStatus = aStatus
        OnProcessFinished(m_GroupId, m_ExtraData)
    End Sub

    Private Sub ReleaseExecutionResources()
        If m_bLockedData Then
            m_bLockedData = False
            m_RTContext.DtmDataState.UnlockData()
        End If
        If m_bExecConnection Then
            m_bExecConnection = False
            m_RTContext.Communicator.ReleaseConnection()
        End If
    End Sub

    ''' <summary>
    ''' Ends the execution (lock, connection and audit sequence of ExecuteRequests are released)
    ''' and tells the originator.
    ''' </summary>
    Protected Overridable Sub OnProcessFinished(ByVal aInvokeId As String, ByVal aExtraData As Object)
        Dim Originator As IRTProgress
        SyncLock m_Lock
            If Not m_bExecuting Then Return
            m_bExecuting = False
            Originator = m_Originator
        End SyncLock
        ReleaseExecutionResources()
        If m_AuditTrailId.Length > 0 Then m_RTContext.AuditTrail.EndSequence(m_AuditTrailId)
        Try
            If Originator IsNot Nothing Then Originator.OnProcessFinished(aInvokeId, aExtraData)
        Finally
            m_Finished.Proceed()
        End Try
    End Sub

    Protected Overridable Sub OnProcessProgress(ByVal aInvokeId As String, ByVal aPercent As Short, ByVal aExtraData As Object)
        If m_Originator IsNot Nothing Then m_Originator.OnProcessProgress(aInvokeId, aPercent, aExtraData)
    End Sub

End Class
