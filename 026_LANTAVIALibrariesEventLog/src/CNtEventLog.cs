/*
 * Writes messages to the Windows event log through System.Diagnostics.EventLog. Register opens a
 * log named after the source on the given server. It retries on the local machine when the server
 * call throws IOException or ArgumentException, and falls back to the application log when
 * creation fails otherwise. Report, Clear and Remove then act on that log and swallow their own
 * failures.
 */
using System;
namespace LANTAVIA.Libraries.EventLog {
  public class CNtEventLog : CEventLog {
    /// <summary>
    /// Indexed by EventLogLevel value; lgCritical and lgEmerg both become Error, and lgDebug
    /// becomes Information.
    /// </summary>
    private System.Diagnostics.EventLogEntryType[] m_Levels = new System.Diagnostics.EventLogEntryType[] { 
        System.Diagnostics.EventLogEntryType.SuccessAudit, // lgNone,
        System.Diagnostics.EventLogEntryType.Information,  // lgInfo,
        System.Diagnostics.EventLogEntryType.Warning,      // lgWarning
        System.Diagnostics.EventLogEntryType.Error,        // lgError,
        System.Diagnostics.EventLogEntryType.Error,        // lgCritical,
        System.Diagnostics.EventLogEntryType.Error,        // lgEmerg,
        System.Diagnostics.EventLogEntryType.Information,  // lgDebug,
        System.Diagnostics.EventLogEntryType.SuccessAudit  // lgConsole
      };

    private System.Diagnostics.EventLog m_EventLog = null;
    // the own log that Register opened; empty when it fell back to the application log
    private String m_LogName = String.Empty;

    private System.Diagnostics.EventLogEntryType GetEntryType(EventLogLevel level) {
      int iLevel = (int)level;
      // Values past the table, such as 8, map to Error.
      if (iLevel < m_Levels.Length)
        return m_Levels[iLevel];
      return System.Diagnostics.EventLogEntryType.Error;
    }
    internal override bool Register(String serverName, String sourceName) {
      if (m_EventLog != null) {
        Deregister();
      }

      String logName = sourceName;
      String warning = String.Empty;
      // At most two passes. The second runs only after an IOException or ArgumentException has
      // switched serverName to the local machine; if that pass fails the same way, the loop ends
      // with no warning.
      for (int trial = 0; trial <= 1; trial++) {
        bool sourceExists = false;
        try {
          sourceExists = System.Diagnostics.EventLog.SourceExists(
              sourceName, serverName);
          // The single-argument Exists checks the local machine. A missing source or log leads to
          // creating the source bound to logName.
          bool logExists = sourceExists && System.Diagnostics.EventLog.Exists(logName);
          if (!logExists) {
            System.Diagnostics.EventLog.CreateEventSource(sourceName, logName, serverName);
          }
        } catch (Exception ex) {
          if (ex is System.IO.IOException || ex is System.ArgumentException) {
            // serverName can not be accessed, retry on the local machine
            serverName = System.Environment.MachineName;
            continue;
          }
          warning = String.Format(
              "Can not create log {0}, using application log instead", logName);
          // A source that already exists keeps its name; a missing one is replaced by Application.
          if (!sourceExists) {
            sourceName = "Application";
          }
          logName = String.Empty;
        }
        break;
      }

      m_EventLog = new System.Diagnostics.EventLog();
      m_EventLog.MachineName = serverName;
      m_EventLog.Source = sourceName;
      m_EventLog.Log = logName;
      m_LogName = logName;
      if (warning != String.Empty) {
        // This is reported directly, bypassing Print's level mask and repeat filter.
        Report(new CEventMessage(EventLogLevel.lgWarning, warning, 0));
      }
      return true;
    }
    internal override void Deregister() {
      try {
        m_EventLog.Close();
        m_EventLog = null;
      } catch (Exception) { // Repass
      }
    }
    internal override void Report(CEventMessage eventMsg) {
      try {
        m_EventLog.WriteEntry(eventMsg.Text,
            GetEntryType(eventMsg.Level), eventMsg.EventId);
      } catch (Exception) { // Repass
      }
    }
    public override void Clear() {
      try {
        m_EventLog.Clear();
      } catch (Exception) { // Repass
      }
    }
    public override void Remove() {
      try {
        System.Diagnostics.EventLog.Delete(m_LogName, m_EventLog.MachineName);
      } catch (Exception) { // Repass
      }
    }
  }
}
