/*
 * Models one process event as a tag whose value is derived from the tags of its CProcessAspect.
 * Class-wide state set once by SetTagInfo (the event tag list and its data type) is shared by
 * every event and used by IsEvent, AddTags and Level, so SetTagInfo must run before them. After
 * construction, AddTags attaches the aspect's tags, ResolveIndirect can redirect a prefix-only
 * address to a concrete tag, and RegisterSink links each aspect tag's event source to a sink. At
 * runtime, Trigger(bool, bool) and Reset change the event level and mark the object as an event,
 * and the override Trigger(blockKey, order) clears that mark and forwards to the aspect.
 */
namespace LANTAVIA.Libraries.ProcessModel
{
  using System;
  using LANTAVIA.Libraries.Core;
  using LANTAVIA.Libraries.EventLog;

  public class CProcessEvent : CProcessTag
  {

    private static string m_Praefix   = "CAI_";   // Praefix for class event
    /// <summary>
    /// Comma-separated or otherwise delimited list of event tag names, as CDelimitList parses it;
    /// empty until SetTagInfo succeeds.
    /// </summary>
    private static string m_TagList   = string.Empty;
    /// <summary>
    /// Data type taken from the first tag passed to SetTagInfo; used for every event's value and
    /// level.
    /// </summary>
    private static TypeCode m_TagDataType = TypeCode.Empty;

    /// <summary>
    /// Created by the field initializer, so a cloned event starts with its own new level rather
    /// than the source's.
    /// </summary>
    private CProcessEventLevel m_EventLevel = new CProcessEventLevel ();
    private CProcessAspect   m_Aspect     = null;

    // Constructor
    private CProcessEvent () : base ( "$Empty$" )
    {
      m_Aspect  = null;
    }

    /// <summary>
    /// The base name is the name without its prefix, e.g. "CAI_Motor" becomes "Motor", while the
    /// aspect keeps the full name.
    /// </summary>
    public CProcessEvent ( string name ) : base ( MakeEventType ( name ) )
    {
      m_Aspect = new CProcessAspect ( name );
    }

    protected CProcessEvent ( CProcessEvent prcEvent ) : base ( prcEvent )
    {
      m_Aspect = prcEvent.m_Aspect;
    }

    /// <summary>
    /// Returns the address of the tag that tagList.Find locates for the prefix, or empty when no
    /// tag is found or its address is just the prefix itself.
    /// </summary>
    private string GetIndirectAddress ( CProcessTagList tagList )
    {
      int index =  tagList.Find ( m_Praefix );

      if ( index  == -1 ) return string.Empty;

      CProcessTag tag = tagList [ index ];
      string address = tag.Address;

      if ( address != m_Praefix ) return address;
      return string.Empty;
    }

    private CProcessValue Value
    { // Value of tag
      get { return base.Value; }
    }

    public static string MakeEventName ( string eventType )
    {
      return m_Praefix + eventType;
    }

    /// <summary>
    /// Drops as many leading characters as the prefix has, without checking that they are the
    /// prefix.
    /// </summary>
    public static string MakeEventType ( string eventName )
    {
      return eventName.Substring (m_Praefix.Length);
    }

    protected override string DumpValue ()
    { // Dump value of object
      return string.Format ("{0} ({1})", Level.ToString(), base.DumpValue () );
    }

    /// <summary>
    /// Fails and leaves the shared state unchanged when the list is empty.
    /// </summary>
    public static bool SetTagInfo ( CProcessTagList tagList )
    {
      if ( tagList.Count == 0 ) return false;
      m_TagDataType = tagList [ 0 ].DataType;
      m_TagList     = tagList.TagStringList();
      return true;
    }

    /// <summary>
    /// Requires both the prefix and membership in the list stored by SetTagInfo.
    /// </summary>
    public static bool IsEvent ( string tagName )
    {
      if ( ! tagName.StartsWith ( m_Praefix ) ) return false;
      CDelimitList tags = new CDelimitList ( m_TagList );
      return tags.Find ( tagName ) != -1;
    }

    /// <summary>
    /// The trigger goes to the aspect; the base tag is called with null and false.
    /// </summary>
    internal override void Register ( CProcessTrigger trigger, bool isRegister )
    {
      m_Aspect.Register ( trigger );
      base.Register ( null, false );
    }

    internal override bool Deregister ( CProcessTrigger trigger, bool isDeregister )
    {
      m_Aspect.Deregister ( trigger );
      return base.Deregister ( null, false );
    }

    /// <summary>
    /// Only a triggered event counts as a change on the read order; otherwise nothing is read.
    /// </summary>
    internal override bool Read ( CProcessOrder readOrder, CProcessHistoryProvider provider )
    {
      if ( ! IsTrigger ) return false;
      readOrder.IncChanged ();
      return true;
    }

