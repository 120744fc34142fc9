Imports MIDETRA.DTM.Global.Tracing
Imports MIDETRA.DTM.GUI.Interface.Remoting
Imports MIDETRA.DTM.Remoting

Namespace Remoting

    ''' <summary>
    ''' The object the DTM hands to its GUI controls (IRTRemotingProvider.GetRemotingRoot). A GUI in
    ''' the DTM's own process uses OriginalDataServer directly; a GUI in another process gets a
    ''' transparent proxy of this object and asks it for the connection point of the data server.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Class CDtmRemotingRoot
        Inherits MarshalByRefObject
        Implements IRemoteConnectionPoint

        Private m_DataServer As IGUIDataServer
        Private m_Tracer As CMethodTracer

        Public Sub New(ByVal aDataServer As IGUIDataServer, ByVal aTracer As CMethodTracer)
            m_DataServer = aDataServer
            m_Tracer = aTracer
        End Sub

        ''' <summary>The data server of the DTM (the main data set).</summary>
        Public ReadOnly Property OriginalDataServer() As IGUIDataServer
            Get
                Return m_DataServer
            End Get
        End Property

        Public ReadOnly Property Tracer() As CMethodTracer
            Get
                Return m_Tracer
            End Get
        End Property

        ''' <summary>
        ''' The DTM holds no message stub for its data server, so a GUI in another process cannot
        ''' be served: the call throws, and CRemoteService.ConnectRootStub answers Nothing.
        ''' </summary>
        Public Function GetConnectionPoint() As CRemoteStub Implements IRemoteConnectionPoint.GetConnectionPoint
            Throw New NotSupportedException("The DTM data server is served in its own process only.")
        End Function

    End Class

End Namespace
