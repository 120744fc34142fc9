/*
 * Pairs an originator with the state it saved; CHistory matches entries by Originator and hands
 * back State when restoring or replacing.
 */
namespace LANTAVIA.Libraries.Core
{
  /// <summary>
  /// One entry of a history: the state an originator saved.
  /// </summary>
  public class CHistoryMemento
  {
    private IHistoryOriginator m_Originator = null;
    private IHistoryState m_State = null;

    #region ctor
    public CHistoryMemento(IHistoryOriginator originator, IHistoryState state)
    {
      m_Originator = originator;
      m_State = state;
    }
    #endregion

    #region Property
    public IHistoryOriginator Originator
    {
      get { return m_Originator; }
    }
    public IHistoryState State
    {
      get { return m_State; }
      // Only code in this assembly can replace the state in place.
      internal set { m_State = value; }
    }
    #endregion
  }
}
