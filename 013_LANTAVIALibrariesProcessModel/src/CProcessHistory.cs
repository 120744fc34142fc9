/*
 * Keeps process tag history as mementos and turns them back into process orders. Each memento's
 * originator link carries a tag property (value, range or unit), and a bitmask filter decides
 * which properties may be saved or restored. Restore calls resolve an originator, point its link
 * at the property, select the matching mementos and rebuild the order from their states. Clear
 * calls remove mementos and report the transaction ids they held, and GetTagValue looks up the
 * saved value of one tag.
 */
using System;
using System.Collections;

using LANTAVIA.Libraries.Core;


namespace LANTAVIA.Libraries.ProcessModel
{
  internal class CProcessHistory : CHistory, IProcessHistory
  {
   
    /// <summary>
    /// Bit set indexed by the integer value of a tag property; both IsSaveable checks read it.
    /// </summary>
    private CBitmask                        m_Filter                      = null;


    public CProcessHistory()
    {
      uint    bitmask = 2;
      
      m_Filter = new CBitmask(bitmask);
    }

    /// <summary>
    /// Rebuilds the order from scratch: each memento whose state is a process history state adds
    /// its value under a tag with an empty name and that state's transaction id. Returns true only
    /// when every memento contributed, so an empty history yields true after marking an empty order
    /// ready.
    /// </summary>
    protected bool BuildOrder(CProcessOrder order)
    {
      order.Clear();

      int ctr = 0;

      for(int i = 0; i < Count; i++)
      {
        CProcessHistoryState hstState = CProcessHistoryState.TryCast(this[i].State);
          
        if(hstState != null) 
        {  
          CProcessTag prcTag = new CProcessTag(String.Empty, hstState.TransId);

          order.AddTagValue(prcTag, hstState.Value, false);
            
          ctr += 1;
        }
      }

      order.SetReady();
    
      return Count == ctr;
    }

    /// <summary>
    /// Fails early when the property is filtered out or no originator resolves. The originator's
    /// link is overwritten with the property so the condition selects only that property's
    /// mementos, and the restored subset fills the order.
    /// </summary>
    protected bool RestoreTagProperty(IHistoryLinkOriginator originator, CProcessHistoryTagProperty.eProperty property, CProcessOrder order)
    {
      if(!((IProcessHistory)this).IsSaveable(property)) return false;

      originator = (IHistoryLinkOriginator)GetOriginator(originator);

      if(originator == null) return false;

      originator.Link = new CProcessHistoryTagProperty(property);

      IHistorySelectCondition condition = new CHistorySelectCondition(originator);

      CProcessHistory restored = (CProcessHistory)RestoreMementos(condition);

      return restored.BuildOrder(order);
    }

    protected CProcessTransIdList Clear(IHistoryLinkOriginator originator)
    {
      ArrayList       transIdList = new ArrayList();
      CProcessHistory removed     = null;

      // A null originator clears the whole history: its ids are collected first and the history is
      // deleted afterwards.
      if(originator == null) removed = this;
      else                   
      {
        CHistorySelectCondition condition = new CHistorySelectCondition(originator);
        
        removed = (CProcessHistory)Remove(condition);
      }

      for(int i = 0; i < removed.Count; i++)
      {
        CHistoryMemento    mementoItm = removed[i];
        CProcessHistoryState   stateItm   = CProcessHistoryState.TryCast(mementoItm.State);

        transIdList.Add(stateItm.TransId);
      }

      // Must follow the loop, because here removed is this history itself and its ids have to be
      // read before deletion.
      if(originator == null) Delete();

      return new CProcessTransIdList(transIdList);
    }

    /// <summary>
    /// Saveable only when the memento's originator link is a tag property whose bit is set in the
    /// filter.
    /// </summary>
    protected override bool IsSaveable(CHistoryMemento memeto)
    {
      CProcessHistoryClient       clientItm   = CProcessHistoryClient.TryCast(memeto.Originator);
      CProcessHistoryTagProperty  propertyItm = CProcessHistoryTagProperty.TryCast(clientItm.Link);

      if(propertyItm == null) return false;

      return ((IProcessHistory)this).IsSaveable(propertyItm.Property);
    }

    protected override CHistory Create()
    {
      return new CProcessHistory();
    }

    protected override IHistorySelectCondition CreateRestoreCondition(CHistoryMemento memento)
    {
      return new CHistorySelectCondition(memento.State);
    }

    /// <summary>
    /// With an order, only value mementos of the order's non-suspended transaction ids are removed,
    /// and an id is reported only when exactly one memento went with it. An unresolved originator
    /// yields an empty list.
    /// </summary>
    public CProcessTransIdList Clear(IHistoryLinkOriginator originator, CProcessOrder order)
    {
      if(order == null) return Clear(originator);

      ArrayList transIdList = new ArrayList();

      originator = (IHistoryLinkOriginator)GetOriginator(originator);

      if(originator != null)
      { 
        for(int i = 0 ; i < order.Count; i++)
        { 
          IProcessTransId transIdItm = order.GetTransId(i);

          if(transIdItm.Suspend) continue;

          originator.Link = new CProcessHistoryTagProperty(transIdItm, CProcessHistoryTagProperty.eProperty.phValue);

          IHistorySelectCondition condition = new CHistorySelectCondition(originator);

          CProcessHistory tagHistory = (CProcessHistory)Remove(condition);

          if(tagHistory.Count == 1) transIdList.Add(transIdItm);
        }
      }

      return new CProcessTransIdList(transIdList);
    }

    public bool RestoreValue(IHistoryLinkOriginator originator, CProcessOrder order)
    {
      return RestoreTagProperty(originator, CProcessHistoryTagProperty.eProperty.phValue, order);
    }

    public bool RestoreRange(IHistoryLinkOriginator originator, CProcessOrder order)
    {
      return RestoreTagProperty(originator, CProcessHistoryTagProperty.eProperty.phRange, order);
    }

    public bool RestoreUnit(IHistoryLinkOriginator originator, CProcessOrder order)
    {
      return RestoreTagProperty(originator, CProcessHistoryTagProperty.eProperty.phUnit, order);
    }

    bool IProcessHistory.IsSaveable(CProcessHistoryTagProperty.eProperty property)
    {
      return m_Filter.IsSet((int)property);
    }

    CProcessValue IProcessHistory.GetTagValue(IHistoryLinkOriginator originator, CProcessTag tag)
    {
      // Without a caller originator, the default one is used only if it supports links; otherwise
      // no lookup happens.
      if(originator == null)
      { 
        IHistoryOriginator  orgrItf = GetOriginator(null);
       
        originator = orgrItf as IHistoryLinkOriginator;
      }

      CProcessHistoryState    hstValue = null;

      if(originator != null)
      { 
        originator.Link = new CProcessHistoryTagProperty(tag, CProcessHistoryTagProperty.eProperty.phValue);

        CHistorySelectCondition   pattern = new CHistorySelectCondition(originator);

        // Takes the first matching value memento from the start; if none is found, the tag's own
        // value is returned.
        int index = Find(pattern, 0);

        hstValue = index == -1 ? null : CProcessHistoryState.TryCast(this[index].State);        
      }

      return hstValue != null ? hstValue.Value : tag.Value;     
    }
  }
}
