/*
 * Process-wide tracing front end: static methods forward to one private instance that holds the
 * CEventLog set by AttachLog and cleared by DetachLog. Each Trace variant formats a message with a
 * fixed event id and sends it through that log's Print, so the level mask and repeat filter apply.
 * With no log attached, messages are dropped. The CC variants also report straight to a
 * caller-supplied IEventLog, and they reach the global log only when no IEventLog is given or IsCC
 * is true.
 */
using System;

namespace LANTAVIA.Libraries.EventLog {
  public class CTraceLog {
    private static readonly CTraceLog m_TraceLog = new CTraceLog();

    /// <summary>
    /// These ids do not follow EventLogLevel numbering; for example, lgWarning (2) is written with
    /// id 3.
    /// </summary>
    const int cMsgInfo = 1;
    const int cMsgDebug = 2;
    const int cMsgWarning = 3;
    const int cMsgError = 4;
    const int cMsgCritical = 5;

    private CEventLog m_EventLog = null;
    /// <summary>
    /// When true, CC messages go to both the direct log and the global trace.
    /// </summary>
    private bool m_IsCC = false;

    private bool IsCC {
      get { return m_IsCC; }
    }
    private void Trace(EventLogLevel level, int eventId,
      string format, params object[] args) {
      // The text is formatted before the null check, so a bad format string throws even when no
      // log is attached.
      CEventMessage eventMsg = CEventMessage.Printf(level, eventId, format, args);
      if (this.m_EventLog == null)
        return;
      this.m_EventLog.Print(eventMsg);
    }
    private static String ExceptionDescription(Exception ex, string additionalMsg) {
      string stackTrace = ex.StackTrace;
      if (stackTrace != null) {
        // Keeps the text after the last "at ", which in a usual trace is the outermost frame. For
        // example, "   at A.F()\r\n   at B.G()" yields "B.G()".
        stackTrace = stackTrace.Replace("at ", "§");
        string[] lines = stackTrace.Split(new Char[] { '§' });
        stackTrace = lines[lines.Length - 1];
      } else
        stackTrace = string.Empty;
      // The slot labelled ExceptionType receives ex.Message.
      String format = "Source: {0}.\n ExceptionType: {1}.\n TargetSite: {2}."
        + "\n Function: {3}{4}.";
      if (additionalMsg != String.Empty)
        additionalMsg = " Message: " + additionalMsg;
      return String.Format(format,
        ex.Source, ex.Message, ex.TargetSite, stackTrace, additionalMsg);
    }
    public static void AttachLog(CEventLog eventLog,
      long levelMask, bool clearLog) {
      try {
        // A null log leaves any earlier attachment in place.
        if (eventLog == null)
          return;
        // The log is attached before Clear runs, so the TraceError in the catch goes to this same
        // log.
        m_TraceLog.m_EventLog = eventLog;
        eventLog.m_Level = levelMask;
        if (clearLog)
          eventLog.Clear();
      } catch (Exception) { // Repass
        TraceError("Can not attach eventlog {0}", eventLog.Name);
      }
    }
    public static void AttachLog(CEventLog eventLog, bool clearLog) {
      // Uses cEventLogWarnError, so lgInfo and lgDebug messages are filtered out.
      AttachLog(eventLog, CEventLog.cEventLogWarnError, clearLog);
    }
    public static void AttachLog(CEventLog eventLog) {
      // Enables all levels except lgNone and keeps existing entries.
      AttachLog(eventLog, CEventLog.cEventLogAll, false);
    }
    public static void DetachLog() {
      m_TraceLog.m_EventLog = null;
    }
    public static void SetLevel(long levelMask) {
      CEventLog eventLog = m_TraceLog.m_EventLog;
      if (eventLog != null)
        eventLog.m_Level = levelMask;
    }
    public static void AddLevel(EventLogLevel level) {
      CEventLog eventLog = m_TraceLog.m_EventLog;
      if (eventLog != null)
        eventLog.m_Level |= (1 << (int)level);
    }
    public static void RemoveLevel(EventLogLevel level) {
      CEventLog eventLog = m_TraceLog.m_EventLog;
      if (eventLog != null)
        eventLog.m_Level &= ~(1 << (int)level);
    }

