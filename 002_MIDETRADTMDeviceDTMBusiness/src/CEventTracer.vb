Imports LANTAVIA.Libraries.EventLog

Namespace Global.MIDETRA.DTM.Model.DataModel

    ''' <summary>
    ''' Base of the event logs that hand the data model's messages to a tracer (CDtmEventTracer);
    ''' the derived class decides where each message goes.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public MustInherit Class CEventTracer
        Implements IEventLog

        Protected Sub New()
        End Sub

        Protected MustOverride Sub IEventLog_Report(ByVal aEventMsg As CEventMessage) Implements IEventLog.Report

    End Class

End Namespace
