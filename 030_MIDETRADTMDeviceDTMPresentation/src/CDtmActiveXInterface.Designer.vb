Partial Class CDtmActiveXInterface

	Private components As System.ComponentModel.IContainer

	Protected Overrides Sub Dispose(ByVal disposing As Boolean)

		If disposing Then
			If Not components Is Nothing Then
				components.Dispose()
			End If

			If Not m_ctrlPrepareToReleaseTimer Is Nothing Then
				RemoveHandler m_ctrlPrepareToReleaseTimer.Tick, AddressOf PrepareToReleaseTimerEvent
				m_ctrlPrepareToReleaseTimer.Dispose()
				m_ctrlPrepareToReleaseTimer = Nothing
			End If

			If Not (m_DtmGui Is Nothing) Then
				TraceMessage("CDtmActiveXInterface.Dispose; Terminate has not yet been called (e.g. because control was killed or destroyed without PrepareToRelease)", System.Reflection.MethodBase.GetCurrentMethod(), MIDETRA.DTM.Global.Tracing.ITracer.RTSeverity.rtInfo)
			End If
			TerminateGuiSynchron()
		End If

		MyBase.Dispose(disposing)

	End Sub

	<System.Diagnostics.DebuggerStepThrough()> _
	Private Sub InitializeComponent()

		Me.Name = "CDtmActiveXInterface"
		Me.Size = New System.Drawing.Size(776, 520)

	End Sub

End Class
