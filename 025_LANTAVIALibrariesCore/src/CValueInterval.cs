using System;

namespace LANTAVIA.Libraries.Core
{
  /// <summary>
  /// The tolerance within which two numbers count as equal. Empty (0) asks for equality;
  /// double.MinValue stands for the floating epsilon, relative to the numbers' size.
  /// </summary>
  [Serializable]
  public class CValueInterval
  {
    private const double cEpsilon = 1.1920928955078125E-07; // float epsilon (2^-23)

    private double m_Interval = 0;

    public static readonly CValueInterval Empty = new CValueInterval(0);

    #region ctor
    public CValueInterval(double interval)
    {
      m_Interval = interval;
    }
    #endregion

    public bool IsEmpty
    {
      get { return m_Interval == 0; }
    }

    /// <summary>
    /// True when the two numbers lie within the interval of each other.
    /// </summary>
    public bool IsInInterval(double value1, double value2)
    {
      if (value1 == value2)
        return true;
      if (double.IsNaN(value1) || double.IsNaN(value2) || double.IsInfinity(value1) || double.IsInfinity(value2))
        return false;
      double difference = Math.Abs(value1 - value2);
      if (m_Interval == double.MinValue)
        return difference <= cEpsilon * Math.Max(Math.Abs(value1), Math.Abs(value2));
      return difference <= Math.Abs(m_Interval);
    }
  }
}
