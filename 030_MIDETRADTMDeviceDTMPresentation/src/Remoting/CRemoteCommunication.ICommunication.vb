Imports MIDETRA.DTM.PrivateFunctions

Namespace Remoting
	''' <summary>
	''' Presentation -> Business methods of the communication proxy: each call is passed to the
	''' Business communication; openConnection waits for its answer, the others run asynchronously.
	''' </summary>
	Partial Public Class CRemoteCommunication

		''' <summary>
		''' This is the one member here sent with SyncInvoke, so the caller blocks until the
		''' Business side answers; the answer comes back as Object and CBool turns it into the
		''' result.
		''' </summary>
		Public Function openConnection(ByVal anValidate As TValidateType) As Boolean Implements ICommunication.openConnection
			Return CBool(SyncInvoke(New OpenConnectionDelegate(AddressOf m_Communication.openConnection), New Object() {anValidate}, False))
		End Function

		Public Sub closeConnection() Implements ICommunication.closeConnection
			' AsyncInvoke returns before the Business side has run closeConnection, so the caller
			' cannot see whether or when the connection closed.
			AsyncInvoke(New SubDelegate(AddressOf m_Communication.closeConnection), New Object() {}, Nothing)
		End Sub

		Public Sub abortAllAsync() Implements ICommunication.abortAllAsync
			AsyncInvoke(New SubDelegate(AddressOf m_Communication.abortAllAsync), New Object() {}, Nothing)
		End Sub

		Public Sub readAsync(ByVal a_strItem As String) Implements ICommunication.readAsync
			AsyncInvoke(New SubStringDelegate(AddressOf m_Communication.readAsync), New Object() {a_strItem}, Nothing)
		End Sub

		''' <summary>
		''' Each readAsync overload has its own delegate type, because AddressOf on an overloaded
		''' method picks the overload whose signature matches the delegate.
		''' </summary>
		Public Sub readAsync(ByVal a_strRequestParameters() As String, ByVal a_strRequestParameterValues() As String, ByVal a_strItem As String) Implements ICommunication.readAsync
			AsyncInvoke(New readAsync2Delegate(AddressOf m_Communication.readAsync), New Object() {a_strRequestParameters, a_strRequestParameterValues, a_strItem}, Nothing)
		End Sub

		Public Sub readAsyncGroup(ByVal a_strItems() As String) Implements ICommunication.readAsyncGroup
			AsyncInvoke(New readAsyncGroupDelegate(AddressOf m_Communication.readAsyncGroup), New Object() {a_strItems}, Nothing)
		End Sub

		''' <summary>
		''' The argument array must list the values in the delegate's parameter order: request
		''' parameters, their values, then the items.
		''' </summary>
		Public Sub readAsyncGroup(ByVal a_strRequestParameters() As String, ByVal a_strRequestParameterValues() As String, ByVal a_strItems() As String) Implements ICommunication.readAsyncGroup
			AsyncInvoke(New readAsyncGroup2Delegate(AddressOf m_Communication.readAsyncGroup), New Object() {a_strRequestParameters, a_strRequestParameterValues, a_strItems}, Nothing)
		End Sub

		Public Sub writeAsync(ByVal a_strItem As String, ByVal a_strValue As String) Implements ICommunication.writeAsync
			' Item comes before value in the array, matching writeAsync's parameters.
			AsyncInvoke(New SubStringStringDelegate(AddressOf m_Communication.writeAsync), New Object() {a_strItem, a_strValue}, Nothing)
		End Sub

		Public Sub writeAsyncGroup(ByVal a_strItems() As String, ByVal a_strValues() As String) Implements ICommunication.writeAsyncGroup
			AsyncInvoke(New writeAsyncGroupDelegate(AddressOf m_Communication.writeAsyncGroup), New Object() {a_strItems, a_strValues}, Nothing)
		End Sub

		Public Sub readCompleteDeviceAsync(ByVal a_ProgressDelegate As ProgressDelegate) Implements ICommunication.readCompleteDeviceAsync
			' The complete-device read and write share one delegate type because their signatures
			' match; the ProgressDelegate is placed unchanged in the argument array.
			AsyncInvoke(New readWriteCompleteDeviceAsyncDelegate(AddressOf m_Communication.readCompleteDeviceAsync), New Object() {a_ProgressDelegate}, Nothing)
		End Sub

		Public Sub writeCompleteDeviceAsync(ByVal a_ProgressDelegate As ProgressDelegate) Implements ICommunication.writeCompleteDeviceAsync
			AsyncInvoke(New readWriteCompleteDeviceAsyncDelegate(AddressOf m_Communication.writeCompleteDeviceAsync), New Object() {a_ProgressDelegate}, Nothing)
		End Sub

	End Class
End Namespace
