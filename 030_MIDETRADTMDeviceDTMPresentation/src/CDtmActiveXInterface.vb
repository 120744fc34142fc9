''' <summary>
''' FDT Main Interface for DTM GUI as ActiveX Control
''' </summary>
''' <remarks></remarks>
<System.Runtime.InteropServices.ComVisible(True)> _
Public Class CDtmActiveXInterface
	Inherits MIDETRA.DTM.GUI.Controls.CGUIControl
	Implements Jigfdt.Fdt100.IDtmActiveXControl

#Region "private attributes"

	''' <summary>
	''' GUI logic object for this control. It is created only in InitDtmGUIControl after the
	''' function call has been validated. TerminateGuiSynchron clears it before calling
	''' TerminateGUI, so code that delegates to it needs Init to have succeeded and termination not
	''' to have run yet.
	''' </summary>
	Private m_DtmGui As CDtmGui = Nothing

	''' <summary>
	''' Set by InitDtmGUIControl. While it is still Nothing, PrepareToRelease sees no active GUI,
	''' because VB compares Nothing equal to an empty string.
	''' </summary>
	Private m_InvokeId As String
	Private m_FunctionCall As String
	''' <summary>
	''' Filled from the DTM's function-call object in InitDtmGUIControl and exposed through the
	''' FunctionId and IsOnline overrides.
	''' </summary>
	Private m_FunctionId As String
	Private m_bOnline As Boolean
	''' <summary>
	''' Starts without a trace service. TracerInit later copies in the DTM's service; until then
	''' every Tracer* helper writes to System.Diagnostics.Trace instead.
	''' </summary>
	Private m_Tracer As MIDETRA.DTM.Global.Tracing.CMethodTracer

	Private m_CloseRequestedByActionArea As Boolean

	''' <summary>
	''' Guards the AssemblyResolve handler so it is added at most once and removed only if it was
	''' added.
	''' </summary>
	Private m_bResolverAdded As Boolean = False

	Private m_ctrlPrepareToReleaseTimer As System.Windows.Forms.Timer = Nothing

	''' <summary>
	''' Hidden control returned by SynchronizeInvoke, so the container can marshal calls onto the
	''' thread that created it.
	''' </summary>
	Private m_SyncInvoke As Control = Nothing

	''' <summary>
	''' Set only when ConnectDataServer reaches a DTM through a remote stub. TerminateGuiSynchron
	''' disconnects it.
	''' </summary>
	Protected m_RemoteService As MIDETRA.DTM.Remoting.CRemoteService = Nothing

#End Region

