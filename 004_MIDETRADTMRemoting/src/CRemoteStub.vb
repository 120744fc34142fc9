''' <summary>
''' Server half of a remote pair. A parent stub's CreateRemote looks up the requested type's full
''' name in the overridable CreatorTable, calls the matching creator delegate with the string
''' arguments, and attaches the new stub to the requesting proxy. The Protected
''' ProcessStream(formatter) drives a round trip started on this side: request phase, format, send
''' through the proxy's ProcessStream, parse the reply, response phase. The public ProcessStream
''' serves the other direction, answering a stream sent by the proxy.
''' </summary>
Public MustInherit Class CRemoteStub
    Inherits CRemoteObject

#Region "Private Members"
    ''' <summary>
    ''' Counterpart returned by Adapter and the target of outbound round trips. It is Nothing until
    ''' Attach and again after UnMarshal.
    ''' </summary>
    Private m_Proxy As CRemoteProxy = Nothing
    ''' <summary>
    ''' Set by the proxy during its InitialOnAttach.
    ''' </summary>
    Private m_ChannelId As String = Nothing
#End Region

#Region "Helper Functions for Formatter Processing"
    Protected Overloads Function ProcessStream(ByVal aFormatter As CRemoteFormatter) As Boolean
        ' A failed request phase stops the round trip before anything is sent.
        If Not aFormatter.ProcessRequest(Me) Then Return False

        Dim aMessageStream As CMessageStream = aFormatter.Format(Me)
        ' Blocks until the proxy has processed the stream and returned its reply.
        aMessageStream = m_Proxy.ProcessStream(aMessageStream)
        ' A reply stamped with a different formatter name ends the round trip with False, before
        ' the response phase runs.
        If Not aFormatter.Parse(Me, aMessageStream) Then Return False
        Return aFormatter.ProcessResponse(Me)
    End Function
#End Region ' Helper Functions for Formatter Processing

#Region "Helper Functions for Creation"
    Delegate Function CreatorDelegate(ByVal astrArgs() As String) As CRemoteStub
    Protected Structure TItem
        Dim strType As String
        Dim pCreator As CreatorDelegate
        Public Sub New(ByVal astrType As String, ByVal pCreator As CreatorDelegate)
            strType = astrType
            Me.pCreator = pCreator
        End Sub
        Public Sub New(ByVal aType As Type, ByVal pCreator As CreatorDelegate)
            strType = aType.ToString
            Me.pCreator = pCreator
        End Sub
    End Structure
    ''' <summary>
    ''' Empty by default, so a stub class that does not override it cannot create child stubs; every
    ''' lookup misses and is traced.
    ''' </summary>
    Protected Overridable ReadOnly Property CreatorTable() As TItem()
        Get
            Return New TItem() {}
        End Get
    End Property
    Protected Overridable Overloads Function Attach(ByVal aProxy As CRemoteProxy) As Boolean
        If aProxy Is Nothing Then Return False
        m_Proxy = aProxy
        Return True
    End Function
    Public Overloads Function CreateRemote(ByVal aProxy As CRemoteProxy, ByVal aRemoteType As Type) As CRemoteStub
        Return CreateRemote(aProxy, aRemoteType, New String() {})
    End Function
    Public Overloads Function CreateRemote(ByVal aProxy As CRemoteProxy, ByVal aRemoteType As Type, ByVal astrArgs As String) As CRemoteStub
        Return CreateRemote(aProxy, aRemoteType, New String() {astrArgs})
    End Function
#End Region ' Helper Functions for Creation

#Region "MustOverride Methods and Properties for Creation"
    ''' <summary>
    ''' Entries are matched by full type name, and the first match wins. For example, a RemoteType
    ''' whose ToString is "Ns.Foo" uses the first entry whose strType is "Ns.Foo". A creator that
    ''' returns Nothing yields Nothing without any trace.
    ''' </summary>
    Public Overridable Overloads Function CreateRemote(ByVal aProxy As CRemoteProxy, ByVal aRemoteType As Type, ByVal astrArgs() As String) As CRemoteStub
        Dim aCreatorTable As TItem() = CreatorTable
        Dim strType As String = aRemoteType.ToString
        Dim pCreator As CreatorDelegate = Nothing
        For nIdx As Integer = 0 To aCreatorTable.Length - 1
            If strType = aCreatorTable(nIdx).strType Then
                pCreator = aCreatorTable(nIdx).pCreator
                Exit For
            End If
        Next
        If pCreator Is Nothing Then
            TraceError(aRemoteType, astrArgs)
            Return Nothing
        End If
        Dim aRemote As CRemoteStub = pCreator(astrArgs)
        If aRemote Is Nothing Then Return Nothing
        ' Linking the new stub to the requesting proxy here lets the proxy's Attach then complete
        ' the pairing in the other direction.
        aRemote.Attach(aProxy)
        Return aRemote
    End Function
#End Region ' MustOverride Methods and Properties for Creation

#Region "Attribute accessors"
    Public Property ChannelId() As String
        Get
            Return m_ChannelId
        End Get
        Set(ByVal value As String)
            m_ChannelId = value
        End Set
    End Property
#End Region

#Region "Implement CRemoteObject MustOverride Interface"
    Public Overrides ReadOnly Property Adapter() As CRemoteObject
        Get
            Return m_Proxy
        End Get
    End Property
    Public Overrides Sub UnMarshal()
        m_Proxy = Nothing
    End Sub
    Public Overrides ReadOnly Property IsProxy() As Boolean
        Get
            Return False
        End Get
    End Property
    Public Overrides Function ProcessStream(ByVal aMessageStream As CMessageStream) As CMessageStream
        Dim aFormatter As CRemoteFormatter = CreateFormatterFromStream(aMessageStream)
        If aFormatter Is Nothing OrElse Not aFormatter.Parse(Me, aMessageStream) Then Return Nothing
        aFormatter.ProcessRequest(Me)
        aFormatter.ProcessResponse(Me)
        Return aFormatter.Format(Me)
    End Function
#End Region ' Implement CRemoteObject MustOverride Interface

End Class
