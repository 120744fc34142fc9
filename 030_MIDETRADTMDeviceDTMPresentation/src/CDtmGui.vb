Imports System.Windows.Forms
Imports MIDETRA.DTM.GUI.Interface
Imports MIDETRA.DTM.GUI.Interface.Remoting

''' <summary>
''' The GUI manager of one open DTM GUI. It builds the GUI control's areas from the data server,
''' observes the data server and hands each of its events to the control (on the control's
''' thread), keeps the control's states in line with the data server, carries out the action
''' area's buttons and releases the GUI at the data server again.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CDtmGui
	Inherits MarshalByRefObject
	Implements IGUIObserver

#Region "private attributes"

	Private m_DataServer As IGUIDataServer
	Private m_Tracer As MIDETRA.DTM.Global.Tracing.CMethodTracer
	Private m_Control As CDtmActiveXInterface

	''' <summary>
	''' True while this GUI is registered as observer at the data server.
	''' </summary>
	Private m_bRegistered As Boolean = False

	Private Delegate Function GUIEventDelegate(ByVal aEvent As IGUIObserver.GuiManEventType, ByVal aEventParameter As Object) As Boolean

#End Region

#Region "constructor"

	Public Sub New(ByVal aDataServer As IGUIDataServer, ByVal aTracer As MIDETRA.DTM.Global.Tracing.CMethodTracer, ByVal aControl As CDtmActiveXInterface)
		m_DataServer = aDataServer
		m_Tracer = aTracer
		m_Control = aControl
	End Sub

#End Region

	Private ReadOnly Property GuiControl() As IGUIControl
		Get
			Return m_Control
		End Get
	End Property

