''' <summary>
''' Client half of a remote pair. A proxy gets its stub either directly through CreateFromStub, or
''' by asking its creator proxy, whose stub builds a matching stub through CRemoteStub.CreateRemote.
''' Attach then stores the stub, InitialOnAttach copies the channel id onto it, and
''' CreateWellKnownObjects runs last as a hook for subclasses. A child proxy takes its creator's
''' channel id at construction. When a stream arrives, ProcessStream rebuilds a formatter from it,
''' runs the request and response phases, and returns the formatted reply.
''' </summary>
Public MustInherit Class CRemoteProxy
    Inherits CRemoteObject

#Region "Private Members"
    ''' <summary>
    ''' Counterpart returned by Adapter. It is Nothing until Attach and again after UnMarshal.
    ''' </summary>
    Private m_Stub As CRemoteStub
    ''' <summary>
    ''' Set only by the creator constructor. The CreateRemote path needs it, so a proxy built from a
    ''' channel id alone must use CreateFromStub.
    ''' </summary>
    Private m_Creator As CRemoteProxy
    Private m_ChannelId As String = Nothing
#End Region ' Private Members

#Region "Delegates Definitions"
    Protected Delegate Sub SubDelegate()
    Protected Delegate Sub SubBoolDelegate(ByVal abValue As Boolean)
    Protected Delegate Sub SubIntDelegate(ByVal anValue As Int32)
    Protected Delegate Sub SubStringDelegate(ByVal aStr As String)
    Protected Delegate Sub SubStringStringDelegate(ByVal aStr1 As String, ByVal aStr2 As String)

    Protected Delegate Function FuncRetBooleanDelegate() As Boolean
    Protected Delegate Function FuncBooleanIntegerRetBooleanDelegate(ByVal aBool As Boolean, ByVal aInt As Integer) As Boolean
    Protected Delegate Function FuncBooleanStringRetBooleanDelegate(ByVal aBool As Boolean, ByVal aStr As String) As Boolean
    Protected Delegate Function FuncIntegerRetBooleanDelegate(ByVal aInt As Integer) As Boolean
    Protected Delegate Function FuncStringRetBooleanDelegate(ByVal aStr As String) As Boolean
    Protected Delegate Function FuncStringRetStringDelegate(ByVal aStr As String) As String

    Protected Delegate Function FuncRetHashTableDelegate() As Hashtable
    Protected Delegate Function FuncStringRetHashTableDelegate(ByVal aStr As String) As Hashtable
#End Region ' Delegates Definitions

#Region "Constructor and Destructor"
    ''' <summary>
    ''' Passed to the stub, which matches it by full type name to pick a creator entry.
    ''' </summary>
    MustOverride ReadOnly Property RemoteType() As Type
    Protected Sub New(ByVal aChannelId As String)
        m_ChannelId = aChannelId
    End Sub
    Protected Sub New(ByVal aCreator As CRemoteProxy)
        m_Creator = aCreator
        ' aCreator must not be Nothing. Its channel id is copied once, here.
        m_ChannelId = aCreator.m_ChannelId
    End Sub
#End Region ' Constructor and Destructor

#Region "Helper Functions for Creation, Attachment and Initialization"
    ''' <summary>
    ''' Runs on the creator proxy, whose own stub builds the new stub. The creator must therefore
    ''' already be attached, or m_Stub is Nothing and the call throws a NullReferenceException.
    ''' </summary>
    Protected Overloads Function CreateRemote(ByVal aProxy As CRemoteProxy, ByVal astrArgs() As String) As Boolean
        Dim aStub As CRemoteStub = m_Stub.CreateRemote(aProxy, aProxy.RemoteType, astrArgs)
        If aStub Is Nothing Then Return False
        Return aProxy.Attach(aStub)
    End Function
    Protected Overridable Overloads Function Attach(ByVal aStub As CRemoteStub) As Boolean
        If aStub Is Nothing Then Return False
        m_Stub = aStub
        ' m_Stub is assigned before InitialOnAttach runs, so overrides of it can use the stub.
        Return InitialOnAttach()
    End Function
    Protected Overridable Overloads Function InitialOnAttach() As Boolean
        m_Stub.ChannelId = ChannelId
        Return True ' never fails
    End Function
    Protected Overridable Overloads Function CreateWellKnownObjects() As Boolean
        Return True ' never fails
    End Function
#End Region ' Helper Functions for Creation, Attachment and Initialization

#Region "Client side creation of well known types"
    Public Function CreateFromStub(ByVal aRemote As CRemoteStub) As Boolean
        ' The order matters: the stub is attached first, because the well-known objects created
        ' next may rely on it.
        If Not (Attach(aRemote)) Then Return False
        Return CreateWellKnownObjects()
    End Function
    Public Overloads Function CreateRemote() As Boolean
        Return CreateRemote(New String() {})
    End Function
    Public Overloads Function CreateRemote(ByVal astrArg As String) As Boolean
        Return CreateRemote(New String() {astrArg})
    End Function
#End Region ' Client side creation of well known types

#Region "Implement CRemoteObject MustOverride Interface"
    Public ReadOnly Property ChannelId() As String
        Get
            Return m_ChannelId
        End Get
    End Property
    Public Overrides ReadOnly Property Adapter() As CRemoteObject
        Get
            Return m_Stub
        End Get
    End Property
    Public Overrides Sub UnMarshal()
        m_Stub = Nothing
    End Sub
    Public Overrides ReadOnly Property IsProxy() As Boolean
        Get
            Return True
        End Get
    End Property
    Public Overrides Function ProcessStream(ByVal aMessageStream As CMessageStream) As CMessageStream
        Dim aFormatter As CRemoteFormatter = CreateFormatterFromStream(aMessageStream)
        ' Nothing here means either no known formatter or a formatter name in the stream that does
        ' not match. The results of ProcessRequest and ProcessResponse are ignored, and the reply
        ' is formatted either way.
        If aFormatter Is Nothing OrElse Not aFormatter.Parse(Me, aMessageStream) Then Return Nothing
        aFormatter.ProcessRequest(Me)
        aFormatter.ProcessResponse(Me)
        Return aFormatter.Format(Me)
    End Function
#End Region ' Implement CRemoteObject MustOverride Interface

#Region "Client specific creation of CRemoteStub"
    Public Overridable Overloads Function CreateRemote(ByVal astrArgs() As String) As Boolean
        ' Example: a child proxy with astrArgs {"x"} asks its creator, whose stub creates a stub
        ' of this proxy's RemoteType and attaches it back to this proxy. CreateWellKnownObjects
        ' runs only after that succeeds.
        If m_Creator Is Nothing OrElse Not (m_Creator.CreateRemote(Me, astrArgs)) Then Return False
        Return CreateWellKnownObjects()
    End Function
#End Region ' Client specific creation of CRemoteStub
End Class
