/*
 * Contract for a message filter such as CEventRepeater; Filter returns a verdict and may fill
 * additional with messages to write first.
 */
namespace LANTAVIA.Libraries.EventLog {
  public interface IEventFilter {
    bool Active { set;  }
    EventFilterAction Filter(CEventMessage eventMsg, ref CEventMessage[] additional);
  }
}
