Imports System.Threading
Imports Jigfdt.Fdt100
Imports MIDETRA.DTM.FDT.Runtime.Comm

''' <summary>
''' Communication of the DTM with its device through the frame's channel (IFdtCommunication):
''' the connection, counted over its users, and the data exchanges of the transaction groups,
''' sent one at a time. The protocol object (CommProtocolObject) writes the request documents and
''' reads the answers. An answer that does not come within WatchDogTimeout counts as a timeout.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CRTCommunicator
    Implements IFdtCommunicationEvents

    ''' <summary>
    ''' SetCommState reports each change of these states to the DTM interface. Undefined means no
    ''' channel, Disturbed follows a refused or timed-out connect, a failed connect answer or an
    ''' abort from the channel, and Disconnected follows a new channel, a disconnect or
    ''' AbortCommunication.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Enum RTCommunicatorCommState
        Undefined
        Connected
        Disturbed
        Disconnected
        Connecting
        Disconnecting
    End Enum

    Private ReadOnly m_RTContext As CRTContext
    Private m_CommInterface As CRTFdtCommunicationInterface
    Private m_CommProtocol As CRTCommProtocol
    Private m_CommState As RTCommunicatorCommState = RTCommunicatorCommState.Undefined
    ''' <summary>
    ''' Users counted by OpenConnection and dropped by ReleaseConnection; never goes below zero. It
    ''' is reset to 0 on a new channel, an abort, a failed connect answer and a connect or
    ''' disconnect timeout.
    ''' </summary>
    Private m_nConnections As Integer = 0
    ''' <summary>
    ''' Milliseconds; 60000 is one minute. Zero or less starts no watchdog, so an unanswered request
    ''' then waits indefinitely.
    ''' </summary>
    Private m_WatchDogTimeout As Integer = 60000
    ''' <summary>
    ''' Invoke id of the one request awaiting an answer (connect, disconnect or data exchange);
    ''' empty means none. While it is set, SendNext sends nothing, and the watchdog and response
    ''' handlers compare against it.
    ''' </summary>
    Private m_PendingInvokeId As String = String.Empty
    ''' <summary>
    ''' The exchange whose answer is awaited; it is Nothing while a connect or disconnect is
    ''' pending, which is how OnWatchDog tells the two cases apart.
    ''' </summary>
    Private m_CurrentTransaction As CRTTransaction
    ''' <summary>
    ''' Exchanges are sent first in, first out, except that a busy retry is put back at the front.
    ''' </summary>
    Private ReadOnly m_Queue As New List(Of CRTTransaction)
    ''' <summary>
    ''' Keyed by group id without regard to case; a later group with the same id replaces the
    ''' earlier entry.
    ''' </summary>
    Private ReadOnly m_Groups As New Dictionary(Of String, CRTTransactionGroup)(StringComparer.OrdinalIgnoreCase)
    Private m_WatchDog As Timer
    ''' <summary>
    ''' Guards the state, counter, pending id, current exchange, queue and groups. Group
    ''' notifications in Complete and FailAll run outside it.
    ''' </summary>
    Private ReadOnly m_Lock As New Object

    Public Sub New(ByVal aRTContext As CRTContext)
        m_RTContext = aRTContext
        ' A protocol object must still be set through CommProtocolObject, or OpenConnection
        ' returns False.
        m_CommInterface = New CRTFdtCommunicationInterface(aRTContext)
    End Sub

#Region "Properties"

    ''' <summary>The wrapper all requests to the frame's channel go through.</summary>
    Public Property CommunicationInterface() As CRTFdtCommunicationInterface
        Get
            Return m_CommInterface
        End Get
        Set(ByVal value As CRTFdtCommunicationInterface)
            m_CommInterface = value
        End Set
    End Property

    ''' <summary>
    ''' The frame's channel; Nothing when the DTM has none. A new channel starts disconnected.
    ''' </summary>
    Public Property FdtCommunication() As IFdtCommunication
        Get
            Return m_CommInterface.FdtCommunication
        End Get
        Set(ByVal value As IFdtCommunication)
            SyncLock m_Lock
                ' Changing the channel drops all users and the protocol's connection data, whether
                ' or not a connection was open.
                m_CommInterface.FdtCommunication = value
                m_nConnections = 0
                If m_CommProtocol IsNot Nothing Then m_CommProtocol.ClearComm()
                SetCommState(If(value Is Nothing, RTCommunicatorCommState.Undefined, RTCommunicatorCommState.Disconnected))
            End SyncLock
        End Set
    End Property

    Public Property CommProtocolObject() As CRTCommProtocol
        Get
            Return m_CommProtocol
        End Get
        Set(ByVal value As CRTCommProtocol)
            ' Not taken under the lock, so set it before any connection is opened.
            m_CommProtocol = value
        End Set
    End Property

    ''' <summary>Milliseconds to wait for an answer of the channel.</summary>
    Public Property WatchDogTimeout() As Integer
        Get
            Return m_WatchDogTimeout
        End Get
        Set(ByVal value As Integer)
            m_WatchDogTimeout = value
        End Set
    End Property

    Public ReadOnly Property CommState() As RTCommunicatorCommState
        Get
            Return m_CommState
        End Get
    End Property

    Public ReadOnly Property IsConnected() As Boolean
        Get
            Return m_CommState = RTCommunicatorCommState.Connected
        End Get
    End Property

    ''' <summary>Connected, and the device validation (when asked for) is finished.</summary>
    Public ReadOnly Property ConnectionIsValid() As Boolean
        Get
            ' With ValidateDevice off, being connected with a protocol is enough.
            Return IsConnected AndAlso m_CommProtocol IsNot Nothing AndAlso Not (m_CommProtocol.ValidateDevice AndAlso m_CommProtocol.ValidationNotFinished)
        End Get
    End Property

    ''' <summary>True while a request waits for its answer or data exchanges are queued.</summary>
    Public ReadOnly Property CommunicationIsBusy() As Boolean
        Get
            SyncLock m_Lock
                Return m_PendingInvokeId.Length > 0 OrElse m_Queue.Count > 0
            End SyncLock
        End Get
    End Property

