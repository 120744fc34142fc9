/*
 * Collapses runs of messages with identical text: repeats are dropped and counted, and the next
 * different message is preceded by a summary of the count.
 */
using System;
namespace LANTAVIA.Libraries.EventLog {
  public class CEventRepeater : IEventFilter {
    private bool m_IsActive = true;
    private CEventMessage m_LastMsg = null;
    private int m_Count = 0;

    public bool Active {
      set { m_IsActive = value; }
    }
    public EventFilterAction Filter(CEventMessage eventMsg, ref CEventMessage[] additional) {
      if (!m_IsActive)
        return EventFilterAction.Report;
      // Only Text is compared. For example, the sequence A, A, A, B reports A, ignores the next
      // two, then on B adds "Last Message repeated 2 times" at A's level.
      if (m_LastMsg != null && m_LastMsg.Text == eventMsg.Text) {
        m_Count++;
        return EventFilterAction.Ignore;
      }
      EventFilterAction action = EventFilterAction.Report;
      if (m_Count > 0) {
        string repeat = String.Format("Last Message repeated {0} times", m_Count);
        additional = new CEventMessage[] { 
          new CEventMessage(m_LastMsg.Level, repeat)
        };
        action = EventFilterAction.AddWith;
      }
      m_Count = 0;
      m_LastMsg = eventMsg;
      return action;
    }
  }
}
