/*
 * Filter verdicts: Print drops on Ignore, writes the extra messages first on AddWith, and
 * otherwise just writes.
 */
namespace LANTAVIA.Libraries.EventLog {
  public enum EventFilterAction {
    Ignore,
    Report,
    AddWith,
    AddWithOut
  };
}