#End Region

#Region "Connection"

    Private Sub SetCommState(ByVal aState As RTCommunicatorCommState)
        ' An unchanged state is not reported again.
        If m_CommState = aState Then Return
        m_CommState = aState
        If m_RTContext.DtmInterface IsNot Nothing Then m_RTContext.DtmInterface.OnCommStateChanged(aState)
    End Sub

    ''' <summary>
    ''' Counts a user of the connection and connects when none is there yet. False without a
    ''' channel or protocol, or when the channel refuses the request.
    ''' </summary>
    Public Function OpenConnection() As Boolean
        SyncLock m_Lock
            ' Both checks run before anything is counted, so a refused call leaves the counter
            ' unchanged.
            If FdtCommunication Is Nothing OrElse m_CommProtocol Is Nothing Then Return False
            ' A caller arriving while connecting is only counted. Its exchanges wait, because
            ' SendNext returns while the state is Connecting. Example: the first caller connects
            ' with count 1, and a second during Connecting makes 2.
            If m_CommState = RTCommunicatorCommState.Connected OrElse m_CommState = RTCommunicatorCommState.Connecting Then
                m_nConnections += 1
                Return True
            End If
            Dim InvokeId As String = CRTContext.CreateInvokeId()
            Dim Request As String = m_CommProtocol.CreateRequestXML(m_RTContext, CRTCommPacket.RTCommSchemaType.cstConnectRequest, Nothing)
            ' The pending id and the Connecting state are set before the channel is called. A
            ' connect answer delivered during ConnectRequest would otherwise be ignored by
            ' OnConnectResponse.
            m_PendingInvokeId = InvokeId
            SetCommState(RTCommunicatorCommState.Connecting)
            StartWatchDog()
            If Not m_CommInterface.ConnectRequest(Me, InvokeId, m_CommProtocol.ProtocolGUID, Request) Then
                StopWatchDog()
                m_PendingInvokeId = String.Empty
                SetCommState(RTCommunicatorCommState.Disturbed)
                Return False
            End If
            ' A caller is counted only once the channel has accepted the request.
            m_nConnections += 1
            Return True
        End SyncLock
    End Function

    ''' <summary>
    ''' Drops a user of the connection; the last one disconnects.
    ''' </summary>
    Public Sub ReleaseConnection()
        SyncLock m_Lock
            If m_nConnections > 0 Then m_nConnections -= 1
            ' Only the last user of an established connection disconnects. Example: count 2
            ' becomes 1 and returns, then 1 becomes 0 and disconnects.
            If m_nConnections > 0 OrElse m_CommState <> RTCommunicatorCommState.Connected Then Return
            ' Pending exchanges defer the disconnect; Complete closes the connection once the
            ' queue is empty and the count is still 0.
            If m_CurrentTransaction IsNot Nothing OrElse m_Queue.Count > 0 Then Return
            Disconnect()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Runs under m_Lock from ReleaseConnection and Complete. A refused disconnect request goes
    ''' straight to Disconnected without waiting for an answer.
    ''' </summary>
    Private Sub Disconnect()
        Dim InvokeId As String = CRTContext.CreateInvokeId()
        Dim Request As String = m_CommProtocol.CreateRequestXML(m_RTContext, CRTCommPacket.RTCommSchemaType.cstDisconnectRequest, Nothing)
        m_PendingInvokeId = InvokeId
        SetCommState(RTCommunicatorCommState.Disconnecting)
        StartWatchDog()
        If Not m_CommInterface.DisconnectRequest(InvokeId, Request) Then
            StopWatchDog()
            m_PendingInvokeId = String.Empty
            m_CommProtocol.ClearComm()
            SetCommState(RTCommunicatorCommState.Disconnected)
        End If
    End Sub

    ''' <summary>
    ''' Aborts the connection: every exchange not answered fails with cecAbort.
    ''' </summary>
    Public Sub AbortCommunication()
        SyncLock m_Lock
            StopWatchDog()
            If m_CommProtocol IsNot Nothing Then
                ' The abort request uses the protocol's communication reference, and is sent
                ' before ClearComm resets the protocol.
                m_CommInterface.AbortRequest(m_CommProtocol.CommunicationReference)
                m_CommProtocol.ClearComm()
            End If
            m_PendingInvokeId = String.Empty
            m_nConnections = 0
            SetCommState(RTCommunicatorCommState.Disconnected)
        End SyncLock
        ' FailAll runs outside the lock, so the groups' completion handlers do not hold it.
        ' Complete then finds the state Disconnected and does not try to disconnect.
        FailAll(CRTCommPacket.RTCommErrorCode.cecAbort)
    End Sub

