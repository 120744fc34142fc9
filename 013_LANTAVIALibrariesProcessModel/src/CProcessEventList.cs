/*
 * Holds an array of CProcessEvent objects and applies each operation to all of them, while also
 * acting as the IProcessEventSink that CProcessEventSource calls. Sources report a one-letter type
 * string, which Trigger(type, ...) turns into a prefixed event name to find the matching event. A
 * registration counter gates the block-level Trigger, so it does nothing until a non-null trigger
 * has registered. MakeEventTypes caches the concatenated event names for IsEvent and is rebuilt
 * after ResolveIndirect, since resolving can rename events.
 */
namespace LANTAVIA.Libraries.ProcessModel
{
  using System;
  using LANTAVIA.Libraries.Core;
  using LANTAVIA.Libraries.EventLog;

  public class CProcessEventList : CProcessObjectArray
                                 , IProcessEventSink
  { 
    /// <summary>
    /// Written after each row by Dump.
    /// </summary>
    private const char cLineFeed = '\r';

    private string m_Group      = string.Empty;
    private string m_EventTypes = string.Empty;
    /// <summary>
    /// Counts non-null triggers registered minus those deregistered.
    /// </summary>
    private int    m_RegCount   = 0;

    public CProcessEventList ()
    {
    }

    protected CProcessEventList ( CProcessEventList eventList )
    : base ( eventList )
    { // Construct by cloning
      m_Group      = eventList.m_Group;
      m_EventTypes = eventList.m_EventTypes;
      m_RegCount   = eventList.m_RegCount;
    }

    protected override CProcessObjectArray Clone ()
    { // New event list
      return new CProcessEventList ( this );
    }

    /// <summary>
    /// Yields null both for a null entry and for an entry that is not a CProcessEvent.
    /// </summary>
    private CProcessEvent ToProcessEvent ( IProcessObject prcObject )
    { // Convert object to event
      try
      {
        if ( prcObject != null ) return prcObject as CProcessEvent;
      }
      catch ( Exception )
      {
      }
      return null;
    }

    protected override IProcessObject AsType ( IProcessObject prcObject )
    {
      return prcObject as CProcessEvent;
    }

    protected override CProcessObjectArray CloneEmpty ()
    {
      return new CProcessEventList ();
    }

    public CProcessEvent this [ int index ]
    { // Get event at index
      get 
      {
        return ToProcessEvent ( base [ index ] );
      }
    }

    /// <summary>
    /// Names are joined with no separator, so IsEvent is a substring test over this string.
    /// </summary>
    public void MakeEventTypes ()
    {
      m_EventTypes = string.Empty;

      for ( int index = 0; index < Count; index ++ )
      {
        CProcessEvent prcEvent = this [ index ];
        if ( prcEvent == null ) continue;

        m_EventTypes += prcEvent.Name;
      }
    }

    public bool IsEvent ( string eventType )
    {
      return m_EventTypes.IndexOf ( eventType ) != -1;
    }

    public void ResolveIndirect ( CProcessTagList tagList )
    {
      for ( int index = 0; index < Count; index ++ )
      {
        CProcessEvent prcEvent = this [ index ];
        // Resolution runs first so the warning checks the name as it stands after any redirect.
        prcEvent.ResolveIndirect ( tagList );

        if ( ! CProcessEvent.IsEvent ( prcEvent.Name ) )
        {
          CTraceLog.TraceWarning ( 
              "Can not resolve event {0}"
            , prcEvent.Name
            );
        }
      }
      // Rebuilt because resolution may have renamed events.
      MakeEventTypes ();
    }

    public CProcessEvent GetEvent ( string type )
    {
      int index = Find ( type );
      if ( index == -1 ) return null;

      return this [ index ];
    }

    public void Register ( CProcessTrigger trigger )
    { // Register event list at trigger object
      // A null trigger is still passed to every event but does not count toward enabling Trigger.
      if ( trigger != null ) m_RegCount ++;
      for ( int index = 0; index < Count; index ++ )
      {
        CProcessEvent prcEvent = this [ index ];
        prcEvent.Register ( trigger, false );
      }
    }

    public void Deregister ( CProcessTrigger trigger )
    { // Deregister event list from trigger object
      if ( trigger != null ) m_RegCount --;
      for ( int index = 0; index < Count; index ++ )
      {
        CProcessEvent prcEvent = this [ index ];
        prcEvent.Deregister ( trigger, false );
      }
    }

    public bool Read ( CProcessOrder order )
    { // Read Events
      bool done = false;

      for ( int index = 0; index < Count; index ++ )
      {
        CProcessEvent prcEvent = this [ index ];
        // The |= form still reads every event, and the result is true if any event was triggered.
        done |= prcEvent.Read ( order, null );
      }
      return done;
    }

    public void Trigger ( CProcessKey blockKey, CProcessTriggerOrder order )
    {
      // With no registered trigger the whole list is skipped.
      if ( m_RegCount == 0 ) return;

      for ( int index = 0; index < Count; index ++ )
      {
        CProcessEvent prcEvent = this [ index ];
        prcEvent.Trigger ( blockKey, order );
      }
    }

    /// <summary>
    /// Stores the group that event sources report through the sink's Group property; always
    /// succeeds.
    /// </summary>
    public bool PrepareFaultAnalysis ( string group )
    {
      m_Group = group;
      return true;
    }

    public void InitFaultAnalysis ()
    { // New cycle of data update
      for ( int index = 0; index < Count; index ++ )
      {
        CProcessEvent prcEvent = this [ index ];
        prcEvent.InitFaultAnalysis ();
      }
    }

    public string Dump ( ref int rows, ref int cols )
    { // Dump values
      string result = string.Empty;

      int count = Count;

      for ( int index = 0; index < count; index ++ )
      {
        CProcessTag tag = this [ index ];
        // Each tag adds to the column count through the ref parameter; rows equals the number of
        // entries.
        result += tag.Dump ( ref cols );
        result += cLineFeed;
      }

      rows = count;
      return result;
    }

    public string Group
    {
      get { return m_Group; }
    }

    public void Reset ()
    {
      for ( int index = 0; index < Count; index ++ )
      {
        CProcessEvent prcEvent = this [ index ];
        prcEvent.Reset ();
      }
    }

    /// <summary>
    /// Called by CProcessEventSource.TriggerSink with a one-character type; the type gets the event
    /// prefix before lookup, and an unknown type is ignored.
    /// </summary>
    public void Trigger ( string type, bool isComing, bool isQuit )
    {
      string eventName  = CProcessEvent.MakeEventName ( type );
      int    eventIndex = Find                        ( eventName );

      if ( eventIndex == -1 ) return;

      CProcessEvent prcEvent = this [ eventIndex ];
      prcEvent.Trigger ( isComing, isQuit );
    }
  }
}
