Imports System.Runtime.Remoting.Channels
Imports MIDETRA.DTM.Remoting
Imports Xunit

Public Class RemotingTests

    <Fact>
    Public Sub ServerRemotingRegistersItsChannelOnce()
        CRemoteService.startServerRemoting()
        CRemoteService.startServerRemoting()
        Dim nCount As Integer = ChannelServices.RegisteredChannels.Count(Function(c) c.ChannelName.StartsWith("DTMMaster Channel"))
        Assert.Equal(1, nCount)
    End Sub

    <Fact>
    Public Sub AsyncCallQueueRunsCallsQueuedAfterClear()
        Dim oBusy As New System.Threading.ManualResetEvent(False), oRelease As New System.Threading.ManualResetEvent(False)
        Dim oDone As New System.Threading.ManualResetEvent(False)
        Dim oQueue As New CDelegateAsyncCallQueue(Nothing)
        oQueue.QueueSubDelegate(New Action(Sub()
                                               oBusy.Set()
                                               oRelease.WaitOne()
                                           End Sub), Nothing)
        Assert.True(oBusy.WaitOne(5000))
        ' Clear while the worker runs a call, then queue a new one before the worker ends.
        oQueue.Clear()
        oQueue.QueueSubDelegate(New Action(Sub() oDone.Set()), Nothing)
        oRelease.Set()
        Assert.True(oDone.WaitOne(5000))
        ' The worker goes on after the first stop marker; a second Clear ends it.
        oQueue.Clear()
    End Sub

End Class
