using System;
using System.Collections;

namespace LANTAVIA.Libraries.Core
{
  /// <summary>
  /// Orders arrays element by element; at equal elements the shorter array comes first.
  /// No array comes before any array.
  /// </summary>
  public class CArrayComparer : IComparer
  {
    public CArrayComparer()
    {
    }

    public static int Compare(Array array1, Array array2)
    {
      if (array1 == array2)
        return 0;
      if (array1 == null)
        return -1;
      if (array2 == null)
        return 1;

      int length = Math.Min(array1.Length, array2.Length);
      for (int i = 0; i < length; i++)
      {
        int result = Comparer.Default.Compare(array1.GetValue(i), array2.GetValue(i));
        if (result != 0)
          return result;
      }
      return array1.Length.CompareTo(array2.Length);
    }
    public static bool IsEqual(Array array1, Array array2)
    {
      return Compare(array1, array2) == 0;
    }

    #region IComparer Members
    int IComparer.Compare(object x, object y)
    {
      return Compare((Array)x, (Array)y);
    }
    #endregion
  }
}
