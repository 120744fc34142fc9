Imports System.Runtime.Remoting
''' <summary>
''' Common base for the proxy and stub halves of a remote pair. Each side reaches its counterpart
''' through Adapter and calls through the Invoke wrappers only while marshaled. The first failed
''' call makes the object tear itself down. It inherits MarshalByRefObject so it is passed by
''' reference across remoting.
''' </summary>
Public MustInherit Class CRemoteObject
    Inherits MarshalByRefObject
    Implements IDisposable

#Region "SubProperty and Function Arguments"
    Protected Delegate Function ProcessStreamDelegate(ByVal aMessageStream As CMessageStream) As CMessageStream
#End Region ' SubProperty and Function Arguments

#Region "Helper Functions for Adaptor and Dispatch Interface Access"
    ''' <summary>
    ''' Returns the dispatch interface of the object's counterpart. It returns Nothing when the
    ''' argument is not a CRemoteObject, its type does not implement aRemoteType, it has no Adapter,
    ''' or the counterpart's DispatchInterface is Nothing.
    ''' </summary>
    Protected Shared Function GetSourceInterface(ByVal aInterface As Object, ByVal aRemoteType As Type) As Object
        If Not (TypeOf aInterface Is CRemoteObject) Then Return Nothing
        Dim aRemoteObject As CRemoteObject = CType(aInterface, CRemoteObject)
        ' GetInterfaces lists only interfaces, so aRemoteType must be an interface type; a class
        ' type never matches.
        If Array.IndexOf(aInterface.GetType.GetInterfaces, aRemoteType) = -1 Then Return Nothing
        Dim aSource As CRemoteObject = aRemoteObject.Adapter
        If aSource Is Nothing Then Return Nothing
        Return aSource.DispatchInterface
    End Function
#End Region ' Helper Functions for Adaptor and Dispatch Interface Access

#Region "Helper Functions for Error Handling"
    Private Structure TItem
        Dim strType As String
        Dim rfType As Type
        Public Sub New(ByVal aType As Type)
            strType = aType.ToString
            rfType = aType
        End Sub
    End Structure
    ''' <summary>
    ''' Maps the full type name found under "$Formatter" to a formatter type for
    ''' CreateFormatterFromStream. CPackedFormatter is the only entry, so any other name yields
    ''' Nothing.
    ''' </summary>
    Private Shared m_CreatorTable As TItem() = New TItem() {New TItem(GetType(CPackedFormatter))}
    Protected Shared Sub TraceError(ByVal astrMsg As String)
    End Sub
    Protected Sub TraceError(ByVal aRemoteType As Type, ByVal astrArgs() As String)
        TraceError(String.Format("{0}: Can not create object of type {1} from args {2}", Me.GetType.ToString, aRemoteType.ToString, String.Join(",", astrArgs)))
    End Sub
    ''' <summary>
    ''' When the object is not marshaled, aNothing is returned without calling the delegate. If the
    ''' call throws, the object panic-unmarshals itself and aNothing is returned, so the caller sees
    ''' a default value instead of an exception.
    ''' </summary>
    Protected Function SyncInvoke(ByVal aDelegate As [Delegate], ByVal args() As Object, ByVal aNothing As Object) As Object
        If Not (IsMarshaled) Then Return aNothing
        Try
            Return CInvokeHelper.SyncInvoke(aDelegate, args)
        Catch ex As Exception
            PanicUnMarshal(ex)
        End Try
        Return aNothing
    End Function
    ''' <summary>
    ''' Only exceptions raised while starting the call reach this Catch. A failure inside the target
    ''' surfaces in CInvokeHelper's callback instead.
    ''' </summary>
    Protected Sub AsyncInvoke(ByVal aDelegate As [Delegate], ByVal args() As Object, ByVal aNothing As Object)
        If Not (IsMarshaled) Then Return
        Try
            CInvokeHelper.AsyncInvoke(aDelegate, args)
        Catch ex As Exception
            PanicUnMarshal(ex)
        End Try
    End Sub
    Protected Function AsyncCompletedInvoke(ByVal aDelegate As [Delegate], ByVal args() As Object, ByVal aNothing As Object) As Object
        If Not (IsMarshaled) Then Return aNothing
        Try
            Return CInvokeHelper.AsyncCompletedInvoke(aDelegate, args)
        Catch ex As Exception
            PanicUnMarshal(ex)
        End Try
        Return aNothing
    End Function
    ''' <summary>
    ''' The error is recorded before disposing, and disposing unmarshals and disconnects the object.
    ''' From then on IsPanicUnMarshaled is True.
    ''' </summary>
    Protected Overridable Overloads Sub PanicUnMarshal(ByVal aEx As Exception)
        Me.m_Error = New CRemoteError(aEx)
        Me.Dispose(True)
    End Sub
#End Region ' Helper Functions for Error Handling

#Region "MustOverride Properties and Methods"
    Public MustOverride ReadOnly Property Adapter() As CRemoteObject
    Public MustOverride Sub UnMarshal()
    Public MustOverride ReadOnly Property DispatchInterface() As Object
    Public MustOverride ReadOnly Property IsProxy() As Boolean
    Public MustOverride Function ProcessStream(ByVal aMessageStream As CMessageStream) As CMessageStream
#End Region ' MustOverride Properties and Methods

#Region "Some Common Utilities for subclasses"
    Public Shared Function CreateFormatterFromStream(ByVal aMessageStream As CMessageStream) As CRemoteFormatter
        Dim strFormatter As String = aMessageStream.StringItem(CRemoteFormatter.FORMATTER)
        Dim aRemoteType As Type = Nothing
        For nType As Int32 = 0 To m_CreatorTable.Length - 1
            If strFormatter = m_CreatorTable(nType).strType Then
                aRemoteType = m_CreatorTable(nType).rfType
                Exit For
            End If
        Next
        If aRemoteType Is Nothing Then Return Nothing
        ' The formatter type needs a public parameterless constructor; otherwise GetConstructor
        ' returns Nothing.
        Dim aConstructor As Reflection.ConstructorInfo = aRemoteType.GetConstructor(New Type() {})
        If aConstructor Is Nothing Then
            TraceError(String.Format("Can not create formatter of type {0}", strFormatter))
            Return Nothing
        End If
        Dim aStringArgs As String() = aMessageStream.StringArrayItem(CRemoteFormatter.FORMATTERARGS)
        ' Passing Nothing supplies no arguments to the parameterless constructor.
        Return CType(aConstructor.Invoke(Nothing), CRemoteFormatter)
    End Function

    Private m_Error As CRemoteError = Nothing
    Public ReadOnly Property IsStub() As Boolean
        Get
            Return Not Me.IsProxy
        End Get
    End Property
    Public ReadOnly Property IsDispatched() As Boolean
        Get
            Return Not (Me.DispatchInterface Is Nothing)
        End Get
    End Property
    Public ReadOnly Property [Error]() As CRemoteError
        Get
            Return m_Error
        End Get
    End Property
    ''' <summary>
    ''' A stub always counts as marshaled. A proxy counts only when its stub exists and exposes a
    ''' DispatchInterface. For example, after UnMarshal a proxy has no Adapter, so this returns
    ''' False and the Invoke wrappers skip the call.
    ''' </summary>
    Public Overridable ReadOnly Property IsMarshaled() As Boolean
        Get
            If Me.IsStub Then Return True
            Dim aRemote As CRemoteObject = Me.Adapter
            If aRemote Is Nothing Then Return False
            Return aRemote.IsDispatched
        End Get
    End Property
    Public Overridable ReadOnly Property IsPanicUnMarshaled() As Boolean
        Get
            Return (Not m_Error Is Nothing)
        End Get
    End Property

    ''' <summary>
    ''' The default handlers report failure. Subclasses that are driven by CPackedFormatter override
    ''' them.
    ''' </summary>
    Public Overridable Function ProcessPackedRequest(ByVal aMessageStream As CMessageStream) As Boolean
        Return False
    End Function
    Public Overridable Function ProcessPackedResponse(ByVal aMessageStream As CMessageStream) As Boolean
        Return False
    End Function

#End Region ' Some Common Utilities for subclasses

#Region "Marshalling Behavior"
    ''' <summary>
    ''' Because the lease never expires, the object stays remotely reachable until Dispose calls
    ''' RemotingServices.Disconnect.
    ''' </summary>
    Public Overrides Function InitializeLifetimeService() As Object
        Return Nothing ' lease will never expire
    End Function
    ' Don't put Dispose into the interface!
    Protected Sub IDisposable_Dispose() Implements IDisposable.Dispose
        Me.Dispose(True)
    End Sub
    ''' <summary>
    ''' When disposing is False nothing happens. Otherwise the link to the counterpart is dropped
    ''' first, and then the object is disconnected from remoting.
    ''' </summary>
    Private Sub Dispose(ByVal disposing As Boolean)
        If Not disposing Then Return
        UnMarshal()
        System.Runtime.Remoting.RemotingServices.Disconnect(Me)
    End Sub
#End Region ' Marshalling Behavior
End Class
