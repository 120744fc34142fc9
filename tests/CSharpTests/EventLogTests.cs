using System;
using System.IO;
using System.Linq;
using LANTAVIA.Libraries.EventLog;
using Xunit;

// The trace log is one per process, and the Windows Forms screens share their message loops:
// the tests run one after another.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

public class EventLogTests {
  static string[] Entries(string source) {
    var log = new System.Diagnostics.EventLog(source);
    return log.Entries.Cast<System.Diagnostics.EventLogEntry>().Select(e => e.EntryType + ":" + e.Message).ToArray();
  }

  [Fact]
  public void TraceLogWritesTheAttachedLevelsAndRepeaterFoldsRepeats() {
    // Mono keeps its event logs in files under this folder.
    string dir = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"));
    Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" + dir);
    string source = "DtmTest" + Guid.NewGuid().ToString("N").Substring(0, 8);
    var log = new CNtEventLog();
    log.Create(source);
    CTraceLog.AttachLog(log, true);   // warnings and errors only
    CTraceLog.Trace("info {0}", 1);
    CTraceLog.TraceWarning("warn {0}", 1);
    CTraceLog.TraceError("same");
    CTraceLog.TraceError("same");
    CTraceLog.TraceError("same");
    CTraceLog.AddLevel(EventLogLevel.lgInfo);
    CTraceLog.Trace("info {0}", 2);
    CTraceLog.DetachLog();
    Assert.Equal(new[] { "Warning:warn 1", "Error:same", "Error:Last Message repeated 2 times", "Information:info 2" }, Entries(source));
  }

  [Fact]
  public void InactiveRepeaterReportsEveryMessage() {
    var repeater = new CEventRepeater();
    CEventMessage[] additional = null;
    var msg = new CEventMessage(EventLogLevel.lgError, "x");
    Assert.Equal(EventFilterAction.Report, repeater.Filter(msg, ref additional));
    Assert.Equal(EventFilterAction.Ignore, repeater.Filter(msg, ref additional));
    repeater.Active = false;
    Assert.Equal(EventFilterAction.Report, repeater.Filter(msg, ref additional));
  }
}
