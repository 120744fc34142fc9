/*
 * Gives CHistory's Contains, Find, Remove and RestoreMementos a test on one memento at a time;
 * each instance holds only the originator or the state, whichever its constructor was given, and
 * compares through their IsEqual.
 */
namespace LANTAVIA.Libraries.Core
{
  /// <summary>
  /// Selects the mementos of an originator, or the mementos holding an equal state.
  /// </summary>
  public class CHistorySelectCondition : IHistorySelectCondition
  {
    private IHistoryOriginator m_Originator = null;
    private IHistoryState m_State = null;

    #region ctor
    public CHistorySelectCondition(IHistoryOriginator originator)
    {
      m_Originator = originator;
    }
    public CHistorySelectCondition(IHistoryState state)
    {
      m_State = state;
    }
    #endregion

    #region IHistorySelectCondition Members
    public bool Match(CHistoryMemento memento)
    {
      if (memento == null)
        return false;
      // A condition built from null holds neither field and matches no memento.
      if (m_Originator != null)
        return (memento.Originator != null) && m_Originator.IsEqual(memento.Originator);
      if (m_State != null)
        return (memento.State != null) && m_State.IsEqual(memento.State);
      return false;
    }
    #endregion
  }
}
