' Exposes one runtime channel object to FDT callers through the COM channel interface. Each method
' follows the same pattern: it traces entry, returns an empty string or False when no channel is
' held, delegates to the wrapped channel, reports any exception to the tracer instead of
' rethrowing it, and traces the result on exit. Setting parameters also locks the DTM data set and
' records an audit-trail sequence around the call.
Imports System.Runtime.InteropServices
Imports Jigfdt.Fdt100
Imports MIDETRA.DTM.FDT.Channels
Imports MIDETRA.DTM.Global
Imports MIDETRA.DTM.Global.Tracing

''' <exclude />
''' <seealso cref="CRTInterfaceWrapper">CRTInterfaceWrapper</seealso>
<ClassInterface(ClassInterfaceType.None)>
<ComVisible(True)>
Public Class CRTDtmChannelInterface

	Inherits CRTInterfaceWrapper

	Implements IFdtChannel

	''' <summary>Internal channel object.</summary>
	Private m_Channel As IRTChannel

	Protected Overridable Function IFdtChannel_GetChannelParameters(ByVal parameterPath As String, ByVal protocolId As String) As String Implements IFdtChannel.GetChannelParameters

		Tracer.EnterMethod(System.Reflection.MethodBase.GetCurrentMethod(), parameterPath, protocolId)

		Dim sRet As String = String.Empty
		Try
			' With no channel, the caller gets String.Empty. A channel exception is only traced,
			' so COM callers also get String.Empty in that case.
			If m_Channel Is Nothing Then
				Exit Try
			End If

			sRet = m_Channel.Fdt100GetChannelParameters(parameterPath, protocolId)

		Catch exc As Exception
			Tracer.ReportException(exc)
		Finally
			Tracer.LeaveMethod(sRet)
		End Try
		Return sRet

	End Function

	Protected Overridable Function IFdtChannel_GetChannelPath() As String Implements IFdtChannel.GetChannelPath

		Tracer.EnterMethod(System.Reflection.MethodBase.GetCurrentMethod())

		Dim sRet As String = String.Empty
		Try
			If m_Channel Is Nothing Then
				Exit Try
			End If

			sRet = m_Channel.Fdt100GetChannelPath()

		Catch exc As Exception
			Tracer.ReportException(exc)
		Finally
			Tracer.LeaveMethod(sRet)
		End Try
		Return sRet

	End Function

	Protected Overridable Function IFdtChannel_SetChannelParameters(ByVal parameterPath As String, ByVal protocolId As String, _
		ByVal XmlDocument As String) As Boolean Implements IFdtChannel.SetChannelParameters

		Tracer.EnterMethod(System.Reflection.MethodBase.GetCurrentMethod(), parameterPath, protocolId, XmlDocument)

		Dim bRet As Boolean = FALSE
		Try
			If m_Channel Is Nothing Then
				Exit Try
			End If

			' LockData fails in zombie state, when the user level is unknown or lower, or when the
			' container refuses the lock. In each case the method returns False without touching
			' the channel.
			If RTContext.DtmDataState.LockData() = FALSE Then
				RTContext.LogErrorMessage(RTContext.GetRuntimeDictionaryMessage("cannot_lock_data_set"))
				Exit Try
			End If

			Dim sSequence As String
			sSequence = RTContext.AuditTrail.StartSequence("IFdtChannel::SetChannelParameters()", CRTAuditTrail.RTAuditTrailEventType.attpVariableEvent, CRTAuditTrail.RTAuditTrailEventTarget.attgInstanceDataSet)

			' The inner Finally closes the audit sequence and releases one lock count even when
			' the channel throws. Without it, the data set would stay locked for later writers.
			Try
				bRet = m_Channel.Fdt100SetChannelParameters(parameterPath, protocolId, XmlDocument)
			Finally

				RTContext.AuditTrail.EndSequence(sSequence)
				RTContext.DtmDataState.UnlockData()

			End Try

		Catch exc As Exception
			Tracer.ReportException(exc)
		Finally
			' This covers a failed lock, an exception and a channel returning False. It stays
			' silent when no channel exists, because there is no ChannelId to report.
			If bRet = FALSE AndAlso m_Channel IsNot Nothing Then
				RTContext.LogErrorMessage(String.Format(RTContext.GetRuntimeDictionaryMessage("cannot_set_channel_x_parameters"), m_Channel.ChannelId))
			End If
			Tracer.LeaveMethod(bRet)
		End Try
		Return bRet

	End Function

	Public Sub New(ByVal aRTContext As CRTContext, ByVal aChannel As IRTChannel, ByVal aTracer As CMethodTracer)

		MyBase.New(aRTContext, aTracer)
		' aChannel may be Nothing. Every interface method then returns its default value instead
		' of failing.
		m_Channel = aChannel

	End Sub

	Public ReadOnly Property Channel() As IRTChannel
		Get
			Channel = m_Channel
		End Get
	End Property

End Class
