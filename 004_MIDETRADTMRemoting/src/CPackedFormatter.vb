''' <summary>
''' Formatter that keeps its message in a CDictionaryStream and passes that stream to the packed
''' request and response handlers of the proxy or stub. Its full type name is the only entry in
''' CRemoteObject's creator table, which is how a received stream gets a CPackedFormatter rebuilt on
''' the other side.
''' </summary>
Public Class CPackedFormatter
    Inherits CRemoteFormatter

    Public Sub New()
        MyBase.New(New CDictionaryStream)
    End Sub
#Region "Implement CRemoteFormatter MustOverride Interface"
    Public Overloads Overrides Function ProcessRequest(ByVal aProxy As CRemoteProxy) As Boolean
        Return aProxy.ProcessPackedRequest(m_MessageStream)
    End Function
    Public Overloads Overrides Function ProcessRequest(ByVal aStub As CRemoteStub) As Boolean
        Return aStub.ProcessPackedRequest(m_MessageStream)
    End Function
    Public Overloads Overrides Function ProcessResponse(ByVal aProxy As CRemoteProxy) As Boolean
        Return aProxy.ProcessPackedResponse(m_MessageStream)
    End Function
    Public Overloads Overrides Function ProcessResponse(ByVal aStub As CRemoteStub) As Boolean
        Return aStub.ProcessPackedResponse(m_MessageStream)
    End Function
#End Region
End Class
