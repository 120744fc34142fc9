using System;
using System.Collections;

namespace LANTAVIA.Libraries.Core
{
  /// <summary>
  /// A history of mementos in the order they were saved. An originator registers once;
  /// its saved states can be found, removed and restored by select conditions. Subclasses
  /// decide which mementos are saveable and how the mementos to restore are told apart.
  /// </summary>
  public abstract class CHistory : IHistory
  {
    #region Members
    private ArrayList m_Mementos = new ArrayList();
    private IHistoryOriginator m_Originator = null;
    #endregion

    #region ctor
    protected CHistory()
    {
    }
    #endregion

    #region overrides
    /// <summary>Creates an empty history of the same kind (used for the results of Remove and RestoreMementos).</summary>
    protected abstract CHistory Create();
    /// <summary>The condition that selects the mementos that restore the same thing as the given one.</summary>
    protected abstract IHistorySelectCondition CreateRestoreCondition(CHistoryMemento memento);
    protected virtual bool IsSaveable(CHistoryMemento memento)
    {
      return true;
    }
    #endregion

    #region Property
    public int Count
    {
      get { return m_Mementos.Count; }
    }
    public CHistoryMemento this[int index]
    {
      get { return (CHistoryMemento)m_Mementos[index]; }
    }
    #endregion

    #region Methods
    protected void Add(CHistoryMemento memento)
    {
      m_Mementos.Add(memento);
    }
    public bool Contains(IHistoryOriginator originator)
    {
      if (originator == null)
        return false;
      return Find(new CHistorySelectCondition(originator), 0) != -1;
    }
    public int Find(IHistorySelectCondition condition, int start)
    {
      if (condition == null)
        return -1;
      for (int i = Math.Max(start, 0); i < m_Mementos.Count; i++)
        if (condition.Match((CHistoryMemento)m_Mementos[i]))
          return i;
      return -1;
    }
    /// <summary>
    /// Removes the mementos that the condition selects and returns them as a history.
    /// </summary>
    public CHistory Remove(IHistorySelectCondition condition)
    {
      CHistory removed = Create();
      for (int i = 0; i < m_Mementos.Count; )
      {
        CHistoryMemento memento = (CHistoryMemento)m_Mementos[i];
        if ((condition != null) && condition.Match(memento))
        {
          removed.Add(memento);
          m_Mementos.RemoveAt(i);
        }
        else
          i++;
      }
      return removed;
    }
    /// <summary>
    /// Returns, as a history, the mementos that the condition selects, the earliest one for
    /// each thing to restore (the mementos its restore condition matches count once).
    /// </summary>
    public CHistory RestoreMementos(IHistorySelectCondition condition)
    {
      CHistory restored = Create();
      for (int i = 0; i < m_Mementos.Count; i++)
      {
        CHistoryMemento memento = (CHistoryMemento)m_Mementos[i];
        if ((condition == null) || !condition.Match(memento))
          continue;
        if (restored.Find(CreateRestoreCondition(memento), 0) != -1)
          continue;
        restored.Add(memento);
      }
      return restored;
    }
    /// <summary>Deletes all mementos.</summary>
    public void Delete()
    {
      m_Mementos.Clear();
    }
    #endregion

    #region IHistory Members
    /// <summary>
    /// Returns a copy of the given originator, or of the registered one when none is given;
    /// null when there is none or it is empty.
    /// </summary>
    public IHistoryOriginator GetOriginator(IHistoryOriginator originator)
    {
      if (originator == null)
        originator = m_Originator;
      if ((originator == null) || originator.IsEmpty)
        return null;
      return (IHistoryOriginator)originator.Clone();
    }
    public bool SaveState(IHistoryOriginator originator, IHistoryState state)
    {
      originator = GetOriginator(originator);
      if ((originator == null) || (state == null))
        return false;
      CHistoryMemento memento = new CHistoryMemento(originator, state);
      if (!IsSaveable(memento))
        return false;
      Add(memento);
      return true;
    }
    /// <summary>
    /// Replaces the originator's saved state that equals state by newState; saves newState
    /// when no such state is saved.
    /// </summary>
    public bool SaveState(IHistoryOriginator originator, IHistoryState state, IHistoryState newState)
    {
      originator = GetOriginator(originator);
      if ((originator == null) || (newState == null))
        return false;
      for (int i = m_Mementos.Count - 1; i >= 0; i--)
      {
        CHistoryMemento memento = (CHistoryMemento)m_Mementos[i];
        if (!originator.IsEqual(memento.Originator))
          continue;
        if ((state == null) || !state.IsEqual(memento.State))
          continue;
        CHistoryMemento replaced = new CHistoryMemento(memento.Originator, newState);
        if (!IsSaveable(replaced))
          return false;
        m_Mementos[i] = replaced;
        return true;
      }
      return SaveState(originator, newState);
    }
    /// <summary>
    /// Takes the state the originator saved last out of the history.
    /// </summary>
    public IHistoryState RestoreState(IHistoryOriginator originator)
    {
      originator = GetOriginator(originator);
      if (originator == null)
        return null;
      for (int i = m_Mementos.Count - 1; i >= 0; i--)
      {
        CHistoryMemento memento = (CHistoryMemento)m_Mementos[i];
        if (!originator.IsEqual(memento.Originator))
          continue;
        m_Mementos.RemoveAt(i);
        return memento.State;
      }
      return null;
    }
    public bool IsRegistered(IHistoryOriginator originator)
    {
      if ((m_Originator == null) || (originator == null))
        return false;
      return m_Originator.IsEqual(originator);
    }
    /// <summary>
    /// Registers the originator whose states are saved when none is given; returns the one
    /// registered before.
    /// </summary>
    public IHistoryOriginator Register(IHistoryOriginator originator)
    {
      IHistoryOriginator previous = m_Originator;
      m_Originator = originator;
      return previous;
    }
    public void Deregister()
    {
      m_Originator = null;
    }
    #endregion
  }
}
