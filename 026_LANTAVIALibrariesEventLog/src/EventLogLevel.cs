/*
 * Severity levels; each value is a bit position in the level masks and an index into CNtEventLog's
 * entry-type table.
 */
namespace LANTAVIA.Libraries.EventLog {
  public enum EventLogLevel {
    lgNone,
    lgInfo,
    lgWarning,
    lgError,
    lgCritical,
    lgEmerg,
    lgDebug,
    lgConsole
  };
}