    public static TypeCode DataType
    {
      get { return m_TagDataType; }
    }

    public CProcessAspect Aspect
    {
      get { return m_Aspect; }
    }

    public CProcessValue Level
    {
      get
      {
        CProcessEventLevel.eEventLevel level = m_EventLevel.Level;
        // The level enum is stored as a long in a value of the shared data type.
        return new CProcessValue ((long) level, DataType);
      }
    }

    public string EventType
    {
      get { return base.Name; }
    }

    /// <summary>
    /// Only an address equal to the bare prefix is indirect; any other address counts as already
    /// resolved and returns true.
    /// </summary>
    public bool ResolveIndirect ( CProcessTagList tagList )
    {
      if ( m_Address == m_Praefix )
      {
        string address = GetIndirectAddress ( tagList );
        if ( address == string.Empty ) return false;

        // Aspect, name and address are all switched to the found address, then the aspect's tags
        // are hooked to event sources with no sink.
        m_Aspect.Replace ( MakeEventName ( address ) );
        m_Name    =  address;
        m_Address += address;
        RegisterSink ( null );
      }
      return true;
    }

    public bool RegisterSink ( IProcessEventSink eventSink )
    {
      CProcessTagList tagList = m_Aspect.Tags;

      for ( int index = 0; index < tagList.Count; index ++ )
      {
        CProcessTag tag = tagList [ index ];
        CProcessEventSource source = tag.RegisterEventSink ( eventSink );
        // Each source records the first character of the event type, which CProcessEventSource
        // later keeps in its type list.
        source.AddType ( EventType [0] );
      }
      return true;
    }

    public bool AddTags ( CProcessAspectDesc aspectDesc, CProcessTagList tagList )
    { // Add aspect to event tag
      // Returns false at once if the aspect rejects the tags; otherwise mode, value and address
      // are set even when a type mismatch makes the result false.
      if ( ! m_Aspect.AddTags ( Name, aspectDesc, tagList ) ) return false;

      Mode = CProcessTag.eMode.ptmReadable;

      CProcessTagList aspectTags = m_Aspect.Tags;

      bool equalType = true;

      for ( int index = 0; index < aspectTags.Count; index ++ )
      {
        CProcessTag tag = aspectTags [ index ];

        // A missing tag or one whose type differs from the shared data type marks the event as
        // mixed-type.
        if ( tag == null || tag.DataType != m_TagDataType ) equalType = false;
      }

      m_Value   = new CProcessValue ( m_TagDataType );
      m_Address = Name;

      return equalType;
    }

    //
    // Fault analysis
    //

    public void InitFaultAnalysis ()
    {
      // Stops at the first aspect tag whose value reads as byte 1 and starts the level as coming;
      // if none does, the level is left as it was.
      CProcessTagList tagList = m_Aspect.Tags;

      for ( int index = 0; index < tagList.Count; index ++ )
      {
        CProcessTag tag = tagList [ index ];
        CProcessValue value = tag.Value;

        byte val = 0;
        value.GetValue ( ref val );

        if ( val == 1 )
        {
          m_EventLevel.InitAsComing ();
          return;
        }
      }
    }

    public void Reset ()
    {
      m_EventLevel.Reset ();
      m_State.Set ( (uint) CProcessObject.eState.isEvent );
    }

    public void Trigger ( bool coming, bool quit )
    {
      m_EventLevel.Trigger ( coming, quit );
      m_State.Set ( (uint) CProcessObject.eState.isEvent );
    }

    public void JoinTags ()
    {
      // The joined value is the OR of every aspect tag value, starting from null.
      m_Value.SetNull ();

      CProcessTagList tagList = m_Aspect.Tags;

      for ( int index = 0; index < tagList.Count; index ++ )
      {
        CProcessTag tag = tagList [ index ];
        m_Value.Or ( tag.Value );
      }
    }

    // IProcessObject

    public override eClass Class
    {
      get { return eClass.tcEvent; }
    }

    public override void Trigger 
      ( 
        CProcessKey blockKey, 
        CProcessTriggerOrder order 
      )
    { // Event is signaled 
      // IsTrigger is read before the isEvent flag is cleared, so the aspect sees the state as it
      // was at entry.
      bool trigger = IsTrigger;

      if ( trigger ) m_State.Reset ( (uint) CProcessObject.eState.isEvent );
      m_Aspect.Trigger ( blockKey, order, trigger );
    }

    // ICloneSource

    public override string Name
    {
      get { return m_Aspect.Name; }
    }

    public override ICloneSource SelfClone ( ICloneProvider provider )
    {
      return new CProcessEvent ( this );
    }
  };
}