#Region "constructor-/destructor"

	Public Sub New()

		' Dieser Aufruf ist für den Designer erforderlich.
		InitializeComponent()

		' Fügen Sie alle Initialisierungen nach dem Aufruf von InitializeComponent() hinzu.
		PostInitializeComponent()

	End Sub

	''' <summary>
	''' Runs once from the constructor. CreateControl forces the hidden control's window handle to
	''' exist now, so later Invoke calls target the constructing thread.
	''' </summary>
	Private Sub PostInitializeComponent()
		If Not m_bResolverAdded Then
			AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf AssemblyResolve
			m_bResolverAdded = True
		End If

		m_Tracer = New MIDETRA.DTM.Global.Tracing.CMethodTracer(Nothing)

		m_SyncInvoke = New Control
		m_SyncInvoke.CreateControl()
		m_SyncInvoke.Visible = False
		m_SyncInvoke.Enabled = False

	End Sub


	''' <summary>
	''' Each resource is copied to a local and its field cleared before it is released. A second or
	''' re-entrant call therefore finds Nothing and releases nothing twice. The resolver is removed
	''' last, so AssemblyResolve keeps working during teardown and falls back to scanning loaded
	''' assemblies once m_DtmGui is cleared.
	''' </summary>
	Private Sub TerminateGuiSynchron()

		' For API to be thread safe, TerminateGuiSynchron can be called only during
		' 1. ActiveX control disposal, or
		' 2. PrepareToRelase

		If Not (m_DtmGui Is Nothing) Then

			Dim lDtmGui As CDtmGui
			lDtmGui = m_DtmGui
			m_DtmGui = Nothing

			lDtmGui.TerminateGUI(InvokeId)
			m_InvokeId = ""
		End If

		If Not m_SyncInvoke Is Nothing Then

			Dim lControl As Control
			lControl = m_SyncInvoke
			m_SyncInvoke = Nothing

			lControl.Dispose()

		End If

		If Not m_RemoteService Is Nothing Then

			Dim lRemoteService As MIDETRA.DTM.Remoting.CRemoteService

			lRemoteService = m_RemoteService
			m_RemoteService = Nothing

			lRemoteService.DisConnect()

		End If
		If m_bResolverAdded Then
			m_bResolverAdded = False
			RemoveHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf AssemblyResolve
		End If
	End Sub

	''' <summary>
	''' With a GUI present, resolution is delegated to it. Otherwise only a loaded assembly whose
	''' FullName equals the requested name exactly is returned, so a request by short name alone
	''' finds nothing and gets Nothing.
	''' </summary>
	Private Function AssemblyResolve(sender As Object, args As ResolveEventArgs) As System.Reflection.Assembly
		If Not (m_DtmGui Is Nothing) Then
			Return m_DtmGui.AssemblyResolve(args.Name)
		Else
			Dim lAssemblies As Reflection.Assembly() = AppDomain.CurrentDomain.GetAssemblies()
			For Each lAssembly As Reflection.Assembly In lAssemblies
				If args.Name = lAssembly.FullName Then
					Return lAssembly
				End If
			Next
		End If
		Return Nothing
	End Function

#End Region

#Region "helping functions for tracing"
	''' <summary>
	''' Builds "TypeName.MethodName", for example "CDtmActiveXInterface.Init", or
	''' "&lt;unknown&gt;.Init" when the method has no declaring type.
	''' </summary>
	Private Function GetProgId(ByVal aMethod As System.Reflection.MethodBase) As String
		Dim lProgId As String
		If Not (aMethod.DeclaringType Is Nothing) Then
			lProgId = aMethod.DeclaringType.Name
		Else
			lProgId = "<unknown>"
		End If
		lProgId &= "." & aMethod.Name
		Return lProgId
	End Function

	Private Function GetAssemblyTitle(ByVal aMethod As System.Reflection.MethodBase) As String
		If Not (aMethod.DeclaringType Is Nothing) Then
			Return MIDETRA.DTM.Global.Tracing.CMethodTracer.GetAssemblyTitle(aMethod.DeclaringType.Assembly)
		Else
			Return "<unknown>"
		End If
	End Function

	Private Sub TracerInit(ByVal aTracer As MIDETRA.DTM.Global.Tracing.CMethodTracer)
		m_Tracer.TraceService = aTracer.TraceService
	End Sub

	''' <summary>
	''' All Tracer* helpers share one rule: use m_Tracer when it has a trace service, otherwise
	''' write one plain line prefixed with the assembly title and the type and method name.
	''' </summary>
	Protected Sub TracerEnterMethod(ByVal aMethod As System.Reflection.MethodBase, ByVal ParamArray aParameters() As Object)
		If Not (m_Tracer.TraceService Is Nothing) Then
			m_Tracer.EnterMethod(aMethod, aParameters)
		Else
			System.Diagnostics.Trace.WriteLine(GetAssemblyTitle(aMethod) & ": " & GetProgId(aMethod) & "  enters method ")
		End If
	End Sub

	Protected Sub TracerLeaveMethod(ByVal aFunctionResult As System.Object, ByVal aMethod As System.Reflection.MethodBase)
		If Not (m_Tracer.TraceService Is Nothing) Then
			m_Tracer.LeaveMethod(aFunctionResult)
		Else
			System.Diagnostics.Trace.WriteLine(GetAssemblyTitle(aMethod) & ": " & GetProgId(aMethod) & "  leaves method ")
		End If
	End Sub

	Protected Sub TracerReportException(ByVal aEx As System.Exception, ByVal aMethod As System.Reflection.MethodBase)
		If Not (m_Tracer.TraceService Is Nothing) Then
			m_Tracer.ReportException(aEx, aMethod)
		Else
			System.Diagnostics.Trace.WriteLine(GetAssemblyTitle(aMethod) & ": " & GetProgId(aMethod) & " ERROR Exception: " & aEx.Message)
		End If
	End Sub

	Protected Sub TracerReportMessage(ByVal aMessage As String, _
									  ByVal aMethod As System.Reflection.MethodBase, _
									  Optional ByVal aSeverity As MIDETRA.DTM.Global.Tracing.ITracer.RTSeverity = MIDETRA.DTM.Global.Tracing.ITracer.RTSeverity.rtInfo)
		If Not (m_Tracer.TraceService Is Nothing) Then
			m_Tracer.ReportMessage(aMethod, aMessage, "", aSeverity)
		Else
			System.Diagnostics.Trace.WriteLine(GetAssemblyTitle(aMethod) & ": " & GetProgId(aMethod) & " " & aMessage)
		End If
	End Sub

#End Region

	''' <summary>
	''' Overridable factory for the remote service that ConnectDataServer uses.
	''' </summary>
	Protected Overridable Function CreateRemoteService() As MIDETRA.DTM.Remoting.CRemoteService
		Return New MIDETRA.DTM.Remoting.CRemoteService
	End Function

	''' <summary>
	''' Returns rsConnected when the root is a transparent proxy (remote DTM) and rsInProcess when it is
	''' in-process. An exception is traced and leaves retVal at the enum's default value, rsError.
	''' </summary>
	Protected Overridable Function StartRemoteService(ByVal remoteService As MIDETRA.DTM.Remoting.CRemoteService, ByVal remoteRoot As MIDETRA.DTM.DeviceDTM.Business.Remoting.CDtmRemotingRoot) As MIDETRA.DTM.Remoting.CRemoteService.rsState
		Dim retVal As MIDETRA.DTM.Remoting.CRemoteService.rsState = Nothing

		Try
			MIDETRA.DTM.Remoting.CRemoteService.startCientRemoting(remoteRoot)

			' A transparent proxy means the remoting root lives outside this app domain, so it
			' must be reached through remoting.
			If System.Runtime.Remoting.RemotingServices.IsTransparentProxy(remoteRoot) Then
				retVal = MIDETRA.DTM.Remoting.CRemoteService.rsState.rsConnected
			Else
				retVal = MIDETRA.DTM.Remoting.CRemoteService.rsState.rsInProcess
			End If
		Catch ex As System.Exception
			TracerReportException(ex, Reflection.MethodBase.GetCurrentMethod)
		End Try

		Return retVal
	End Function

	''' <summary>
	''' Three outcomes. When remote, the root's stub is wrapped in a CRemoteDataServer keyed by the
	''' channel id. When in-process, the root's original data server is used directly. Any other
	''' state, or a failed stub or wrap, returns Nothing. A non-Nothing server then starts a
	''' sub-server for the requested function.
	''' </summary>
	Protected Overridable Function ConnectDataServer(aChannelId As String, astrFunction As String, remoteRoot As MIDETRA.DTM.DeviceDTM.Business.Remoting.CDtmRemotingRoot) As MIDETRA.DTM.GUI.Interface.Remoting.IGUIDataServer

		Dim rsState As MIDETRA.DTM.Remoting.CRemoteService.rsState = Nothing

		Dim remoteService = CreateRemoteService()
		rsState = StartRemoteService(remoteService, remoteRoot)

		Dim dataServer As MIDETRA.DTM.GUI.Interface.Remoting.IGUIDataServer = Nothing

		If (rsState = MIDETRA.DTM.Remoting.CRemoteService.rsState.rsConnected) Then

			Dim remoteStub = remoteService.ConnectRootStub(remoteRoot)

			If remoteStub Is Nothing Then Return Nothing

			Dim remoteDataServer = New Remoting.CRemoteDataServer(aChannelId)

			If Not remoteDataServer.CreateFromStub(remoteStub) Then Return Nothing

			' Kept only after the stub and the wrapper both succeeded, so TerminateGuiSynchron
			' disconnects only a service that is actually in use.
			m_RemoteService = remoteService

			dataServer = remoteDataServer

		ElseIf (rsState = MIDETRA.DTM.Remoting.CRemoteService.rsState.rsInProcess) Then

			dataServer = remoteRoot.OriginalDataServer

		End If

		If dataServer Is Nothing Then Return Nothing

		Return dataServer.StartSubServer(astrFunction)

	End Function

	''' <summary>
	''' Returns Nothing once TerminateGuiSynchron has disposed the hidden control.
	''' </summary>
	Public Overridable ReadOnly Property SynchronizeInvoke As System.ComponentModel.ISynchronizeInvoke Implements Jigfdt.Fdt100.IDtmActiveXControl.SynchronizeInvoke
		Get
			Return m_SyncInvoke
		End Get
	End Property

	''' <summary>
	''' The tracer is taken first so that even the entry trace goes to the DTM's trace service. An
	''' empty or Nothing invokeId, a missing data server, or a function call the mirror rejects
	''' returns False before any state is stored.
	''' </summary>
	Public Overridable Function InitDtmGUIControl(ByVal invokeId As String, ByVal functionCall As String, ByVal aDataServer As MIDETRA.DTM.GUI.Interface.Remoting.IGUIDataServer, ByVal aTracer As MIDETRA.DTM.Global.Tracing.CMethodTracer) As Boolean
		TracerInit(aTracer)
		TracerEnterMethod(Reflection.MethodBase.GetCurrentMethod, invokeId, functionCall, aDataServer)

		If invokeId = String.Empty OrElse aDataServer Is Nothing Then
			Return False
		End If

		If Not aDataServer.Mirror.IsValidActiveXFunctionCall(functionCall) Then
			TracerReportMessage("Argument 'functionCall' passed in IDtmActiveXControl.Init is not valid!", System.Reflection.MethodBase.GetCurrentMethod(), MIDETRA.DTM.Global.Tracing.ITracer.RTSeverity.rtInfo)
			Return False
		End If

		m_InvokeId = invokeId
		m_FunctionCall = functionCall

		'Inform DTM of the new function
		Dim lGuiFunctionCallObject As MIDETRA.DTM.GUI.Interface.Remoting.IGUIFunctionCall
		' The function-call object supplies the id and online flag that the FunctionId and
		' IsOnline properties report afterwards.
		lGuiFunctionCallObject = aDataServer.GetFunctionCall(m_FunctionCall)
		m_FunctionId = lGuiFunctionCallObject.FunctionId.ToString
		m_bOnline = lGuiFunctionCallObject.IsOnline

		m_DtmGui = New CDtmGui(aDataServer, aTracer, Me)

		' InitializationCompleted is signalled only after the GUI has initialized successfully.
		If Not m_DtmGui.InitializeGUI() Then Return False

		InitializationCompleted()
		Return True

	End Function

	Public Overridable Function ExitDtmGUIControl() As Boolean
		Return m_DtmGui.ExitGUI()
	End Function

	Public Overridable Function SetLanguage(ByVal LanguageId As Integer) As Boolean Implements Jigfdt.Fdt100.IDtmActiveXControl.SetLanguage
		Return MyBase.SetGUILanguage(LanguageId)
	End Function

	Public Overridable Shadows Sub ValidateDtmGUIControl()
		MyBase.ValidateGUIControl()
	End Sub

	''' <summary>
	''' Routes base-class tracing through the same service-or-Trace fallback used here.
	''' </summary>
	Public Overrides Sub TraceMessage(ByVal aMessage As String, _
									  ByVal aMethod As System.Reflection.MethodBase, _
									  Optional ByVal aSeverity As MIDETRA.DTM.Global.Tracing.ITracer.RTSeverity = MIDETRA.DTM.Global.Tracing.ITracer.RTSeverity.rtInfo)
		TracerReportMessage(aMessage, aMethod, aSeverity)
	End Sub

	Public Overrides Sub TraceException(ByVal aEx As System.Exception, ByVal aMethod As System.Reflection.MethodBase)
		TracerReportException(aEx, aMethod)
	End Sub

#Region "overrides of CDtmToolsetInterface"

	Protected Overrides Sub UpdateGUIStates()

		m_DtmGui.UpdateGUIStates()

	End Sub

	''' <summary>
	''' Termination runs at once while no release timer exists. Otherwise starting the timer leaves
	''' TerminateGuiSynchron to PrepareToReleaseTimerEvent.
	''' </summary>
	Protected Overrides Sub TerminateGUI()
		' For API to be thread safe, TerminateGuiSynchron should be called here only if no asynchronous access is ongoing.
		If (m_ctrlPrepareToReleaseTimer Is Nothing) Then
			TraceMessage("CDtmActiveXInterface.TerminateGUI; synchronous termination", System.Reflection.MethodBase.GetCurrentMethod, MIDETRA.DTM.Global.Tracing.ITracer.RTSeverity.rtInfo)
			TerminateGuiSynchron()
		Else
			TraceMessage("CDtmActiveXInterface.TerminateGUI; asynchronous termination using timer", System.Reflection.MethodBase.GetCurrentMethod, MIDETRA.DTM.Global.Tracing.ITracer.RTSeverity.rtInfo)
			m_ctrlPrepareToReleaseTimer.Start()
		End If

	End Sub

#End Region

	Protected Overrides Sub ActionUpdateGUI(ByVal aActionAreaButton As MIDETRA.DTM.GUI.Interface.ActionAreaButton)
		m_DtmGui.ActionUpdateGUI(aActionAreaButton)
	End Sub

	''' <summary>
	''' Uses the current InvokeId as GUI id. The result is Nothing when the interface is not a DTM
	''' external control or creation fails.
	''' </summary>
	Protected Overrides Function CreateExternalControl(ByVal aIExternalControl As MIDETRA.DTM.GUI.Interface.Remoting.IGUIExternalControl) As MIDETRA.DTM.GUI.Interface.IGUIDataControl
		Return CDtmExternalControl.CreateFromInterface(aIExternalControl, InvokeId)
	End Function

#Region "Public functions from Fdt100.idl"

	''' <summary>
	''' Any exception, such as a DTM that does not provide a remoting root, is traced and makes the
	''' result False. A Nothing data server from ConnectDataServer also ends in False through
	''' InitDtmGUIControl's checks.
	''' </summary>
	Public Overridable Function Init(ByVal invokeId As String, ByVal functionCall As String, ByVal dtm As Jigfdt.Fdt100.IDtm) As Boolean Implements Jigfdt.Fdt100.IDtmActiveXControl.Init
		Dim bRet As Boolean
		Try
			bRet = False
			Dim lRTRemotingProvider As MIDETRA.DTM.FDT.Runtime.IRTRemotingProvider = dtm
			Dim l_RemotingRoot As MIDETRA.DTM.DeviceDTM.Business.Remoting.CDtmRemotingRoot = lRTRemotingProvider.GetRemotingRoot
			If l_RemotingRoot Is Nothing Then
				Throw New ArgumentException("Passed DTM doesn't provide remoting.")
			End If

			Dim lDataServer As MIDETRA.DTM.GUI.Interface.Remoting.IGUIDataServer

			lDataServer = ConnectDataServer(invokeId, functionCall, l_RemotingRoot)

			bRet = InitDtmGUIControl(invokeId, functionCall, lDataServer, l_RemotingRoot.Tracer)

		Catch ex As System.Exception
			TracerReportException(ex, Reflection.MethodBase.GetCurrentMethod)
		Finally
			TracerLeaveMethod(bRet, System.Reflection.MethodBase.GetCurrentMethod)
		End Try
		Return bRet
	End Function

	''' <summary>
	''' The timer is stopped first so that it fires only once before termination.
	''' </summary>
	Private Sub PrepareToReleaseTimerEvent(myObject As System.Object, myEventArgs As System.EventArgs)
		If Not (m_ctrlPrepareToReleaseTimer Is Nothing) Then
			m_ctrlPrepareToReleaseTimer.Stop()
		End If
		TraceMessage("CDtmActiveXInterface.PrepareToReleaseTimerEvent; call Terminate ", System.Reflection.MethodBase.GetCurrentMethod, MIDETRA.DTM.Global.Tracing.ITracer.RTSeverity.rtInfo)
		TerminateGuiSynchron()
	End Sub

	''' <summary>
	''' Returns True without doing anything when no GUI was initialized. Unless the close came from
	''' the action area, the GUI first asks about applying unsaved data, and a False answer keeps
	''' the control open and returns False.
	''' </summary>
	Public Overridable Function PrepareToRelease() As Boolean Implements Jigfdt.Fdt100.IDtmActiveXControl.PrepareToRelease
		TracerEnterMethod(Reflection.MethodBase.GetCurrentMethod)
		Dim result As Boolean = True
		Try

			If (m_InvokeId <> String.Empty) Then
				' First call ApplyToDataSourceRequest to ask the user to confirm saving
				' unsaved data (only if exit requested from dialog area).
				If (Not CloseRequestedByActionArea) AndAlso (Not m_DtmGui Is Nothing) AndAlso (Not m_DtmGui.ApplyToDataSourceRequest(0)) Then
					result = False
					Exit Try
				End If

				' Then Terminate GUI
				result = ExitDtmGUIControl()
			End If

		Catch ex As System.Exception
			TracerReportException(ex, Reflection.MethodBase.GetCurrentMethod)
		Finally
			' Reset on every path, so an action-area close request covers only one release.
			CloseRequestedByActionArea = False
			TracerLeaveMethod(result, Reflection.MethodBase.GetCurrentMethod)
		End Try
		Return result
	End Function