#Region "life cycle"

	''' <summary>
	''' Fills the control's areas from the data server, then registers for the data server's
	''' events and sets the control's states. False when the control could not be built.
	''' </summary>
	Public Function InitializeGUI() As Boolean
		If Not GuiControl.InitGUIControl(m_DataServer) Then Return False
		m_bRegistered = m_DataServer.RegisterGuiObserver(IGUIObserver.eControlingContext.ccComplete, Me)
		UpdateGUIStates()
		Return True
	End Function

	''' <summary>
	''' Asks the control to close; the control terminates the GUI (TerminateGUI) when it may.
	''' </summary>
	Public Function ExitGUI() As Boolean
		Return GuiControl.ExitGUIControl()
	End Function

	''' <summary>
	''' Deregisters from the data server and tells it that the GUI of aInvokeId is gone. A second
	''' call does nothing.
	''' </summary>
	Public Sub TerminateGUI(ByVal aInvokeId As String)
		Dim lDataServer As IGUIDataServer = m_DataServer
		If lDataServer Is Nothing Then Return
		m_DataServer = Nothing

		If m_bRegistered Then
			m_bRegistered = False
			lDataServer.DeregisterGuiObserver(IGUIObserver.eControlingContext.ccComplete, Me)
		End If
		lDataServer.OnTerminateGUI(lDataServer.IsDeviceDataSource(), aInvokeId)
		m_Control = Nothing
	End Sub

#End Region

#Region "states"

	''' <summary>
	''' Sets the connection, communication (whether the frame gave a channel), data source, data
	''' set, device diagnosis and user states of the control from the data server.
	''' </summary>
	Public Sub UpdateGUIStates()
		If m_DataServer Is Nothing OrElse m_Control Is Nothing Then Return

		Dim lCommunicator As IGUICommunicator = m_DataServer.Communicator
		If Not lCommunicator Is Nothing Then
			GuiControl.SetGUICommunication(lCommunicator.IsFdtCommunication)
			GuiControl.SetGUIConnenctionState(lCommunicator.CommState)
			GuiControl.SetGUICommunicationInProgressState(lCommunicator.CommunicationInProgressState)
		End If

		Dim lDataState As IGUIDataState = m_DataServer.DataState
		If Not lDataState Is Nothing Then
			GuiControl.SetGUIDataSourceState(lDataState.DataSourceState)
			GuiControl.SetGUIInstanceDataSetState(lDataState.InstanceDataSetState)
		End If

		GuiControl.SetGUIDeviceDiagnosisState(CType(m_DataServer.DeviceState, DeviceDiagnosisStates))

		Dim lMirror As IGUIMirror = m_DataServer.Mirror
		If Not lMirror Is Nothing Then
			GuiControl.SetGUIUserLevel(lMirror.UserRole, lMirror.UserLevel)
		End If
	End Sub

#End Region

#Region "action area"

	''' <summary>
	''' Apply keeps the GUI's edits in the data set, Cancel gives them up, Ok applies and closes,
	''' Close closes (asking first about edits not yet applied).
	''' </summary>
	Public Sub ActionUpdateGUI(ByVal aActionAreaButton As ActionAreaButton)
		If m_DataServer Is Nothing Then Return
		Select Case aActionAreaButton
			Case ActionAreaButton.Apply
				ApplyToDataSource()
			Case ActionAreaButton.Ok
				ApplyToDataSource()
				RequestClose()
			Case ActionAreaButton.Cancel
				m_DataServer.Mirror.RestoreRecorded(GuiControl.InvokeId)
				GuiControl.UpdateGUIControl(True)
				RequestClose()
			Case ActionAreaButton.Close
				If ApplyToDataSourceRequest(0) Then RequestClose()
		End Select
	End Sub

	''' <summary>
	''' When the function's data set holds edits, asks whether to apply them: Yes applies, No gives
	''' them up, Cancel (False) keeps the GUI open. aDefaultButton is the index of the answer
	''' offered first (0 Yes, 1 No, 2 Cancel). True when there is nothing to ask.
	''' </summary>
	Public Function ApplyToDataSourceRequest(ByVal aDefaultButton As Integer) As Boolean
		If m_DataServer Is Nothing OrElse m_Control Is Nothing Then Return True

		Dim lState As ParameterState = GuiControl.GetGUIDataSetState
		If (lState And ParameterState.Changed) = 0 Then Return True

		Dim lMirror As IGUIMirror = m_DataServer.Mirror
		Dim lResult As DialogResult = lMirror.Environment.DisplayMessage(m_DataServer.GetLanguageText("GuiMsgApplyChangesAtClose"), Nothing, MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question, CType(aDefaultButton * &H100, MessageBoxDefaultButton), Nothing, Nothing)
		Select Case lResult
			Case DialogResult.Yes
				ApplyToDataSource()
				Return True
			Case DialogResult.No
				lMirror.RestoreRecorded(GuiControl.InvokeId)
				Return True
		End Select
		Return False
	End Function

	''' <summary>
	''' The external controls hand over their data, the GUI's edits are kept (no longer restorable)
	''' and the data set is marked modified.
	''' </summary>
	Private Sub ApplyToDataSource()
		GuiControl.DoApplyToDataSource()
		m_DataServer.Mirror.StopRecording(GuiControl.InvokeId)
		m_DataServer.SetDataSetModified(GuiControl.FunctionId)
	End Sub

	''' <summary>
	''' Asks the frame to close this GUI; PrepareToRelease then does not ask again.
	''' </summary>
	Private Sub RequestClose()
		Dim lControl As IGUIControl = m_Control
		lControl.CloseRequestedByActionArea = True
		If Not m_DataServer.CloseActiveXControlRequest(lControl.InvokeId) Then
			lControl.CloseRequestedByActionArea = False
		End If
	End Sub

#End Region

#Region "assembly resolution"

	''' <summary>
	''' Resolves an assembly of the GUI by its full or its simple name among those loaded, then
	''' beside this assembly and in the DTM's application path.
	''' </summary>
	Public Function AssemblyResolve(ByVal aName As String) As System.Reflection.Assembly
		Dim lName As New System.Reflection.AssemblyName(aName)
		For Each lAssembly As System.Reflection.Assembly In AppDomain.CurrentDomain.GetAssemblies()
			If lAssembly.FullName = aName OrElse lAssembly.GetName().Name = lName.Name Then Return lAssembly
		Next

		Dim lFolders As New ArrayList
		lFolders.Add(IO.Path.GetDirectoryName(GetType(CDtmGui).Assembly.Location))
		If Not m_DataServer Is Nothing AndAlso Not m_DataServer.Mirror Is Nothing AndAlso Not m_DataServer.Mirror.Environment Is Nothing Then
			lFolders.Add(m_DataServer.Mirror.Environment.ApplicationPath)
		End If
		For Each lFolder As String In lFolders
			If String.IsNullOrEmpty(lFolder) Then Continue For
			Dim lFile As String = IO.Path.Combine(lFolder, lName.Name & ".dll")
			If IO.File.Exists(lFile) Then Return System.Reflection.Assembly.LoadFrom(lFile)
		Next
		Return Nothing
	End Function

#End Region

#Region "IGUIObserver"

	''' <summary>
	''' Runs on the control's thread. Events from other threads are posted there, not waited for:
	''' the control's thread may itself wait for the data server (a read or write of a group),
	''' whose communication raises them; such an event reports True.
	''' </summary>
	Public Function GUIEvent(ByVal aEvent As IGUIObserver.GuiManEventType, Optional ByVal aEventParameter As Object = Nothing) As Boolean Implements IGUIObserver.GUIEvent
		Dim lControl As CDtmActiveXInterface = m_Control
		If lControl Is Nothing Then Return False
		Dim lSync As System.ComponentModel.ISynchronizeInvoke = lControl.SynchronizeInvoke
		If Not lSync Is Nothing AndAlso lSync.InvokeRequired Then
			lSync.BeginInvoke(New GUIEventDelegate(AddressOf DoGUIEvent), New Object() {aEvent, aEventParameter})
			Return True
		End If
		Return DoGUIEvent(aEvent, aEventParameter)
	End Function

	Private Function DoGUIEvent(ByVal aEvent As IGUIObserver.GuiManEventType, ByVal aEventParameter As Object) As Boolean
		If m_Control Is Nothing OrElse m_DataServer Is Nothing Then Return False
		Try
			Select Case aEvent
				Case IGUIObserver.GuiManEventType.GuiEnable
					Return GuiControl.GuiEnable()
				Case IGUIObserver.GuiManEventType.GuiDisable
					Return GuiControl.GuiDisable()
				Case IGUIObserver.GuiManEventType.GuiLock
					Return GuiControl.GuiLock()
				Case IGUIObserver.GuiManEventType.GuiUnlock, IGUIObserver.GuiManEventType.GuiUnlockUserDialog, IGUIObserver.GuiManEventType.GuiUnlockUserDialogRespLock
					Return GuiControl.GuiUnLock()
				Case IGUIObserver.GuiManEventType.GuiInit, IGUIObserver.GuiManEventType.GuiUpdateAll, IGUIObserver.GuiManEventType.DataModelCreated, _
					 IGUIObserver.GuiManEventType.FdtUploadEnded, IGUIObserver.GuiManEventType.FdtDownloadEnded, IGUIObserver.GuiManEventType.GuiAppropriateGuiLabelChanged
					GuiControl.UpdateGUIControl(True)
				Case IGUIObserver.GuiManEventType.DataModelUpdate
					GuiControl.UpdateGUIControl(False)
				Case IGUIObserver.GuiManEventType.GuiUpdateStates
					UpdateGUIStates()
				Case IGUIObserver.GuiManEventType.GuiValidateData
					GuiControl.ValidateGUIControl()
				Case IGUIObserver.GuiManEventType.GuiCloseAll
					RequestClose()
				Case IGUIObserver.GuiManEventType.GuiExit
					Return ExitGUI()
				Case IGUIObserver.GuiManEventType.GuiCyclicRefresh
					Dim lArgs() As Object = CType(aEventParameter, Object())
					GuiControl.GuiCyclicRefresh(CBool(lArgs(0)), CStr(lArgs(1)))
				Case IGUIObserver.GuiManEventType.DoWriteParameter
					Return GuiControl.SetGUIDoWriteParameter()
				Case IGUIObserver.GuiManEventType.DoneReadNodeParameter
					Return GuiControl.SetGUIDoneReadNodeParameter(CStr(aEventParameter))
				Case IGUIObserver.GuiManEventType.DoneWriteNodeParameter
					Return GuiControl.SetGUIDoneWriteNodeParameter(CStr(aEventParameter))
				Case IGUIObserver.GuiManEventType.DoneWriteParameter
					Return GuiControl.SetGUIDoneWriteParameter(CStr(aEventParameter))
				Case IGUIObserver.GuiManEventType.SetCommunicationInProgressState
					' The data server passes whether a communication is counted as running.
					If CBool(aEventParameter) Then
						Return GuiControl.SetGUICommunicationInProgressState(CommunicationInProgressStates.CommunicationInProgress)
					End If
					Return GuiControl.SetGUICommunicationInProgressState(CommunicationInProgressStates.None)
				Case IGUIObserver.GuiManEventType.SetCommunication
					Return GuiControl.SetGUICommunication(CBool(aEventParameter))
				Case IGUIObserver.GuiManEventType.SetConnectionState
					Return GuiControl.SetGUIConnenctionState(m_DataServer.Communicator.CommState)
				Case IGUIObserver.GuiManEventType.SetDataSourceState
					Return GuiControl.SetGUIDataSourceState(m_DataServer.DataState.DataSourceState)
				Case IGUIObserver.GuiManEventType.SetInstanceDataSet
					Return GuiControl.SetGUIInstanceDataSetState(m_DataServer.DataState.InstanceDataSetState)
				Case IGUIObserver.GuiManEventType.SetDeviceDiagnosisState
					Return GuiControl.SetGUIDeviceDiagnosisState(CType(m_DataServer.DeviceState, DeviceDiagnosisStates))
				Case IGUIObserver.GuiManEventType.SetUserLevel
					Return GuiControl.SetGUIUserLevel(m_DataServer.Mirror.UserRole, m_DataServer.Mirror.UserLevel)
				Case IGUIObserver.GuiManEventType.SetProcessProgress
					' {invoke id, percent (-1 when finished), cyclic}
					Dim lArgs() As Object = CType(aEventParameter, Object())
					Return GuiControl.SetGUIProcessProgress(CStr(lArgs(0)), CShort(lArgs(1)), CBool(lArgs(2)))
				Case IGUIObserver.GuiManEventType.SetLanguage
					Return GuiControl.SetGUILanguage(CInt(aEventParameter))
				Case IGUIObserver.GuiManEventType.ActionUpdateGUI
					ActionUpdateGUI(CType(aEventParameter, ActionAreaButton))
			End Select
		Catch ex As Exception
			GuiControl.TraceException(ex, System.Reflection.MethodBase.GetCurrentMethod())
			Return False
		End Try
		Return True
	End Function

	Public ReadOnly Property InvokeId() As String Implements IGUIObserver.InvokeId
		Get
			If m_Control Is Nothing Then Return String.Empty
			Return GuiControl.InvokeId
		End Get
	End Property

	Public Function Release() As Integer Implements IGUIObserver.Release
		Return 0
	End Function

#End Region

End Class
