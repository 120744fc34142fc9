' Presentation-side proxy for the communication interface, with one instance per channel id held
' in a shared table. Create fills that table only when CreateRemote succeeds. ProcessPackedRequest
' handles incoming packed requests: a "$RaiseEvents" stream goes to AsyncInvoke with RaiseEvents,
' which moves onto the thread of invokeControl when one is set, and SyncRaiseEvents then raises
' the error, read and write events statement by statement. "$DisconnectEvent" disposes the proxy
' and drops its channel from the table. Attach accepts only stubs that implement
' ICommunicationRemote and keeps them as the dispatch interface.
#Region " Imports "

Imports System.Runtime.InteropServices

Imports MIDETRA.DTM.Stub
Imports MIDETRA.DTM.Model
Imports MIDETRA.DTM.Model.DataModel
Imports MIDETRA.DTM.PrivateFunctions
Imports MIDETRA.DTM.Remoting

#End Region

Namespace Remoting
	''' <summary>
	''' Proxy for <see cref="ICommunicationRemote"/> interface of Business.
	''' </summary>
	<ComVisible(False)> Public Class CRemoteCommunication
			Inherits CRemoteProxy
			Implements ICommunicationRemote

		''' <summary>
		''' Set only by Attach; stays Nothing if Attach rejected the stub.
		''' </summary>
		Private m_Communication As ICommunicationRemote = Nothing

#Region " Communication management "

		''' <summary>
		''' Shared by all instances and keyed by ChannelId, so Create hands back the same proxy for
		''' the same channel until Disconnect removes the entry.
		''' </summary>
		Private Shared m_Communications As New Hashtable

