Namespace Remoting
''' <summary>
''' Proxy for the <see cref="MIDETRA.DTM.GUI.Interface.Remoting.IGUIDataServer"/> of a DTM that
''' lives in another process: the GUI reaches the Business data server through the root stub.
''' </summary>
''' <remarks></remarks>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CRemoteDataServer
	Inherits MIDETRA.DTM.Remoting.CRemoteProxy
	Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIDataServer

	''' <summary>
	''' Stays Nothing until Attach accepts a stub, and every forwarding member below dereferences
	''' it, so the proxy must be attached before any IGUIDataServer call.
	''' </summary>
	Private m_DataServer As MIDETRA.DTM.GUI.Interface.Remoting.IGUIDataServer = Nothing

	Public Sub New(ByVal aChannelId As String)
		' The channel id is only handed to CRemoteProxy.
		MyBase.New(aChannelId)
	End Sub

	''' <summary>
	''' Only stubs implementing IGUIDataServer are accepted.
	''' </summary>
	Protected Overrides Function Attach(ByVal aStub As MIDETRA.DTM.Remoting.CRemoteStub) As Boolean

		' The stub's type is checked first: a stub that does not implement IGUIDataServer makes
		' Attach return False without reaching the base Attach.
		If TypeOf aStub Is MIDETRA.DTM.GUI.Interface.Remoting.IGUIDataServer Then
			m_DataServer = aStub
		Else
			Return False
		End If
		' m_DataServer is already set when the base Attach runs, and the base result becomes the
		' result of this Attach.
		Return MyBase.Attach(aStub)

	End Function

	Public Overrides ReadOnly Property DispatchInterface As Object
		Get
			' Returns the attached stub, or Nothing before a successful Attach.
			Return m_DataServer
		End Get
	End Property

	Public Overrides ReadOnly Property RemoteType As System.Type
		Get
			' Fixed to the interface type, whatever stub is attached.
			Return GetType(MIDETRA.DTM.GUI.Interface.Remoting.IGUIDataServer)
		End Get
	End Property

