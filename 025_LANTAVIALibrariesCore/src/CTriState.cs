using System;

namespace LANTAVIA.Libraries.Core
{
  /// <summary>
  /// A boolean that may also be undefined (NULL). The shared instances TRUE, FALSE and NULL
  /// let callers compare by reference as well (for example ICloneProvider.IsCloned).
  /// </summary>
  [Serializable]
  public class CTriState
  {
    private enum eState
    {
      tsNull = 0,
      tsFalse,
      tsTrue
    }
    private readonly eState m_State = eState.tsNull;

    public static readonly CTriState TRUE = new CTriState(true);
    public static readonly CTriState FALSE = new CTriState(false);
    public static readonly CTriState NULL = new CTriState();

    #region ctor
    public CTriState()
    {
    }
    public CTriState(bool value)
    {
      m_State = value ? eState.tsTrue : eState.tsFalse;
    }
    #endregion

    #region Property
    public bool IsTrue
    {
      get { return m_State == eState.tsTrue; }
    }
    public bool IsFalse
    {
      get { return m_State == eState.tsFalse; }
    }
    public bool IsNull
    {
      get { return m_State == eState.tsNull; }
    }
    #endregion

    /// <summary>
    /// True when the state is defined and equals the given value; a NULL state equals neither.
    /// </summary>
    public bool Equals(bool value)
    {
      return value ? IsTrue : IsFalse;
    }
    public override bool Equals(object obj)
    {
      CTriState other = obj as CTriState;
      if (other == null)
        return false;
      return other.m_State == m_State;
    }
    public override int GetHashCode()
    {
      return (int)m_State;
    }
    public override string ToString()
    {
      return IsNull ? "NULL" : (IsTrue ? "TRUE" : "FALSE");
    }
  }
}
