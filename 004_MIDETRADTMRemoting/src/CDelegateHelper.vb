' Runs delegates with their arguments either directly or on the thread that owns an
' ISynchronizeInvoke target, and queues such calls so they run in order. CQueuedDelegate packs a
' delegate, its arguments and an optional result callback. CDelegateCallQueue keeps those packets
' in a Queue that also serves as the lock for all queue state. CDelegateSyncCallQueue drains the
' queue on whichever caller finds it unlocked, and LockQueue and UnlockQueue nest to hold calls
' back. CDelegateAsyncCallQueue starts one worker thread that waits, optionally for a latency
' window, then runs the items itself or hands whole batches to the synchronizing object; the
' shared Terminate packet tells that worker to exit once nothing follows it.
Imports System.ComponentModel
Imports System.Windows.Forms

''' <summary>
''' Holds common delegate signatures, plus helpers that bind a named property accessor on an object
''' to an untyped delegate.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> Public Class CDelegateHelper
    Public Delegate Sub SubStringDelegate(ByVal aStr As String)
    Public Delegate Function FuncStringRetBooleanDelegate(ByVal aStr As String) As Boolean
    Public Delegate Sub SubStringStringDelegate(ByVal asStr1 As String, ByVal aStr2 As String)
    Public Delegate Function FuncStringRetStringDelegate(ByVal aStr As String) As String
    Public Delegate Function FuncBooleanStringRetBooleanDelegate(ByVal aBool As Boolean, ByVal aStr As String) As Boolean
    Public Delegate Function FuncBooleanIntegerRetBooleanDelegate(ByVal aBool As Boolean, ByVal aInt As Integer) As Boolean
    Public Delegate Function FuncIntegerRetBooleanDelegate(ByVal aInt As Integer) As Boolean
    Public Delegate Sub SubDelegate()
    Public Delegate Function FuncRetBooleanDelegate() As Boolean
    Public Delegate Function FuncRetHashTableDelegate() As Hashtable
    Public Delegate Function FuncStringRetHashTableDelegate(ByVal aStr As String) As Hashtable

    ''' <summary>
    ''' Binds the compiler-generated "get_" accessor of the named instance property on aTarget. The
    ''' result is typed as [Delegate] because GetDelegate is private, so callers run it with
    ''' DynamicInvoke and get the value back as Object. CreateDelegate throws when the accessor
    ''' cannot be bound to that signature.
    ''' </summary>
    Public Shared Function CreateGetDelegate(ByVal aTarget As Object, ByVal astrProperty As String) As [Delegate]
        Dim aResult As [Delegate] = System.Delegate.CreateDelegate(GetType(GetDelegate), aTarget, "get_" + astrProperty)
        Return CType(aResult, GetDelegate)
    End Function


    Private Delegate Function GetDelegate() As Object
    Private Delegate Sub SetDelegate(ByVal aValue As Object)

    ''' <summary>
    ''' Does the same binding for the "set_" accessor; through DynamicInvoke it takes the new value
    ''' as its single argument.
    ''' </summary>
    Public Shared Function CreateSetDelegate(ByVal aTarget As Object, ByVal astrProperty As String) As [Delegate]
        Dim aResult As [Delegate] = System.Delegate.CreateDelegate(GetType(SetDelegate), aTarget, "set_" + astrProperty)
        Return CType(aResult, SetDelegate)
    End Function

End Class

''' <summary>
''' Holds one deferred call: a delegate, the arguments to pass it and an optional callback that
''' receives the return value.
''' </summary>
Public Class CQueuedDelegate
    Public Delegate Sub CallbackDelegate(ByVal aResult As Object)
    Private Delegate Function InvokeDelegate() As Object

    ''' <summary>
    ''' Sentinel that is compared by reference. It is built by the private constructor, so it
    ''' carries no delegate; invoking it would throw InvalidOperationException, which is why the
    ''' queues check for it first.
    ''' </summary>
    Public Shared ReadOnly Terminate As CQueuedDelegate = New CQueuedDelegate

    Private Sub New()
    End Sub

    Private m_Delegate As [Delegate] = Nothing
    Private m_Args As Object() = Nothing

    Public Sub New(ByVal aDelegate As [Delegate], ByVal aArgs As Object())
        MyBase.New()
        m_Delegate = aDelegate
        m_Args = aArgs
    End Sub

    Public Sub New(ByVal aDelegate As [Delegate], ByVal aArgs As Object(), ByVal aCallbackDelegate As CallbackDelegate)
        MyBase.New()
        m_Delegate = aDelegate
        m_Args = aArgs
        m_CallbackDelegate = aCallbackDelegate
    End Sub

    Public ReadOnly Property Args() As Object()
        Get
            Return m_Args
        End Get
    End Property

    Public ReadOnly Property [TheDelegate]() As [Delegate]
        Get
            Return m_Delegate
        End Get
    End Property

    ''' <summary>
    ''' Stays Nothing when the two-argument constructor is used, and then no callback runs.
    ''' </summary>
    Public m_CallbackDelegate As CallbackDelegate = Nothing

    Public ReadOnly Property TheCallbackDelegate() As [Delegate]
        Get
            Return m_CallbackDelegate
        End Get
    End Property

    ''' <summary>
    ''' Runs the call on the current thread and passes an empty argument array on as Nothing. The
    ''' callback runs on the same thread right after, with the result (Nothing for a Sub delegate).
    ''' If the target throws, the exception propagates and the callback is skipped.
    ''' </summary>
    Public Function InvokeThisThread() As Object
        If m_Delegate Is Nothing Then
            Throw New System.InvalidOperationException("Method unknown, cannot invoke.")
        End If
        Dim aArgs As Object() = Nothing
        If Not m_Args Is Nothing AndAlso m_Args.Length > 0 Then aArgs = m_Args
        Dim aResult As Object = m_Delegate.DynamicInvoke(aArgs)
        If Not m_CallbackDelegate Is Nothing Then m_CallbackDelegate.Invoke(aResult)
        Return aResult
    End Function

    ''' <summary>
    ''' Runs the call on the thread that owns aSyncObject, marshaling through Invoke only when
    ''' InvokeRequired; with no sync object it runs inline. Because InvokeThisThread is the method
    ''' that gets marshaled, the callback also runs on the owning thread.
    ''' </summary>
    Public Function InvokeSynchronizeThread(ByVal aSyncObject As ISynchronizeInvoke) As Object
        Try
            If aSyncObject Is Nothing OrElse Not aSyncObject.InvokeRequired Then
                Return InvokeThisThread()
            End If
            Return aSyncObject.Invoke(New InvokeDelegate(AddressOf InvokeThisThread), Nothing)
        Catch exObject As ObjectDisposedException
            Return Nothing
        Catch ex As Exception
            ' Any other failure is swallowed only when the target is a Control that has been
            ' disposed in the meantime; otherwise it is rethrown unchanged.
            If TypeOf aSyncObject Is Control Then
                If (CType(aSyncObject, Control)).IsDisposed Then Return Nothing
            End If
            Throw
        End Try
    End Function

End Class

''' <summary>
''' Base for the queue types; each subclass decides in QueueDelegate when queued packets run.
''' </summary>
Public MustInherit Class CDelegateCallQueue
    ''' <summary>
    ''' Holds CQueuedDelegate items and serves as the monitor for all queue state, including fields
    ''' declared in subclasses.
    ''' </summary>
    Protected m_DelegateQueue As New Queue
    ''' <summary>
    ''' May be Nothing; then calls are never marshaled.
    ''' </summary>
    Protected m_SynchronizeObject As ISynchronizeInvoke = Nothing

    ''' <summary>
    ''' Chained from the public constructor, so a synchronizing object (possibly Nothing) is always
    ''' supplied.
    ''' </summary>
    Private Sub New()

    End Sub

    Public Sub New(ByVal aSynchronizeObject As ISynchronizeInvoke)
        Me.New()
        m_SynchronizeObject = aSynchronizeObject
    End Sub

    Protected Function InvokeSynchronizeThread(ByVal aDelegate As CQueuedDelegate) As Object
        ' Ignores Nothing and the Terminate sentinel, so draining loops can pass every dequeued
        ' item without checking it first.
        If aDelegate Is Nothing OrElse aDelegate Is CQueuedDelegate.Terminate Then Return Nothing
        Return aDelegate.InvokeSynchronizeThread(m_SynchronizeObject)
    End Function

    ''' <summary>
    ''' Marshals a raw parameterless delegate straight through Invoke, with no wrapping and no
    ''' InvokeRequired check. Disposal failures map to Nothing the same way as in CQueuedDelegate.
    ''' </summary>
    Protected Function InvokeSynchronizeThread(ByVal aDelegate As [Delegate]) As Object
        Try
            Return m_SynchronizeObject.Invoke(aDelegate, Nothing)
        Catch exObject As ObjectDisposedException
            Return Nothing
        Catch ex As Exception
            If TypeOf m_SynchronizeObject Is Control Then
                If (CType(m_SynchronizeObject, Control)).IsDisposed Then Return Nothing
            End If
            Throw
        End Try
    End Function

    Protected MustOverride Sub QueueDelegate(ByVal aDelegate As CQueuedDelegate)

    ''' <summary>
    ''' Reports whether an equal call is still waiting; the queue is copied under the lock and
    ''' scanned outside it. A match needs the very same delegate instance and argument arrays that
    ''' are both Nothing, or both present with equal length. Each pair of arguments must be both
    ''' Nothing or equal by Equals. For example, queued {5, Nothing} matches a query of {5, Nothing}
    ''' but not {5, "x"} or {5}.
    ''' </summary>
    Public Function EventIsQueued(ByVal aDelegate As [Delegate], ByVal aArgs As Object()) As Boolean
        Dim nIndex As Integer
        Dim nDelIndex As Integer
        Dim aQueuedDelegates As CQueuedDelegate()
        SyncLock m_DelegateQueue
            ' With an empty queue, Count - 1 is -1, which gives a zero-length array; the loop is
            ' skipped and False is returned.
            ReDim aQueuedDelegates(m_DelegateQueue.Count - 1)
            m_DelegateQueue.CopyTo(aQueuedDelegates, 0)
        End SyncLock
        For nIndex = 0 To aQueuedDelegates.Length - 1
            Dim aQueuedDelegate As CQueuedDelegate = aQueuedDelegates(nIndex)
            If aQueuedDelegate.TheDelegate Is aDelegate AndAlso _
                (aQueuedDelegate.Args Is Nothing) = (aArgs Is Nothing) Then

                ' Same delegate and same argument heads. Now compare actual Args
                Dim bEventIsQueued As Boolean = True
                If Not aArgs Is Nothing Then
                    If aArgs.Length <> aQueuedDelegate.Args.Length Then
                        bEventIsQueued = False
                    Else
                        For nDelIndex = 0 To aArgs.Length - 1
                            If (aArgs(nDelIndex) Is Nothing) <> (aQueuedDelegate.Args(nDelIndex) Is Nothing) Then
                                bEventIsQueued = False
                                Exit For
                            End If
                            ' Equals is called on the caller's argument, so its type decides
                            ' equality: 5 (Integer) does not match a queued 5L (Long).
                            If Not aArgs(nDelIndex) Is Nothing AndAlso Not (aArgs(nDelIndex).Equals(aQueuedDelegate.Args(nDelIndex))) Then
                                bEventIsQueued = False
                                Exit For
                            End If
                        Next nDelIndex
                    End If
                End If

                If bEventIsQueued Then
                    Return True
                End If
            End If
            aQueuedDelegate = Nothing
        Next nIndex
        Return False
    End Function

    ''' <summary>
    ''' Queues a call whose return value is passed to aCallbackDelegate when the call runs.
    ''' </summary>
    Public Sub QueueFuncDelegate(ByVal aDelegate As [Delegate], _
                                 ByVal aArgs As Object(), _
                                 ByVal aCallbackDelegate As CQueuedDelegate.CallbackDelegate)
        QueueDelegate(New CQueuedDelegate(aDelegate, aArgs, aCallbackDelegate))
    End Sub

    Public Sub QueueSubDelegate(ByVal aDelegate As [Delegate], ByVal aArgs As Object())
        QueueDelegate(New CQueuedDelegate(aDelegate, aArgs))
    End Sub

    ''' <summary>
    ''' Bypasses the queue: runs the call now on the synchronizing object's thread and returns its
    ''' result.
    ''' </summary>
    Public Function InvokeSynchronizeThread(ByVal aDelegate As [Delegate], ByVal aArgs As Object()) As Object
        Return InvokeSynchronizeThread(New CQueuedDelegate(aDelegate, aArgs))
    End Function

    ''' <summary>
    ''' True only when a synchronizing object is set and the caller is not on its thread.
    ''' </summary>
    Public Function MarshalRequired() As Boolean
        Return Not m_SynchronizeObject Is Nothing AndAlso m_SynchronizeObject.InvokeRequired
    End Function

    Public Overridable Sub Clear()
        SyncLock m_DelegateQueue
            m_DelegateQueue.Clear()
        End SyncLock
    End Sub