#Region "IGUIDataServer: all members forward to the attached data server"

	Public ReadOnly Property IsRemote As Boolean Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIDataServer.IsRemote
		Get
			' Answered here and never forwarded, so it is True even before Attach, unlike every
			' other member of this region.
			Return True
		End Get
	End Property

	Public Function StartSubServer(ByVal astrFunction As String) As MIDETRA.DTM.GUI.Interface.Remoting.IGUIDataServer Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIDataServer.StartSubServer
		' The data server the stub returns is passed back as it is; this proxy does not wrap it in
		' another CRemoteDataServer.
		Return m_DataServer.StartSubServer(astrFunction)
	End Function

	Public Function RegisterGuiObserver(ByVal anContext As MIDETRA.DTM.GUI.Interface.Remoting.IGUIObserver.eControlingContext, ByVal aGuiObserver As MIDETRA.DTM.GUI.Interface.Remoting.IGUIObserver) As Boolean Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIDataServer.RegisterGuiObserver
		' The observer object goes to the stub unchanged; CDtmGui keeps this result to know later
		' whether it must deregister.
		Return m_DataServer.RegisterGuiObserver(anContext, aGuiObserver)
	End Function

	Public Function DeregisterGuiObserver(ByVal anContext As MIDETRA.DTM.GUI.Interface.Remoting.IGUIObserver.eControlingContext, ByVal aGuiObserver As MIDETRA.DTM.GUI.Interface.Remoting.IGUIObserver) As Boolean Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIDataServer.DeregisterGuiObserver
		Return m_DataServer.DeregisterGuiObserver(anContext, aGuiObserver)
	End Function

	Public ReadOnly Property RegisteredGuiCount As Integer Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIDataServer.RegisteredGuiCount
		Get
			Return m_DataServer.RegisteredGuiCount
		End Get
	End Property

	Public ReadOnly Property Mirror As MIDETRA.DTM.GUI.Interface.Remoting.IGUIMirror Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIDataServer.Mirror
		Get
			' Mirror, DataState and Communicator are whatever the stub returns, possibly Nothing;
			' CDtmGui.UpdateGUIStates tests each one for Nothing before using it.
			Return m_DataServer.Mirror
		End Get
	End Property

	Public Function GetLanguageText(ByVal astrKey As String) As String Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIDataServer.GetLanguageText
		Return m_DataServer.GetLanguageText(astrKey)
	End Function

	Public Function GetDictionaryTexts(ByVal astrDictionary As String, ByVal astrKeys() As String) As String() Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIDataServer.GetDictionaryTexts
		Return m_DataServer.GetDictionaryTexts(astrDictionary, astrKeys)
	End Function

	Public Function GetTableEntries(ByVal astrTableName As String) As Hashtable Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIDataServer.GetTableEntries
		Return m_DataServer.GetTableEntries(astrTableName)
	End Function

	Public Function GetMainTableEntries() As Hashtable Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIDataServer.GetMainTableEntries
		Return m_DataServer.GetMainTableEntries()
	End Function

	Public Function GetHelpMenuEntries() As Hashtable Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIDataServer.GetHelpMenuEntries
		Return m_DataServer.GetHelpMenuEntries()
	End Function

	Public ReadOnly Property ApplicationData As MIDETRA.DTM.GUI.Interface.Remoting.IGUIApplicationArea Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIDataServer.ApplicationData
		Get
			Return m_DataServer.ApplicationData
		End Get
	End Property

	Public ReadOnly Property IdentificationData As MIDETRA.DTM.GUI.Interface.Remoting.IGUIIdentificationData Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIDataServer.IdentificationData
		Get
			Return m_DataServer.IdentificationData
		End Get
	End Property

	Public Function IsDeviceDataSource() As Boolean Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIDataServer.IsDeviceDataSource
		Return m_DataServer.IsDeviceDataSource()
	End Function

	Public ReadOnly Property DataState As MIDETRA.DTM.GUI.Interface.Remoting.IGUIDataState Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIDataServer.DataState
		Get
			Return m_DataServer.DataState
		End Get
	End Property

	Public ReadOnly Property DeviceState As Integer Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIDataServer.DeviceState
		Get
			' Forwarded as a plain Integer; CDtmGui converts it to DeviceDiagnosisStates with
			' CType.
			Return m_DataServer.DeviceState
		End Get
	End Property

	Public Function GetFunctionCall(ByVal astrFunctionCall As String) As MIDETRA.DTM.GUI.Interface.Remoting.IGUIFunctionCall Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIDataServer.GetFunctionCall
		Return m_DataServer.GetFunctionCall(astrFunctionCall)
	End Function

	Public ReadOnly Property Communicator As MIDETRA.DTM.GUI.Interface.Remoting.IGUICommunicator Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIDataServer.Communicator
		Get
			Return m_DataServer.Communicator
		End Get
	End Property

	Public Function SetDataSetModified(ByVal astrFuncId As String) As Boolean Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIDataServer.SetDataSetModified
		Return m_DataServer.SetDataSetModified(astrFuncId)
	End Function

	Public Function OnTerminateGUI(ByVal abIsDeviceDataSource As Boolean, ByVal astrInvokeId As String) As Boolean Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIDataServer.OnTerminateGUI
		' In CDtmGui.TerminateGUI the first argument comes from IsDeviceDataSource on the same
		' server, so closing a GUI forwards two calls in a row.
		Return m_DataServer.OnTerminateGUI(abIsDeviceDataSource, astrInvokeId)
	End Function

	Public Function DoSaveRequest() As Boolean Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIDataServer.DoSaveRequest
		Return m_DataServer.DoSaveRequest()
	End Function

	Public Function CloseActiveXControlRequest(ByVal astrInvokeId As String) As Boolean Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIDataServer.CloseActiveXControlRequest
		' The stub's Boolean is passed back as it is; when it is False, CDtmGui.RequestClose
		' resets CloseRequestedByActionArea.
		Return m_DataServer.CloseActiveXControlRequest(astrInvokeId)
	End Function

#End Region

End Class
End Namespace
