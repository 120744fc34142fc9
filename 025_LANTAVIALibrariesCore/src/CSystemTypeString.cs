using System;

namespace LANTAVIA.Libraries.Core
{
  /// <summary>
  /// Stands, in an argument list for CDynamicConstructor, for a null argument of the named
  /// type, so that the constructor can still be chosen by its parameter types.
  /// </summary>
  public class CSystemTypeString
  {
    private string m_TypeName = string.Empty;

    #region ctor
    public CSystemTypeString(string nameSpace, string typeName, string assemblyName)
    {
      m_TypeName = string.Format("{0}.{1}, {2}", nameSpace, typeName, assemblyName);
    }
    #endregion

    /// <summary>The named type, null when it cannot be loaded.</summary>
    public Type Type
    {
      get { return Type.GetType(m_TypeName, false); }
    }
    public override string ToString()
    {
      return m_TypeName;
    }
  }
}