End Class ' CDelegateCallQueue

''' <summary>
''' Queue that runs calls synchronously on the thread that queues them, unless the queue is locked.
''' </summary>
Public Class CDelegateSyncCallQueue
    Inherits CDelegateCallQueue

    ''' <summary>
    ''' Lock depth: 0 means idle, 1 means a drain or a single LockQueue is active, and higher values
    ''' mean nested LockQueue calls.
    ''' </summary>
    Private m_nLocks As Integer = 0 ' Not yet locked

    Public Sub New(ByVal aSynchronizeObject As ISynchronizeInvoke)
        MyBase.New(aSynchronizeObject)
    End Sub

    ''' <summary>
    ''' Enqueues the call and, if nobody holds the queue, takes the first lock and drains the queue
    ''' on this thread through UnlockQueue. If the queue is locked, the call waits. This also makes
    ''' a call queued from inside a running delegate run after that delegate returns, not nested
    ''' inside it.
    ''' </summary>
    Protected Overrides Sub QueueDelegate(ByVal aDelegate As CQueuedDelegate)
        Dim bSet As Boolean = False
        SyncLock m_DelegateQueue
            m_DelegateQueue.Enqueue(aDelegate)
            If m_nLocks = 0 Then
                m_nLocks += 1
                bSet = True
            End If
        End SyncLock
        If bSet Then UnlockQueue()
    End Sub

    Public ReadOnly Property Locks() As Integer
        Get
            Return m_nLocks
        End Get
    End Property

    ''' <summary>
    ''' Raises the lock depth so queued calls are held until the matching UnlockQueue brings the
    ''' depth back to one. Example: LockQueue gives 1, LockQueue gives 2, and three calls queue
    ''' without running. UnlockQueue then returns 1 with nothing run, and the next UnlockQueue runs
    ''' all three and returns 0.
    ''' </summary>
    Public Function LockQueue() As Integer
        Dim nLockCount As Integer = 0
        SyncLock m_DelegateQueue
            m_nLocks += 1
            nLockCount = m_nLocks
        End SyncLock
        Return nLockCount
    End Function

    ''' <summary>
    ''' Drops one lock level, first draining the queue when this is the outermost level, and returns
    ''' the remaining depth. If the queue was not locked, it returns 0 and changes nothing.
    ''' </summary>
    Public Function UnlockQueue() As Integer
        Dim aDelegate As CQueuedDelegate
        SyncLock m_DelegateQueue
            If m_nLocks = 0 Then Return 0
            Try

                ' Items queued by other threads while a delegate runs are picked up by this same
                ' loop, so they keep their order.
                While m_nLocks = 1 AndAlso m_DelegateQueue.Count > 0
                    aDelegate = CType(m_DelegateQueue.Dequeue(), CQueuedDelegate)
                    ' The monitor is released during the call so other threads can enqueue without
                    ' waiting. It is re-entered in the Finally so the SyncLock exit and the
                    ' decrement stay balanced even if the call throws.
                    System.Threading.Monitor.Exit(m_DelegateQueue)
                    Try
                        InvokeSynchronizeThread(aDelegate)
                    Finally
                        System.Threading.Monitor.Enter(m_DelegateQueue)
                    End Try
                End While ' Keep unlocking until we get empty

            Finally
                ' Runs even when a delegate throws, so the exception leaves the queue unlocked;
                ' the remaining items wait for the next QueueDelegate.
                m_nLocks -= 1
            End Try
        End SyncLock
        Return m_nLocks
    End Function

End Class

''' <summary>
''' Queue that runs calls on a dedicated worker thread, which is created on demand and ended by the
''' Terminate sentinel.
''' </summary>
Public Class CDelegateAsyncCallQueue
    Inherits CDelegateCallQueue

    ''' <summary>
    ''' The current worker; Nothing when none is running, which makes QueueDelegate start a new one.
    ''' </summary>
    Private m_Thread As System.Threading.Thread = Nothing
    ''' <summary>
    ''' Milliseconds to wait after the first call of a batch before the worker starts on it; 0 means
    ''' it starts at once.
    ''' </summary>
    Private m_QueueLatency As Integer = 0
    ''' <summary>
    ''' DateTime ticks (100 ns each) at which the pending batch may start; 0 means no deadline is
    ''' set.
    ''' </summary>
    Private m_ExecuteAt As Long = 0

    Public Sub New(ByVal aSynchronizeObject As ISynchronizeInvoke)
        MyBase.New(aSynchronizeObject)
    End Sub

    ''' <summary>
    ''' Must be called with the queue monitor held, because Monitor.Wait releases it while waiting
    ''' and retakes it before returning. Returns once items are present and no deadline is pending.
    ''' Each wait ends on Pulse or after at most 500 ms, and the conditions are then checked again.
    ''' </summary>
    Private Sub WaitQueueFilled()
        While m_DelegateQueue.Count = 0 OrElse m_ExecuteAt > 0
            Dim nSleep As Integer = 500
            If m_ExecuteAt > 0 Then
                Dim nNow As Long = System.DateTime.Now.Ticks
                If m_ExecuteAt > nNow Then
                    ' Remaining time in whole milliseconds, rounded up so the wait never ends
                    ' early: 15,001 ticks left gives (15,001 + 9,999) \ 10,000 = 2 ms.
                    nSleep = CInt((m_ExecuteAt - nNow + 9999) \ 10000)
                Else
                    ' The deadline has passed; clearing it lets the next QueueDelegate start a
                    ' fresh latency window.
                    m_ExecuteAt = 0
                    If m_DelegateQueue.Count > 0 Then Return
                End If
            End If
            System.Threading.Monitor.Wait(m_DelegateQueue, nSleep)
        End While
    End Sub

    ''' <summary>
    ''' Worker used when there is no synchronizing object: it takes one packet at a time under the
    ''' lock and runs it on this thread outside the lock.
    ''' </summary>
    Private Sub DoWorkNonMarshaled()
        Dim aDelegate As CQueuedDelegate
        Try
            Do
                SyncLock m_DelegateQueue
                    WaitQueueFilled()
                    aDelegate = CType(m_DelegateQueue.Dequeue(), CQueuedDelegate)
                    If aDelegate Is CQueuedDelegate.Terminate Then
                        ' A Terminate with more calls behind it is dropped and the worker keeps
                        ' going, so calls queued after a Clear still run. Continue Do leaves the
                        ' SyncLock, which releases the monitor.
                        If m_DelegateQueue.Count > 0 Then Continue Do
                        m_Thread = Nothing
                        Return ' To "finally" block
                    End If
                End SyncLock
                aDelegate.InvokeThisThread()
            Loop
        Finally
            SyncLock m_DelegateQueue
                ' Clears the reference only if it still points to this thread, so a worker started
                ' in the meantime is not forgotten; this also covers an exit caused by an
                ' exception from a call.
                If m_Thread Is System.Threading.Thread.CurrentThread Then m_Thread = Nothing
            End SyncLock
        End Try
    End Sub

    ''' <summary>
    ''' Worker used with a synchronizing object: after each wait it marshals Flush, so every call
    ''' queued up to the next Terminate runs as one batch on the owning thread.
    ''' </summary>
    Private Sub DoWorkMarshaled()
        Try
            Do
                SyncLock m_DelegateQueue
                    WaitQueueFilled()
                    If m_DelegateQueue.Peek() Is CQueuedDelegate.Terminate Then
                        m_DelegateQueue.Dequeue()
                        If m_DelegateQueue.Count > 0 Then Continue Do
                        m_Thread = Nothing
                        Return ' To "finally" block
                    End If
                End SyncLock
                ' Runs outside the lock so the owning thread can take the monitor inside Flush
                ' without deadlocking against this worker.
                FlushSynchronized()
                SyncLock m_DelegateQueue
                    ' Once the target Control is disposed, marshaling can no longer run anything,
                    ' so pending calls are discarded and the worker exits.
                    If TypeOf m_SynchronizeObject Is Control AndAlso CType(m_SynchronizeObject, Control).IsDisposed Then
                        m_DelegateQueue.Clear()
                        Return ' To "finally" block
                    End If
                End SyncLock
            Loop
        Finally
            SyncLock m_DelegateQueue
                If m_Thread Is System.Threading.Thread.CurrentThread Then m_Thread = Nothing
            End SyncLock
        End Try
    End Sub

    ''' <summary>
    ''' Enqueues the call and starts the latency window if one is configured and none is pending. It
    ''' then wakes a waiting worker, or starts a worker if none exists. Example: a QueueLatency of
    ''' 200 sets a deadline 2,000,000 ticks ahead, and calls queued before it expires join the same
    ''' batch.
    ''' </summary>
    Protected Overrides Sub QueueDelegate(ByVal aDelegate As CQueuedDelegate)
        SyncLock m_DelegateQueue
            m_DelegateQueue.Enqueue(aDelegate)
            If m_QueueLatency > 0 AndAlso m_ExecuteAt = 0 Then
                m_ExecuteAt = System.DateTime.Now.Ticks + (m_QueueLatency * 10000L)
            End If
            ' Pulse only wakes a thread already in Monitor.Wait; a newly started worker sees the
            ' item when it first checks the count.
            System.Threading.Monitor.Pulse(m_DelegateQueue)

            If m_Thread Is Nothing Then

                Dim aThreadStart As System.Threading.ThreadStart = Nothing

                ' The worker kind is fixed when it starts; the synchronizing object is set only in
                ' the constructor.
                If m_SynchronizeObject Is Nothing Then
                    aThreadStart = AddressOf DoWorkNonMarshaled
                Else
                    aThreadStart = AddressOf DoWorkMarshaled
                End If

                m_Thread = New System.Threading.Thread(aThreadStart)
                m_Thread.Start()
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Runs, on the calling thread, every queued call ahead of the first Terminate. The calls are
    ''' moved into a local queue under the lock and run outside it, so calls queued while they run
    ''' wait for the next pass; a Terminate at the head stays in place for the worker.
    ''' </summary>
    Public Sub Flush()
        Dim nNewQueue As New Queue
        Dim aDelegate As CQueuedDelegate
        SyncLock m_DelegateQueue
            ' Get all but those terminates at stop of queue
            While (m_DelegateQueue.Count > 0 AndAlso _
                   Not m_DelegateQueue.Peek() Is CQueuedDelegate.Terminate)

                nNewQueue.Enqueue(m_DelegateQueue.Dequeue())
            End While
        End SyncLock

        While nNewQueue.Count > 0
            aDelegate = CType(nNewQueue.Dequeue(), CQueuedDelegate)
            If Not aDelegate Is Nothing Then
                aDelegate.InvokeThisThread()
            End If
        End While

    End Sub

    Private Delegate Sub FlushDelegate()

    Public Sub FlushSynchronized()
        ' VB Static local: the delegate to this instance's Flush is created on the first call and
        ' then reused.
        Static aFlushDelegate As FlushDelegate = New FlushDelegate(AddressOf Flush)
        ' DirectCast selects the overload that takes a raw Delegate, which passes the Flush
        ' delegate straight to Invoke.
        InvokeSynchronizeThread(DirectCast(aFlushDelegate, System.Delegate))
    End Sub

    ''' <summary>
    ''' Read when a call is queued, so a change affects only batches started afterwards.
    ''' </summary>
    Public Property QueueLatency() As Integer
        Get
            Return m_QueueLatency
        End Get
        Set(ByVal Value As Integer)
            m_QueueLatency = Value
        End Set
    End Property

    ''' <summary>
    ''' Drops every pending call and, if a worker is running, queues Terminate and wakes the worker
    ''' so it exits once nothing follows. A pending latency deadline still delays that exit until it
    ''' passes.
    ''' </summary>
    Public Overrides Sub Clear()
        SyncLock m_DelegateQueue
            MyBase.Clear()
            If Not m_Thread Is Nothing Then
                m_DelegateQueue.Enqueue(CQueuedDelegate.Terminate)
                System.Threading.Monitor.Pulse(m_DelegateQueue)
            End If
        End SyncLock
    End Sub

End Class ' CDelegateAsyncCallQueue
