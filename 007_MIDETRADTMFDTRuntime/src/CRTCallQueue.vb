Imports System.Reflection
Imports System.Runtime.InteropServices

''' ------------------------------------------------------------------------------------------------
''' <summary>
''' Queue class that allows to queue entire method calls. Automatically marshals call to the main
''' thread when performing synchronous calls.
''' </summary>
''' ------------------------------------------------------------------------------------------------
<ComVisible(False)> _
Public Class CRTCallQueue
    ''' <summary>
    ''' Nesting count of LockQueue calls not yet matched by UnlockQueue; it is read and changed only
    ''' under the m_QueuedCalls lock. Queued calls run only when the outermost lock is released.
    ''' </summary>
    Private m_nLocks As Integer = 0
    Private m_QueuedCalls As New Queue
    Private m_SyncCtl As Windows.Forms.Control = Nothing
    ''' <summary>
    ''' Calls waiting for the background thread. A Nothing entry is the stop marker that AsyncClear
    ''' adds.
    ''' </summary>
    Private m_AsyncQueue As New Queue
    Private m_AsyncQueueThread As Threading.Thread = Nothing
    ''' <summary>
    ''' This is above zero while the background thread is running queued calls. Dispose uses it to
    ''' tell a worker blocked inside a call from an idle worker.
    ''' </summary>
    Private m_ThreadCtlInvoking As Integer
    Private Const THREAD_NAME_PREFIX As String = "rtAsyncQueue_"
    ''' <summary>
    ''' Shared by all instances so each worker thread gets its own name, e.g. "rtAsyncQueue_1", then
    ''' "rtAsyncQueue_2".
    ''' </summary>
    Private Shared m_nAsyncQueueThreads As Integer = 0
