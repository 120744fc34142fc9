/*
 * An immutable log record holding a level, text and event id; the id is 0 when none is given. The
 * Printf factories build the text with String.Format unless args is null.
 */
using System;
namespace LANTAVIA.Libraries.EventLog {
  public class CEventMessage {
    private EventLogLevel m_Level;
    private String m_Text = String.Empty;
    private int m_EventId = 0;

    private CEventMessage() {
    }
    public CEventMessage(EventLogLevel level, String text) {
      m_Level = level;
      m_Text = text;
    }
    public CEventMessage(EventLogLevel level, String text, int id)
      : this(level, text) {
      m_EventId = id;
    }
    public EventLogLevel Level {
      get { return m_Level; }
    }
    public String Text {
      get { return m_Text; }
    }
    public int EventId {
      get { return m_EventId; }
    }
    public static CEventMessage Printf(
      EventLogLevel level, int eventId, string format, params object[] args) {
      // An explicit null args, as the exception tracers pass, keeps format verbatim, so braces in
      // it are not parsed. A call with no extra arguments passes an empty array and is still
      // formatted.
      String str = (args == null) ? format : String.Format(format, args);
      return new CEventMessage(level, str, eventId);
    }
    public static CEventMessage Printf(
      EventLogLevel level, String format, params object[] args) {
      String str = (args == null) ? format : String.Format(format, args);
      return new CEventMessage(level, str);
    }
  }
}
