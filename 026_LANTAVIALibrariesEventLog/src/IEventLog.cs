/*
 * Sink for the CC tracers, which call Report directly with no level mask or repeat filtering.
 */
namespace LANTAVIA.Libraries.EventLog {
  public interface IEventLog {
    void Report(CEventMessage eventMsg);
  }
}