#End Region	' Communication management

		''' <summary>
		''' When Nothing, events are raised on whichever thread runs RaiseEvents.
		''' </summary>
		Private m_ICSyncControl As Windows.Forms.Control = Nothing
		Public Property invokeControl As Windows.Forms.Control Implements MIDETRA.DTM.PrivateFunctions.ICommunication.invokeControl
			Get
				Return m_ICSyncControl
			End Get
			Set(ByVal Value As Windows.Forms.Control)
				m_ICSyncControl = Value
			End Set
		End Property

		Public Sub New(ByVal aCreator As CRemoteProxy)
			MyBase.New(aCreator)
		End Sub

#Region " Business -> Presentation events "

		Private Event CreateEventCache(ByVal nSize As Integer) Implements MIDETRA.DTM.Model.DataModel.ICommunicationRemote.CreateEventStream

		Public Event ErrorAsyncEvent As CommunicationResultEventHandler Implements MIDETRA.DTM.Model.DataModel.ICommunicationRemote.ErrorAsyncEvent
		Public Event ReadAsyncEvent As ReadResultEventHandler Implements MIDETRA.DTM.Model.DataModel.ICommunicationRemote.ReadAsyncEvent
		Public Event WriteAsyncEvent As CommunicationResultEventHandler Implements MIDETRA.DTM.Model.DataModel.ICommunicationRemote.WriteAsyncEvent

		Private Delegate Function RaiseEventsDelegate(ByVal aMessageStream As CMessageStream) As Boolean
		''' <summary>
		''' Walks statements 0 to $StmntCount-1 and dispatches on each statement's name, unpacking
		''' its argument with the Business-side helpers. An exception in one statement is traced and
		''' the loop goes on. An unknown name returns False at once, so later statements are not
		''' raised: with count 3 and an unknown name at index 1, only index 0 is raised. A count of
		''' 0 returns True.
		''' </summary>
		Private Function SyncRaiseEvents(ByVal aMessageStream As CMessageStream) As Boolean
			Dim l_iStmntCount As Integer = aMessageStream.IntItem("$StmntCount")
			For l_iCurStmntIndex As Integer = 0 To l_iStmntCount - 1
				Try
					Select Case aMessageStream.StringItem(CRemoteFormatter.StatementId(l_iCurStmntIndex))
						Case "$ErrorAsyncEvent" : RaiseEvent ErrorAsyncEvent(MIDETRA.DTM.DeviceDTM.Business.Remoting.CRemoteCommunication.UnpackArg(l_iCurStmntIndex, aMessageStream))
						Case "$ReadAsyncEvent" : RaiseEvent ReadAsyncEvent(MIDETRA.DTM.DeviceDTM.Business.Remoting.CRemoteCommunication.UnpackReadArg(l_iCurStmntIndex, aMessageStream))
						Case "$WriteAsyncEvent" : RaiseEvent WriteAsyncEvent(MIDETRA.DTM.DeviceDTM.Business.Remoting.CRemoteCommunication.UnpackArg(l_iCurStmntIndex, aMessageStream))
						Case Else : Return False
					End Select
				Catch l_excpError As Exception : CRemoteObject.TraceError(l_excpError.Message)
				End Try
			Next
			Return True
		End Function

		Private Function RaiseEvents(ByVal aMessageStream As CMessageStream) As Boolean
			Dim l_oReturn As Boolean = False
			If Not m_ICSyncControl Is Nothing Then
				If m_ICSyncControl.InvokeRequired Then
					' Static makes one delegate per instance, built on the first call that needs
					' marshalling and reused afterwards.
					Static l_oCallback As New RaiseEventsDelegate(AddressOf SyncRaiseEvents)
					' Invoke runs SyncRaiseEvents on the control's thread and hands back its
					' Boolean as Object, which is converted on assignment.
					l_oReturn = m_ICSyncControl.Invoke(l_oCallback, New Object() {aMessageStream})
				Else
					l_oReturn = SyncRaiseEvents(aMessageStream)
				End If
			Else
				l_oReturn = SyncRaiseEvents(aMessageStream)
			End If
			Return l_oReturn
		End Function

		Public Event OnDisconnect(ByVal bNotifyGUI As Boolean) Implements MIDETRA.DTM.Model.DataModel.ICommunicationRemote.OnDisconnect
		Protected Sub Disconnect()
			' The channel id is read before Dispose, so the key used for removal is the one held
			' before disposal.
			Dim l_strChanId As String = ChannelId
			DirectCast(Me, IDisposable).Dispose()
			If m_Communications.Contains(l_strChanId) Then m_Communications.Remove(l_strChanId)
		End Sub

		Protected Overrides Function Attach(ByVal aStub As CRemoteStub) As Boolean
			' A stub without the interface is refused before the base Attach runs, leaving
			' m_Communication unchanged.
			If Not TypeOf aStub Is ICommunicationRemote Then Return False
			m_Communication = aStub
			Return MyBase.Attach(aStub)
		End Function

		Public Shared Function Create(ByVal aCreator As CRemoteProxy) As CRemoteCommunication
			Dim l_strChanId As String = aCreator.ChannelId
			' On a cache hit the existing proxy is returned, and aCreator is used only for its
			' ChannelId.
			If m_Communications.Contains(l_strChanId) Then Return m_Communications(l_strChanId)
			Dim l_Communication As CRemoteCommunication = New CRemoteCommunication(aCreator)
			' If CreateRemote fails, nothing is cached and Nothing is returned, so a later Create
			' for the same channel tries again.
			If l_Communication.CreateRemote Then m_Communications.Add(l_strChanId, l_Communication) : Return l_Communication
			Return Nothing
		End Function

		Private Delegate Function ProcessPackedRequestDelegate(ByVal aMessageStream As CMessageStream) As Boolean

		Public Overrides Function ProcessPackedRequest(ByVal aMessageStream As CMessageStream) As Boolean
			Select Case aMessageStream.StringItem("$Method")
				' The Boolean from RaiseEvents is not passed back; this method returns True for
				' either recognised method name.
				Case "$RaiseEvents" : AsyncInvoke(New ProcessPackedRequestDelegate(AddressOf RaiseEvents), New Object() {aMessageStream}, False)
				Case "$DisconnectEvent" : Disconnect()
				Case Else : Return False
			End Select
			Return True
		End Function

		Public Overrides ReadOnly Property DispatchInterface() As Object
			Get
				' Returns Nothing until a stub has been attached.
				Return m_Communication
			End Get
		End Property

		Public Overrides ReadOnly Property RemoteType() As System.Type
			Get
				Return GetType(ICommunicationRemote)
			End Get
		End Property
#End Region	' Business -> Presentation events

#Region " Presentation -> Business methods "

#Region " Device related methods "

		Private Delegate Function OpenConnectionDelegate(ByVal anValidate As TValidateType) As Boolean

#End Region	' Device related methods


#Region " Channel related methods "

		Private Delegate Sub readAsync2Delegate(ByVal a_strRequestParameters() As String, ByVal a_strRequestParameterValues() As String, ByVal a_strItem As String)

		Private Delegate Sub readAsyncGroupDelegate(ByVal a_strItems() As String)

		Private Delegate Sub readAsyncGroup2Delegate(ByVal a_strRequestParameters() As String, ByVal a_strRequestParameterValues() As String, ByVal a_strItems() As String)

		Private Delegate Sub readWriteCompleteDeviceAsyncDelegate(ByVal a_ProgressDelegate As ProgressDelegate)

		Private Delegate Sub writeAsyncGroupDelegate(ByVal a_strItems() As String, ByVal a_strValues() As String)

#End Region	' Channel related methods

#End Region	' Presentation -> Business methods

	End Class
End Namespace