    public static void Trace(string format, params object[] args) {
      m_TraceLog.Trace(EventLogLevel.lgInfo,
        cMsgInfo, format, args);
    }
    public static void TraceDebug(string format, params object[] args) {
      m_TraceLog.Trace(EventLogLevel.lgDebug,
        cMsgDebug, format, args);
    }
    public static void TraceWarning(string format, params object[] args) {
      m_TraceLog.Trace(EventLogLevel.lgWarning,
        cMsgWarning, format, args);
    }
    public static void TraceError(string format, params object[] args) {
      m_TraceLog.Trace(EventLogLevel.lgError,
        cMsgError, format, args);
    }
    public static void TraceCriticalError(string format, params object[] args) {
      m_TraceLog.Trace(EventLogLevel.lgCritical,
        cMsgCritical, format, args);
    }

    public static void TraceDebugException(Exception ex, String additionalMsg) {
      // Passing null args keeps the description unformatted, so braces in exception text are not
      // parsed as placeholders.
      m_TraceLog.Trace(EventLogLevel.lgDebug, cMsgDebug,
        ExceptionDescription(ex, additionalMsg), null);
    }
    public static void TraceDebugException(Exception ex) {
      TraceDebugException(ex, String.Empty);
    }
    public static void TraceWarningException(Exception ex, String additionalMsg) {
      m_TraceLog.Trace(EventLogLevel.lgWarning, cMsgWarning,
        ExceptionDescription(ex, additionalMsg), null);
    }
    public static void TraceWarningException(Exception ex) {
      TraceWarningException(ex, String.Empty);
    }
    public static void TraceErrorException(Exception ex, String additionalMsg) {
      m_TraceLog.Trace(EventLogLevel.lgError, cMsgError,
        ExceptionDescription(ex, additionalMsg), null);
    }
    public static void TraceErrorException(Exception ex) {
      TraceErrorException(ex, String.Empty);
    }
    // Specific to Command/Control events tracing
    public static void TraceCC(IEventLog eventLog,
      string format, params object[] args) {
      // Direct reports skip the mask and repeat filter and carry event id 0.
      if (eventLog != null)
        eventLog.Report(CEventMessage.Printf(
          EventLogLevel.lgInfo, format, args));
      // The global trace gets the message only when there is no direct log or IsCC is true.
      if (eventLog == null || m_TraceLog.IsCC)
        Trace(format, args);
    }
    public static void TraceDebugCC(IEventLog eventLog,
      string format, params object[] args) {
      if (eventLog != null)
        eventLog.Report(CEventMessage.Printf(
          EventLogLevel.lgDebug, format, args));
      if (eventLog == null || m_TraceLog.IsCC)
        TraceDebug(format, args);
    }
    public static void TraceWarningCC(IEventLog eventLog,
      string format, params object[] args) {
      if (eventLog != null)
        eventLog.Report(CEventMessage.Printf(
          EventLogLevel.lgWarning, format, args));
      if (eventLog == null || m_TraceLog.IsCC)
        TraceWarning(format, args);
    }
    public static void TraceErrorCC(IEventLog eventLog,
      string format, params object[] args) {
      if (eventLog != null)
        eventLog.Report(CEventMessage.Printf(
          EventLogLevel.lgError, format, args));
      if (eventLog == null || m_TraceLog.IsCC)
        TraceError(format, args);
    }
    public static void TraceErrorExceptionCC(IEventLog eventLog, Exception ex, String additionalMsg) {
      TraceErrorExceptionCC(eventLog, ex);
    }
    public static void TraceErrorExceptionCC(IEventLog eventLog, Exception ex) {
      if (eventLog != null)
        eventLog.Report(CEventMessage.Printf(
          EventLogLevel.lgError, ExceptionDescription(ex, String.Empty), null));
      if (eventLog == null || m_TraceLog.IsCC)
        TraceErrorException(ex);
    }
  };
}