#End Region

	''' <summary>
	''' Copied from the function-call object during InitDtmGUIControl.
	''' </summary>
	Protected Overrides ReadOnly Property IsOnline As Boolean
		Get
			Return m_bOnline
		End Get
	End Property

	Protected Overrides ReadOnly Property FunctionCall As String
		Get
			Return m_FunctionCall
		End Get
	End Property

	Protected Overrides ReadOnly Property FunctionId As String
		Get
			Return m_FunctionId
		End Get
	End Property

	Protected Overrides ReadOnly Property InvokeId As String
		Get
			Return m_InvokeId
		End Get
	End Property

	' Property to avoid closing control; need to wait for command from container (CPrepareToRelease)
	Protected Overrides Property CloseRequestedByActionArea As Boolean
		Get
			Return m_CloseRequestedByActionArea
		End Get
		Set(value As Boolean)
			If m_CloseRequestedByActionArea <> value Then
				m_CloseRequestedByActionArea = value
			End If
		End Set
	End Property

	''' <summary>
	''' Only records the disposal in the trace at debug severity. Teardown itself is driven by
	''' TerminateGUI and the release path.
	''' </summary>
	Private Sub CDtmActiveXInterface_Disposed(sender As Object, e As EventArgs) Handles MyBase.Disposed
		TraceMessage("", System.Reflection.MethodBase.GetCurrentMethod, MIDETRA.DTM.Global.Tracing.ITracer.RTSeverity.rtDebug)
	End Sub

End Class