#End Region

#Region "Data exchange"

    ''' <summary>The data exchanges of a group that executes or has executed.</summary>
    Public Function GetDataExchangeRequests(ByVal aGroupId As String) As CRTTransaction()
        SyncLock m_Lock
            Dim Group As CRTTransactionGroup = Nothing
            ' A Nothing or unknown group id yields an empty array rather than Nothing.
            If aGroupId IsNot Nothing AndAlso m_Groups.TryGetValue(aGroupId, Group) Then Return Group.Transactions
        End SyncLock
        Return New CRTTransaction() {}
    End Function

    Friend Sub ExecuteTransactions(ByVal aGroup As CRTTransactionGroup)
        SyncLock m_Lock
            ' Transactions keep their order within the group and go behind those already queued.
            ' Nothing here opens a connection, so without one SendNext fails them with
            ' cecNoConnection.
            m_Groups(aGroup.GroupId) = aGroup
            m_Queue.AddRange(aGroup.Transactions)
        End SyncLock
        SendNext()
    End Sub

    Friend Sub CancelTransactions(ByVal aGroup As CRTTransactionGroup)
        SyncLock m_Lock
            ' Removed exchanges are not completed. If the dropped one was awaiting an answer, a
            ' late answer no longer matches m_CurrentTransaction and is ignored.
            m_Queue.RemoveAll(Function(t) t.Group Is aGroup)
            If m_CurrentTransaction IsNot Nothing AndAlso m_CurrentTransaction.Group Is aGroup Then
                StopWatchDog()
                m_CurrentTransaction = Nothing
                m_PendingInvokeId = String.Empty
            End If
        End SyncLock
        SendNext()
    End Sub

    ''' <summary>
    ''' Sends the next queued exchange when the connection is up and none is waiting. Without a
    ''' connection (and none coming) the queued exchanges fail with cecNoConnection.
    ''' </summary>
    Private Sub SendNext()
        Dim Failed As CRTTransaction = Nothing
        SyncLock m_Lock
            ' Only one request is outstanding at a time, counting connect and disconnect requests
            ' as well as exchanges.
            If m_PendingInvokeId.Length > 0 OrElse m_Queue.Count = 0 Then Return
            If m_CommState = RTCommunicatorCommState.Connecting Then Return
            Dim Transaction As CRTTransaction = m_Queue(0)
            m_Queue.RemoveAt(0)
            ' Any state other than Connected fails the head exchange, Disconnecting included,
            ' unless a request is still pending. While a disconnect is pending, the queue waits
            ' for OnDisconnectResponse instead.
            If m_CommState <> RTCommunicatorCommState.Connected Then
                Transaction.StatusCode = CRTCommPacket.RTCommErrorCode.cecNoConnection
                Failed = Transaction
            Else
                Transaction.InvokeId = CRTContext.CreateInvokeId()
                Dim Request As String = m_CommProtocol.CreateRequestXML(m_RTContext, CRTCommPacket.RTCommSchemaType.cstDataExchangeRequest, Transaction.Command)
                m_CurrentTransaction = Transaction
                ' The pending id is set before the channel call, so an answer arriving during
                ' TransactionRequest matches it.
                m_PendingInvokeId = Transaction.InvokeId
                StartWatchDog()
                If Not m_CommInterface.TransactionRequest(Transaction.InvokeId, Request) Then
                    StopWatchDog()
                    m_CurrentTransaction = Nothing
                    m_PendingInvokeId = String.Empty
                    Transaction.StatusCode = CRTCommPacket.RTCommErrorCode.cecNoConnection
                    Failed = Transaction
                End If
            End If
        End SyncLock
        ' The failure is reported outside the lock, and the next exchange is tried. Each pass
        ' removes one entry, so the recursion ends. Example: three exchanges queued while
        ' Disconnected fail one after another with cecNoConnection.
        If Failed IsNot Nothing Then
            Complete(Failed)
            SendNext()
        End If
    End Sub

    Private Sub Complete(ByVal aTransaction As CRTTransaction)
        ' The group is notified before the lock is taken, so its handler may queue or cancel
        ' exchanges.
        aTransaction.Completed = True
        aTransaction.Group.TransactionCompleted(aTransaction)
        ' A connection left unused by its users is closed once the queue is empty.
        SyncLock m_Lock
            ' All five conditions together mean no user and nothing outstanding, so a connection
            ' whose release was deferred by ReleaseConnection is closed here.
            If m_nConnections = 0 AndAlso m_CommState = RTCommunicatorCommState.Connected AndAlso m_CurrentTransaction Is Nothing AndAlso m_Queue.Count = 0 AndAlso m_PendingInvokeId.Length = 0 Then
                Disconnect()
            End If
        End SyncLock
    End Sub

    Private Sub FailAll(ByVal aError As CRTCommPacket.RTCommErrorCode)
        Dim Failed As New List(Of CRTTransaction)
        SyncLock m_Lock
            ' The awaited exchange is failed first, then the queue in order; both are taken under
            ' the lock and reported after it.
            If m_CurrentTransaction IsNot Nothing Then Failed.Add(m_CurrentTransaction)
            m_CurrentTransaction = Nothing
            Failed.AddRange(m_Queue)
            m_Queue.Clear()
        End SyncLock
        For Each Transaction As CRTTransaction In Failed
            Transaction.StatusCode = aError
            Complete(Transaction)
        Next
    End Sub

#End Region

#Region "Watchdog"

    Private Sub StartWatchDog()
        ' Any previous timer is disposed, so only one watchdog exists at a time.
        StopWatchDog()
        If m_WatchDogTimeout > 0 Then
            ' The timer fires once. Its state is the pending id at start, so every caller sets
            ' m_PendingInvokeId before calling this.
            m_WatchDog = New Timer(AddressOf OnWatchDog, m_PendingInvokeId, m_WatchDogTimeout, Timeout.Infinite)
        End If
    End Sub

    Private Sub StopWatchDog()
        If m_WatchDog IsNot Nothing Then
            m_WatchDog.Dispose()
            m_WatchDog = Nothing
        End If
    End Sub

    ''' <summary>
    ''' No answer in time: a connect or disconnect leaves the connection disturbed, an exchange
    ''' fails with cecTimeout.
    ''' </summary>
    Private Sub OnWatchDog(ByVal aState As Object)
        Dim Failed As CRTTransaction = Nothing
        Dim bConnectFailed As Boolean = False
        SyncLock m_Lock
            ' A timer that fires after its request was answered or replaced carries an old id and
            ' is ignored.
            If m_PendingInvokeId.Length = 0 OrElse Not CRTContext.GuidStringsMatch(m_PendingInvokeId, CStr(aState)) Then Return
            StopWatchDog()
            m_PendingInvokeId = String.Empty
            If m_CurrentTransaction IsNot Nothing Then
                Failed = m_CurrentTransaction
                m_CurrentTransaction = Nothing
                Failed.StatusCode = CRTCommPacket.RTCommErrorCode.cecTimeout
            Else
                ' Only a connect timeout fails the queue afterwards. A disconnect timeout leaves
                ' queued exchanges to wait for a later connection or a later SendNext.
                bConnectFailed = m_CommState = RTCommunicatorCommState.Connecting
                If m_CommProtocol IsNot Nothing Then m_CommProtocol.ClearComm()
                m_nConnections = 0
                SetCommState(RTCommunicatorCommState.Disturbed)
            End If
        End SyncLock
        ' The timeout is logged in both cases, outside the lock.
        m_RTContext.LogErrorMessage(m_RTContext.GetRuntimeDictionaryMessage("comm_timeout"))
        If Failed IsNot Nothing Then
            Complete(Failed)
            ' A timed-out exchange does not stop the rest; the next one is sent on the same
            ' connection.
            SendNext()
        ElseIf bConnectFailed Then
            FailAll(CRTCommPacket.RTCommErrorCode.cecTimeout)
        End If
    End Sub

#End Region

#Region "IFdtCommunicationEvents"

    Public Sub OnConnectResponse(ByVal invokeId As String, ByVal response As String) Implements IFdtCommunicationEvents.OnConnectResponse
        Dim bConnected As Boolean
        SyncLock m_Lock
            ' An answer arriving after a timeout or abort finds the state no longer Connecting and
            ' is dropped.
            If m_CommState <> RTCommunicatorCommState.Connecting OrElse Not CRTContext.GuidStringsMatch(m_PendingInvokeId, invokeId) Then Return
            StopWatchDog()
            m_PendingInvokeId = String.Empty
            ' The protocol reads the reference, tag and addresses from the answer. A False result,
            ' such as a communication error or an answer of another kind, leaves the connection
            ' Disturbed.
            bConnected = m_CommProtocol.ReadResponseXML(m_RTContext, CRTCommPacket.RTCommSchemaType.cstConnectResponse, response, Nothing)
            If bConnected Then
                SetCommState(RTCommunicatorCommState.Connected)
            Else
                m_nConnections = 0
                SetCommState(RTCommunicatorCommState.Disturbed)
            End If
        End SyncLock
        If bConnected Then
            SendNext()
        Else
            ' Exchanges queued while connecting fail with cecNoConnection once the connect fails.
            FailAll(CRTCommPacket.RTCommErrorCode.cecNoConnection)
        End If
    End Sub

    Public Sub OnDisconnectResponse(ByVal invokeId As String, ByVal response As String) Implements IFdtCommunicationEvents.OnDisconnectResponse
        SyncLock m_Lock
            If Not CRTContext.GuidStringsMatch(m_PendingInvokeId, invokeId) Then Return
            StopWatchDog()
            m_PendingInvokeId = String.Empty
            ' The answer's result is not checked; the connection counts as closed either way.
            m_CommProtocol.ReadResponseXML(m_RTContext, CRTCommPacket.RTCommSchemaType.cstDisconnectResponse, response, Nothing)
            m_CommProtocol.ClearComm()
            SetCommState(RTCommunicatorCommState.Disconnected)
        End SyncLock
        ' Exchanges queued while disconnecting need a new connection.
        SyncLock m_Lock
            ' Users that arrived while disconnecting still have queued work. The counter is
            ' lowered by one because OpenConnection adds one back. Example: count 1 becomes 0, and
            ' OpenConnection makes it 1 again. With no users, SendNext fails the queue with
            ' cecNoConnection.
            If m_Queue.Count > 0 AndAlso m_nConnections > 0 Then
                m_nConnections -= 1
                OpenConnection()
                Return
            End If
        End SyncLock
        SendNext()
    End Sub

    Public Sub OnTransactionResponse(ByVal invokeId As String, ByVal response As String) Implements IFdtCommunicationEvents.OnTransactionResponse
        Dim Transaction As CRTTransaction
        SyncLock m_Lock
            Transaction = m_CurrentTransaction
            ' Matching against the current exchange's own id drops answers to timed-out or
            ' cancelled exchanges.
            If Transaction Is Nothing OrElse Not CRTContext.GuidStringsMatch(Transaction.InvokeId, invokeId) Then Return
            StopWatchDog()
            m_CurrentTransaction = Nothing
            m_PendingInvokeId = String.Empty
        End SyncLock
        ' The protocol evaluates the answer outside the lock. Its CommError becomes the exchange's
        ' status, with cecUnknownError in place of a failure reported as cecNone.
        If m_CommProtocol.ReadResponseXML(m_RTContext, CRTCommPacket.RTCommSchemaType.cstDataExchangeResponse, response, Transaction.Command) Then
            Transaction.StatusCode = CRTCommPacket.RTCommErrorCode.cecNone
        Else
            Transaction.StatusCode = m_CommProtocol.CommError
            If Transaction.StatusCode = CRTCommPacket.RTCommErrorCode.cecNone Then Transaction.StatusCode = CRTCommPacket.RTCommErrorCode.cecUnknownError
        End If
        ' The device answered busy and the command asks to be sent again (its busy retries): it
        ' goes first in the queue. A channel's busy (communication error) ends the exchange.
        If Transaction.StatusCode = CRTCommPacket.RTCommErrorCode.cecBusy AndAlso Transaction.Command.CommError = CRTCommPacket.RTCommErrorCode.cecBusy _
           AndAlso m_CommProtocol.CommErrorInfo.CommunicationError = CRTCommPacket.RTCommErrorCode.cecNone Then
            SyncLock m_Lock
                m_Queue.Insert(0, Transaction)
            End SyncLock
            SendNext()
            Return
        End If
        Complete(Transaction)
        SendNext()
    End Sub

    ''' <summary>
    ''' The channel lost the connection: every exchange not answered fails with cecAbort.
    ''' </summary>
    Public Sub OnAbort(ByVal communicationReference As String) Implements IFdtCommunicationEvents.OnAbort
        ' Unlike AbortCommunication, no abort request is sent back, and the state becomes
        ' Disturbed rather than Disconnected.
        SyncLock m_Lock
            StopWatchDog()
            m_PendingInvokeId = String.Empty
            m_nConnections = 0
            If m_CommProtocol IsNot Nothing Then m_CommProtocol.ClearComm()
            SetCommState(RTCommunicatorCommState.Disturbed)
        End SyncLock
        FailAll(CRTCommPacket.RTCommErrorCode.cecAbort)
    End Sub

#End Region

End Class
