Imports System
Imports System.Threading
Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Channels

Public Class CRemoteService
    Public Enum rsState
        rsError = 0
        rsRegistered
        rsInProcess
        rsConnectionRefused
        rsConnected
    End Enum
    Private Shared m_lockingObject As New Object()
    ''' <summary>
    ''' Any exception from the connection point, such as an unreachable remote end, is swallowed and
    ''' reported as Nothing.
    ''' </summary>
    Public Function ConnectRootStub(ByVal aConnectionPoint As IRemoteConnectionPoint) As CRemoteStub
        Try
            Return aConnectionPoint.GetConnectionPoint()
        Catch ex As Exception
        End Try
        Return Nothing
    End Function
    Public Overridable Function DisConnect() As Boolean
        Return True
    End Function
    Public Shared Sub startServerRemoting()
        startTransparentProxyRemoting()
    End Sub
    ''' <summary>
    ''' Only a transparent proxy, meaning an object living in another process or application domain,
    ''' needs the channel on the client side. A local object skips registration.
    ''' </summary>
    Public Shared Sub startCientRemoting(ByVal a_obj As [Object])
        If RemotingServices.IsTransparentProxy(a_obj) Then
            startTransparentProxyRemoting()
        End If
    End Sub
    Private Shared Sub startTransparentProxyRemoting()
        ' The lock makes the check-then-register sequence atomic, so concurrent callers cannot
        ' both find the channel missing and register it twice.
        Monitor.Enter(m_lockingObject)
        Try
            Dim bFound As Boolean = False
            Dim aChannel As Channels.IChannel
            ' The channel is found by its fixed name, so repeated start calls reuse the first
            ' registration.
            For Each aChannel In ChannelServices.RegisteredChannels
                If aChannel.ChannelName = "DTMMaster Channel BCE8EB83-B9B5-4363-8591-FB193A95440B" Then
                    bFound = True
                    Exit For
                End If
            Next
            If Not bFound Then
                Dim clientSinkProvider As New BinaryClientFormatterSinkProvider()
                Dim serverSinkProvider As New BinaryServerFormatterSinkProvider()
                ' The Full level lets incoming messages carry object references, such as the
                ' remote objects passed between proxy and stub.
                serverSinkProvider.TypeFilterLevel = System.Runtime.Serialization.Formatters.TypeFilterLevel.Full

                Dim properties1 As New Hashtable()
                ' Port 0 lets the system choose any free port.
                properties1.Add("port", 0)
                properties1.Add("bindTo", "127.0.0.1") ' Only processes of this machine reach the full type filter
                properties1.Add("priority", "1234")
                properties1.Add("name", "DTMMaster Channel BCE8EB83-B9B5-4363-8591-FB193A95440B")
                Dim aChnl As New System.Runtime.Remoting.Channels.Tcp.TcpChannel(properties1, clientSinkProvider, serverSinkProvider)

                System.Runtime.Remoting.Channels.ChannelServices.RegisterChannel(aChnl)
            End If
        Finally
            Monitor.Exit(m_lockingObject)
        End Try
    End Sub
End Class
