using System;
using System.Globalization;

namespace LANTAVIA.Libraries.Core
{
  /// <summary>
  /// Divides a cycle rate: Release is true on every Rate-th cycle, never when Rate is 0 or less.
  /// </summary>
  public class CRateScaler
  {
    private int m_Rate = 1;
    private int m_Count = 0;

    public int Rate
    {
      set
      {
        m_Rate = value;
        m_Count = 0;
      }
    }
    /// <summary>Counts a cycle; true when it is the one to work on.</summary>
    public bool Release
    {
      get
      {
        if (m_Rate <= 0)
          return false;
        m_Count++;
        if (m_Count < m_Rate)
          return false;
        m_Count = 0;
        return true;
      }
    }
    /// <summary>The scaled rate of the given cycle rate, as text.</summary>
    public string ToString(double rate)
    {
      double scaled = (m_Rate <= 0) ? 0 : rate / m_Rate;
      return scaled.ToString("#,##0.00;(#,##0.00);-", CultureInfo.InvariantCulture);
    }
  }
}
