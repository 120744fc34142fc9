#Region "Imports"
Imports System
Imports System.Runtime.InteropServices
Imports System.Runtime.Remoting.Messaging
#End Region

<ComVisible(False)> Public Class CInvokeHelper
    Private Delegate Function DoWorkDelegate(ByVal aDelegate As [Delegate], ByVal args() As Object) As Object
    ''' <summary>
    ''' Runs on a thread-pool thread when queued through BeginInvoke. DynamicInvoke wraps an
    ''' exception from the target in a TargetInvocationException.
    ''' </summary>
    Private Shared Function DoWork(ByVal aDelegate As [Delegate], ByVal args() As Object) As Object
        Return aDelegate.DynamicInvoke(args)
    End Function
    ''' <summary>
    ''' Completion callback for AsyncInvoke. EndInvoke finishes the call and rethrows any exception
    ''' from the target here, on the callback thread, not to the caller of AsyncInvoke.
    ''' </summary>
    Private Shared Sub DoWorkCallback(ByVal aAsyncResult As IAsyncResult)
        Dim ar As AsyncResult = CType(aAsyncResult, AsyncResult)
        Dim dlgt As DoWorkDelegate = CType(ar.AsyncDelegate, DoWorkDelegate)
        Dim returnValue As Object = dlgt.EndInvoke(aAsyncResult)
    End Sub

    Public Shared Function SyncInvoke(ByVal aDelegate As [Delegate], ByVal args() As Object) As Object
        Return aDelegate.DynamicInvoke(args)
    End Function
    Public Shared Sub AsyncInvoke(ByVal aDelegate As [Delegate], ByVal args() As Object)
        Dim aCallbackHandler As New AsyncCallback(AddressOf DoWorkCallback)
        ' Static local, so one DoWorkDelegate is created on first use and shared by later calls.
        Static aAsyncWorkDelegate As New DoWorkDelegate(AddressOf DoWork)

        ' Returns at once. The callback collects the result and discards it.
        Dim aResult As IAsyncResult = aAsyncWorkDelegate.BeginInvoke(aDelegate, args, aCallbackHandler, Nothing)
    End Sub
    Public Shared Function AsyncCompletedInvoke(ByVal aDelegate As [Delegate], ByVal args() As Object) As Object
        Static aAsyncWorkDelegate As New DoWorkDelegate(AddressOf DoWork)

        Dim aResult As IAsyncResult = aAsyncWorkDelegate.BeginInvoke(aDelegate, args, Nothing, Nothing)

        ' Polls in waits of up to 100 ms, so the caller blocks just as with SyncInvoke while the
        ' target runs on a pool thread.
        While (aResult.IsCompleted = False)
            aResult.AsyncWaitHandle.WaitOne(100, False)
        End While

        ' Returns the target's result, or rethrows the exception it raised.
        Return aAsyncWorkDelegate.EndInvoke(aResult)
    End Function
End Class