#Region "Constructor/destructor"
    Public Sub New(ByVal aMarshalThreads As Boolean)
        ' Without a sync control, calls run on whichever thread releases the outermost lock, or on
        ' the background thread.
        If aMarshalThreads Then
            CreateSyncControl()
        End If
    End Sub
    ''' <summary>
    ''' Worker loop for AsyncInvoke. It moves one call at a time into the normal queue and runs it.
    ''' It ends on the Nothing marker, on an abort or on any exception outside a call. An exception
    ''' from a call is traced and the loop goes on with the next call.
    ''' </summary>
    Private Sub RunAsyncQueue()
        Try
            While True
                SyncLock m_AsyncQueue
                    Do While (m_AsyncQueue.Count = 0)
                        ' The 500 ms timeout only re-checks the count. AsyncInvoke and AsyncClear
                        ' pulse the monitor to wake the thread sooner.
                        Threading.Monitor.Wait(m_AsyncQueue, 500)
                    Loop
                    Dim RealQueuedCall As CRTQueuedCall = m_AsyncQueue.Dequeue
                    If RealQueuedCall Is Nothing Then
                        ' Cleared under the async lock so that the next AsyncInvoke starts a new
                        ' worker instead of queueing to a finished one.
                        m_AsyncQueueThread = Nothing
                        Exit While
                    Else
                        ' The lock taken here keeps QueueCall from running the call while
                        ' m_AsyncQueue is still held.
                        LockQueue()
                        QueueCall(RealQueuedCall)
                    End If
                End SyncLock
                Try
                    Threading.Interlocked.Increment(m_ThreadCtlInvoking)
                    ' Runs the call outside the async lock, so other threads can still call
                    ' AsyncInvoke or AsyncClear while it runs. A call marshalled to the UI thread
                    ' could otherwise deadlock if that thread touches the async queue.
                    UnlockQueue()
                Catch ex As Exception When Not TypeOf ex Is Threading.ThreadAbortException
                    ' The failed call is dropped and the loop goes on with the next one.
                    System.Diagnostics.Trace.WriteLine(ex.ToString())
                Finally
                    Threading.Interlocked.Decrement(m_ThreadCtlInvoking)
                End Try
            End While
        Catch ex As Threading.ThreadAbortException
            ' ResetAbort stops the abort issued by Dispose from going further. The thread then
            ' leaves through Finally.
            Threading.Thread.ResetAbort()
        Catch ex As Exception
            'Thread disappears silently...
        Finally
            SyncLock m_AsyncQueue
                If m_AsyncQueueThread Is Threading.Thread.CurrentThread Then
                    m_AsyncQueueThread = Nothing
                End If
            End SyncLock
        End Try
    End Sub
    ''' <summary>
    ''' A control must be disposed on the thread that created it. From another thread the dispose is
    ''' posted, and the wait is limited to 500 ms so shutdown does not hang when the UI thread is
    ''' busy.
    ''' </summary>
    Private Sub SafeAsyncSyncCtlDispose()
        ' The local copy keeps the checks and the dispose on the same instance even if m_SyncCtl
        ' is replaced meanwhile.
        Dim fs As Windows.Forms.Control = m_SyncCtl
        If (fs IsNot Nothing) AndAlso (Not fs.IsDisposed) Then
            If fs.InvokeRequired Then
                Dim MI As New Windows.Forms.MethodInvoker(AddressOf fs.Dispose)
                Dim IAR As IAsyncResult = fs.BeginInvoke(MI)
                If IAR IsNot Nothing Then
                    IAR.AsyncWaitHandle.WaitOne(500, False)
                End If
            Else
                fs.Dispose()
            End If
        End If
    End Sub
    ''' ------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Clear the queue.
    ''' </summary>
    ''' ------------------------------------------------------------------------------------------------
    Public Sub Clear()
        ' The async queue is cleared first, which also sends the stop marker to a running worker,
        ' so it cannot refill the normal queue after it is emptied.
        AsyncClear()
        SyncLock m_QueuedCalls
            m_QueuedCalls.Clear()
        End SyncLock
    End Sub
    Public Overloads Sub Dispose()
        Clear()

        Dim NetThread As Threading.Thread = m_AsyncQueueThread
        If NetThread IsNot Nothing Then
            ' The thread is polled every 50 ms for up to 3000 ms, which gives at most 60 tries.
            Dim Timeout As Integer = 3000
            Do
                If NetThread.Join(50) Then
                    Exit Do
                End If
                Timeout -= 50
                ' A worker that is inside a call and blocked while this thread owns the control is
                ' most likely waiting on a marshalled Invoke. That Invoke cannot run while this
                ' thread waits in Join, so the worker is aborted.
                If m_ThreadCtlInvoking > 0 AndAlso (NetThread.ThreadState And Threading.ThreadState.WaitSleepJoin) <> 0 AndAlso Not MarshalRequired() Then
                    NetThread.Abort()
                End If
                ' Cleared again on each pass because calls run by the worker may have queued more
                ' work.
                Clear()
            Loop While Timeout > 0
        End If

        ' The control is disposed even when the worker did not stop within the timeout.
        If m_SyncCtl Is Nothing Then Return
        SafeAsyncSyncCtlDispose()
        m_SyncCtl = Nothing
    End Sub
#End Region
#Region "Normal queue handling"
    ''' ------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Counts the number of locks done on the queue, and top level unlocks execute the queued calls.
    ''' Depending on whether we create it with the possibility to marshal threads or not, dequeued
    ''' calls can be marshalled to main thread.
    ''' </summary>
    ''' ------------------------------------------------------------------------------------------------
    Public ReadOnly Property Locks() As Integer
        Get
            Return m_nLocks
        End Get
    End Property
    Public Sub LockQueue()
        SyncLock m_QueuedCalls
            m_nLocks += 1
        End SyncLock
    End Sub
    Public Sub UnlockQueue()
        Dim aCall As CRTQueuedCall

        SyncLock m_QueuedCalls
            If m_nLocks > 0 Then
                Try
                    ' Only the outermost unlock (count 1) runs calls. They run first in, first
                    ' out, and calls queued while they run are taken in the same loop.
                    Do While (m_nLocks = 1) AndAlso (m_QueuedCalls.Count > 0)
                        aCall = m_QueuedCalls.Dequeue
                        ' The monitor is released during each call so other threads can queue
                        ' calls or lock meanwhile. A call that takes a lock itself stops the loop
                        ' until that lock is released.
                        Threading.Monitor.Exit(m_QueuedCalls)
                        Try
                            aCall.Invoke(m_SyncCtl)
                        Finally
                            Threading.Monitor.Enter(m_QueuedCalls)
                        End Try
                    Loop
                Finally
                    ' The count drops even if a call throws. The remaining calls stay queued for
                    ' the next outermost unlock.
                    m_nLocks -= 1
                End Try
            End If
        End SyncLock
    End Sub
    ''' ------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Queues a CRTQueuedCall.
    ''' </summary>
    ''' <param name="aCall">The CRTQueuedCall to queue (add to the end of the actual queue).</param>
    ''' ------------------------------------------------------------------------------------------------
    Public Sub QueueCall(ByVal aCall As CRTQueuedCall)
        Dim bLockAndUnlock As Boolean = False

        SyncLock m_QueuedCalls
            m_QueuedCalls.Enqueue(aCall)
            ' When nothing holds the queue, this takes a lock for the caller and releases it at
            ' once. The call then runs synchronously before QueueCall returns, marshalled if
            ' needed.
            If m_nLocks = 0 Then
                m_nLocks += 1
                bLockAndUnlock = True
            End If
        End SyncLock

        If bLockAndUnlock Then
            UnlockQueue()
        End If
    End Sub
    Public Sub QueueResultCall(ByVal aCalledObject As Object, ByVal aMethodName As String, ByVal aExtraData As Object, ByVal aResultDelegate As CRTQueuedCall.DCallResult, ByVal ParamArray aParameters() As Object)
        Dim aRTCall As New CRTQueuedCall

        aRTCall.CalledObject = aCalledObject
        ' Looked up by name at queue time. A name that is not found gives Nothing, which only
        ' fails at run time with InvalidOperationException. Overloaded names make GetMethod throw.
        aRTCall.CalledMethod = aCalledObject.GetType.GetMethod(aMethodName)
        aRTCall.Parameters = aParameters
        aRTCall.ExtraData = aExtraData
        ' The delegate runs on the thread that executes the call, right after the method returns.
        aRTCall.ResultDelegate = aResultDelegate

        QueueCall(aRTCall)

    End Sub
    ''' ------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Queues a new call to aCalledObject.aMethodName with aParameters.
    ''' </summary>
    ''' <param name="aCalledObject">The called object.</param>
    ''' <param name="aMethodName">The name of the method to invoke.</param>
    ''' <param name="aParameters">Parameters for the method.</param>
    ''' ------------------------------------------------------------------------------------------------
    Public Sub QueueCall(ByVal aCalledObject As Object, ByVal aMethodName As String, ByVal ParamArray aParameters() As Object)
        ' aCalledObject must not be Nothing, because the method is looked up from its type.
        QueueCall(aCalledObject, aCalledObject.GetType.GetMethod(aMethodName), aParameters)
    End Sub
    ''' ------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Queues a new call to aCalledObject.aMethod with aParameters.
    ''' </summary>
    ''' <param name="aCalledObject">The called object.</param>
    ''' <param name="aMethod">The method to invoke.</param>
    ''' <param name="aParameters">Parameters for the method.</param>
    ''' ------------------------------------------------------------------------------------------------
    Public Sub QueueCall(ByVal aCalledObject As Object, ByVal aMethod As MethodBase, ByVal ParamArray aParameters() As Object)
        Dim aRTCall As New CRTQueuedCall

        aRTCall.CalledObject = aCalledObject
        aRTCall.CalledMethod = aMethod
        aRTCall.Parameters = aParameters

        QueueCall(aRTCall)
    End Sub
    ''' ------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Manual call (will be marshalled if needed.
    ''' </summary>
    ''' <param name="aCalledObject">The called object.</param>
    ''' <param name="aMethodName">The name of the method to invoke.</param>
    ''' <param name="aParameters">Parameters for the method.</param>
    ''' ------------------------------------------------------------------------------------------------
    Public Function InvokeCall(ByVal aCalledObject As Object, ByVal aMethodName As String, ByVal ParamArray aParameters() As Object) As Object
        Return InvokeCall(aCalledObject, aCalledObject.GetType.GetMethod(aMethodName), aParameters)
    End Function
    ''' ------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Manual call (will be marshalled if needed).
    ''' </summary>
    ''' <param name="aCalledObject">The called object.</param>
    ''' <param name="aMethod">The method to invoke.</param>
    ''' <param name="aParameters">Parameters for the method.</param>
    ''' ------------------------------------------------------------------------------------------------
    Public Function InvokeCall(ByVal aCalledObject As Object, ByVal aMethod As MethodBase, ByVal ParamArray aParameters() As Object) As Object
        Dim aRTCall As New CRTQueuedCall

        aRTCall.CalledObject = aCalledObject
        aRTCall.CalledMethod = aMethod
        aRTCall.Parameters = aParameters

        ' Runs at once and ignores the lock count and any calls already queued.
        Return aRTCall.Invoke(m_SyncCtl)
    End Function
    ''' ------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Returns True if the queue needs to marshal threads.
    ''' </summary>
    ''' <returns>
    ''' True Queued calls need to marshal threads.  
    ''' False Queued calls do not require thread marshalling
    ''' </returns>
    ''' ------------------------------------------------------------------------------------------------
    Public Function MarshalRequired() As Boolean
        'The detection of required marshalling is to make sure that no more events are marshaled than necessary.
        Dim fs As Windows.Forms.Control = m_SyncCtl

        ' False when the queue was built without marshalling (no control), or when the caller is
        ' already on the control's thread.
        If (fs Is Nothing) OrElse (Not fs.InvokeRequired) Then
            Return False
        End If

        Return True
    End Function
#End Region
#Region "Async queue handling"
    ''' ------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Used to clear the async queue.
    ''' </summary>
    ''' ------------------------------------------------------------------------------------------------
    Public Sub AsyncClear()
        SyncLock m_AsyncQueue
            m_AsyncQueue.Clear()
            If m_AsyncQueueThread IsNot Nothing Then
                ' The stop marker. Pulse wakes a waiting worker so it ends without waiting out its
                ' 500 ms timeout.
                m_AsyncQueue.Enqueue(Nothing)
                Threading.Monitor.Pulse(m_AsyncQueue)
            End If
        End SyncLock
    End Sub
    ''' ------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Flush the async queue, add calls to the real queue.
    ''' </summary>
    ''' ------------------------------------------------------------------------------------------------
    Public Sub AsyncFlush()
        Dim RealQueuedCall As CRTQueuedCall
        ' Lock before taking the async lock. The moved calls then run in order at the UnlockQueue
        ' below, unless an outer lock is still held.
        LockQueue()
        SyncLock m_AsyncQueue
            While (True)
                ' Locks greater than 1 means someone besides this flush holds the queue. A worker
                ' that is not waiting gets a priority boost and up to 50 ms before each transfer.
                If (Locks > 1) AndAlso (m_AsyncQueueThread IsNot Nothing) AndAlso ((m_AsyncQueueThread.ThreadState And Threading.ThreadState.WaitSleepJoin) = 0) Then
                    Try
                        m_AsyncQueueThread.Priority = Threading.ThreadPriority.AboveNormal
                        m_AsyncQueueThread.Join(50)
                        m_AsyncQueueThread.Priority = Threading.ThreadPriority.Normal
                    Catch ex As Exception
                        'Can happen if the thread is waiting or suspended.
                    End Try
                End If
                RealQueuedCall = Nothing
                ' Stops at a stop marker and leaves it in place so the worker still sees it.
                If (m_AsyncQueue.Count > 0) AndAlso (m_AsyncQueue.Peek IsNot Nothing) Then
                    RealQueuedCall = m_AsyncQueue.Dequeue
                End If
                If RealQueuedCall Is Nothing Then
                    Exit While
                Else
                    QueueCall(RealQueuedCall)
                End If
            End While
        End SyncLock
        UnlockQueue()
    End Sub
    ''' ------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Asyncronous call (will be marshalled if needed).
    ''' </summary>
    ''' <param name="aCalledObject">The called object.</param>
    ''' <param name="aMethodName">The name of the method to invoke.</param>
    ''' <param name="aParameters">Parameters for the method.</param>
    ''' ------------------------------------------------------------------------------------------------
    Public Sub AsyncInvoke(ByVal aCalledObject As Object, ByVal aMethodName As String, ByVal ParamArray aParameters() As Object)
        AsyncInvoke(aCalledObject, aCalledObject.GetType.GetMethod(aMethodName), aParameters)
    End Sub
    ''' ------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Asyncronous call (will be marshalled if needed).
    ''' </summary>
    ''' <param name="aCalledObject">The called object.</param>
    ''' <param name="aMethod">The method to invoke.</param>
    ''' <param name="aParameters">Parameters for the method.</param>
    ''' ------------------------------------------------------------------------------------------------
    Public Sub AsyncInvoke(ByVal aCalledObject As Object, ByVal aMethod As MethodBase, ByVal ParamArray aParameters() As Object)
        Dim aRTCall As New CRTQueuedCall

        aRTCall.CalledObject = aCalledObject
        aRTCall.CalledMethod = aMethod
        aRTCall.Parameters = aParameters

        SyncLock m_AsyncQueue
            m_AsyncQueue.Enqueue(aRTCall)
            Threading.Monitor.Pulse(m_AsyncQueue)

            ' The thread is started under the same lock as the enqueue, so each instance has at
            ' most one worker. It is a foreground thread and keeps the process alive until Clear
            ' or Dispose stops it.
            If m_AsyncQueueThread Is Nothing Then
                m_AsyncQueueThread = New Threading.Thread(AddressOf RunAsyncQueue)
                m_AsyncQueueThread.Name = THREAD_NAME_PREFIX & CStr(Threading.Interlocked.Increment(m_nAsyncQueueThreads))
                m_AsyncQueueThread.IsBackground = True
                m_AsyncQueueThread.Start()
            End If
        End SyncLock
    End Sub
#End Region
    ''' ------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Recreate the Synchronisation control if needed (after an error typically).
    ''' </summary>
    ''' ------------------------------------------------------------------------------------------------
    Public Sub CreateSyncControl()
        If m_SyncCtl IsNot Nothing Then
            SafeAsyncSyncCtlDispose()
        End If
        ' The control binds to the thread that runs this, so call it on the UI thread that should
        ' run marshalled calls.
        m_SyncCtl = New Windows.Forms.Control
        ' The handle is created before the control is hidden, so InvokeRequired and Invoke work on
        ' it.
        m_SyncCtl.CreateControl()
        m_SyncCtl.Visible = False
        m_SyncCtl.Enabled = False
    End Sub
    ''' ------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Classe de mémorisation des appels de la file.
    ''' </summary>
    ''' ------------------------------------------------------------------------------------------------
    <ComVisible(False)> _
    Public Class CRTQueuedCall
        Public CalledObject As Object = Nothing
        Public CalledMethod As MethodBase = Nothing
        Public Parameters() As Object = Nothing
        Public ExtraData As Object = Nothing
        ''' ------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Call result function prototype.
        ''' </summary>
        ''' <param name="aCall">The queued call object.</param>
        ''' <param name="aResult">The result of the function.</param>
        ''' <remarks>Result delegate can be omitted...</remarks>
        ''' ------------------------------------------------------------------------------------------------
        Public Delegate Sub DCallResult(ByVal aCall As CRTQueuedCall, ByVal aResult As Object)
        Public ResultDelegate As DCallResult = Nothing
        ''' ------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Direct invoke of the queued method call (only if no thread marshalling is needed - main thread
        ''' for UI events and related issues).
        ''' </summary>
        ''' <returns>The result of the method call if any.</returns>
        ''' <remarks>Result delegate will be called if defined.</remarks>
        ''' ------------------------------------------------------------------------------------------------
        Public Function Invoke() As Object
            Dim aResult As Object

            If CalledMethod IsNot Nothing Then
                ' An empty parameter array is passed as Nothing, which suits methods without
                ' parameters.
                If (Parameters Is Nothing) OrElse (Parameters.Length = 0) Then
                    aResult = CalledMethod.Invoke(CalledObject, Nothing)
                Else
                    aResult = CalledMethod.Invoke(CalledObject, Parameters)
                End If

                ' The result delegate runs only when the method returns normally. An exception
                ' from the method skips it.
                If ResultDelegate IsNot Nothing Then
                    ResultDelegate(Me, aResult)
                End If

            Else
                Throw New InvalidOperationException("Method unknown, cannot invoke.")
            End If
            Return aResult
        End Function
        Private Delegate Function DInvokeCall() As Object
        ''' ------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Purpose to transform the method called asynchronously inside the owning thread.
        ''' </summary>
        ''' <param name="aSyncCtl">The control that marshals thread calls.</param>
        ''' <returns>The result of the method call if any.</returns>
        ''' ------------------------------------------------------------------------------------------------
        Public Function Invoke(ByVal aSyncCtl As Windows.Forms.Control) As Object
            If (aSyncCtl Is Nothing) OrElse (Not aSyncCtl.InvokeRequired) Then
                Return Invoke()
            End If
            Try
                ' Blocks until the control's thread has run the call.
                Return aSyncCtl.Invoke(New DInvokeCall(AddressOf Invoke))
            Catch ex As Exception
                ' If the control was disposed, for example during shutdown, the call is dropped
                ' and Nothing is returned. Any other failure is rethrown.
                If aSyncCtl.IsDisposed Then
                    Return Nothing
                Else
                    Throw
                End If
            End Try
        End Function

    End Class

End Class
