Imports LANTAVIA.Libraries

''' <summary>
''' Forwards data-model event messages to the tracer, tagged with the source "Datamodel".
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CDtmEventTracer
    Inherits Model.DataModel.CEventTracer

    ''' <summary>
    ''' Passed as the source argument of every TraceMessage call, so all forwarded messages share
    ''' one source tag.
    ''' </summary>
    Private Const TraceMessageSource As String = "Datamodel"

    ''' <summary>
    ''' Stays Nothing when the protected constructor is used, and IEventLog_Report then drops every
    ''' message without error.
    ''' </summary>
    Private m_Tracer As Global.MIDETRA.DTM.Global.Tracing.ITracer = Nothing

    ' Do not use this constructor
    Protected Sub New()

    End Sub

    ''' <summary>
    ''' The tracer is stored as given, with no check, so passing Nothing also makes reporting a
    ''' no-op.
    ''' </summary>
    Public Sub New(ByVal aTracer As Global.MIDETRA.DTM.Global.Tracing.ITracer)
        m_Tracer = aTracer
    End Sub

    ''' <summary>
    ''' Maps the message level to a tracer severity and forwards only the message text, so no other
    ''' field of the message reaches the tracer.
    ''' </summary>
    Protected Overrides Sub IEventLog_Report(ByVal aEventMsg As LANTAVIA.Libraries.EventLog.CEventMessage)
        Dim lEventLogLevel As EventLog.EventLogLevel

        lEventLogLevel = aEventMsg.Level

        If Not m_Tracer Is Nothing Then
            ' lgNone messages are never traced. Levels not listed below keep the
            ' Warning default.
            If lEventLogLevel <> EventLog.EventLogLevel.lgNone Then
                Dim lTraceSeverity As Global.MIDETRA.DTM.Global.Tracing.ITracer.RTSeverity
                lTraceSeverity = Global.MIDETRA.DTM.Global.Tracing.ITracer.RTSeverity.Warning_16_bit02
                Select Case lEventLogLevel
                    Case EventLog.EventLogLevel.lgDebug
                        lTraceSeverity = Global.MIDETRA.DTM.Global.Tracing.ITracer.RTSeverity.Debug_2_bit8
                    ' lgConsole gets its own debug severity, distinct from lgDebug's, so the two
                    ' stay distinguishable in the trace.
                    Case EventLog.EventLogLevel.lgConsole
                        lTraceSeverity = Global.MIDETRA.DTM.Global.Tracing.ITracer.RTSeverity.Debug_4_bit6
                    Case EventLog.EventLogLevel.lgInfo
                        lTraceSeverity = Global.MIDETRA.DTM.Global.Tracing.ITracer.RTSeverity.Info_8_bit1
                    Case EventLog.EventLogLevel.lgWarning
                        lTraceSeverity = Global.MIDETRA.DTM.Global.Tracing.ITracer.RTSeverity.Warning_16_bit02
                    ' Critical and Error share one severity, so the tracer cannot tell them apart.
                    Case EventLog.EventLogLevel.lgCritical, EventLog.EventLogLevel.lgError
                        lTraceSeverity = Global.MIDETRA.DTM.Global.Tracing.ITracer.RTSeverity.Error_32_bit3
                End Select
                ' Nothing here catches an exception from TraceMessage, so it reaches the caller of
                ' IEventLog_Report.
                m_Tracer.TraceMessage(aEventMsg.Text, lTraceSeverity, TraceMessageSource)
            End If
        End If
    End Sub

End Class
