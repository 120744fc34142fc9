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

End Class
