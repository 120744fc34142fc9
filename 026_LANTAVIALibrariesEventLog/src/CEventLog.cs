/*
 * Base for log sinks: Print drops messages whose level bit is clear in m_Level, passes the rest
 * through a CEventRepeater, and hands what survives to the subclass's Report. Create stores the
 * server and source names through Register, which subclasses override to open the real log. Create
 * swallows any exception from Register and returns true regardless.
 */
using System;
namespace LANTAVIA.Libraries.EventLog {
  public abstract class CEventLog {
    /// <summary>
    /// Sets bits 1 to 7: 2+4+8+16+32+64+128 = 254, so every level except lgNone (bit 0) passes.
    /// </summary>
    public const Int64 cEventLogAll = 254;  /* bits 1 .. 7 */
    /// <summary>
    /// 4+8+16+32 = 60 lets lgWarning, lgError, lgCritical and lgEmerg through.
    /// </summary>
    public const Int64 cEventLogWarnError = 60; /* bits 2 .. 5 */
    private string m_ServerName;
    private string m_SourceName;

    private CEventRepeater m_Repeater = new CEventRepeater();
    internal Int64 m_Level = 0;

    protected CEventLog() {
    }

    internal abstract void Report(CEventMessage eventMsg);

    internal void Print(CEventMessage eventMsg) {
      // lgDebug (6), for example, is written only if bit 64 is set. m_Level starts at 0, so
      // nothing prints until CTraceLog assigns a mask.
      if ((m_Level & (1 << (int)eventMsg.Level)) == 0)
        return;
      CEventMessage[] additional = null;
      EventFilterAction action = m_Repeater.Filter(eventMsg, ref additional);
      if (action == EventFilterAction.Ignore)
        return;
      // The summary of earlier repeats is written before the new message, which keeps the log in
      // order.
      if (action == EventFilterAction.AddWith && additional.Length == 1) {
        Report(additional[0]);
      }
      Report(eventMsg);
    }
    internal virtual bool Register(String serverName, String sourceName) {
      m_ServerName = serverName;
      m_SourceName = sourceName;
      return true;
    }
    internal virtual void Deregister() {
    }
    public virtual String Name {
      get {
        return m_ServerName + ":" + m_SourceName;
      }
    }
    public virtual void Clear() {
    }
    public virtual void Remove() {
    }
    public bool Create(String serverName, String sourceName) {
      try {
        Register(serverName, sourceName);
      } catch (Exception) {
      }
      return true;
    }
    public bool Create(String sourceName) {
      try {
        string mashine = System.Environment.MachineName;
        Register(mashine, sourceName);
      } catch (Exception) {
      }
      return true;
    }
  }
}
