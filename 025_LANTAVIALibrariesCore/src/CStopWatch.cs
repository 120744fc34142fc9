using System;
using System.Diagnostics;

namespace LANTAVIA.Libraries.Core
{
  /// <summary>
  /// Measures time: the split time since Start, the lap time since the last lap read.
  /// </summary>
  public class CStopWatch
  {
    private Stopwatch m_Watch = new Stopwatch();
    private TimeSpan m_LapStart = TimeSpan.Zero;

    public void Start()
    {
      m_Watch.Reset();
      m_LapStart = TimeSpan.Zero;
      m_Watch.Start();
    }
    public void Stop()
    {
      m_Watch.Stop();
    }
    /// <summary>The time since Start (until Stop).</summary>
    public TimeSpan SplitTimeSpan
    {
      get { return m_Watch.Elapsed; }
    }
    /// <summary>The time since the last lap (or Start); reading it begins the next lap.</summary>
    public TimeSpan LapTimeSpan
    {
      get
      {
        TimeSpan elapsed = m_Watch.Elapsed;
        TimeSpan lap = elapsed - m_LapStart;
        m_LapStart = elapsed;
        return lap;
      }
    }
  }
}
