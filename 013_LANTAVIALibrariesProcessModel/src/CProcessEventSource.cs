/*
 * Connects a tag to an event sink, filtering incoming event classes by the bit mask in Class.
 * TriggerSink turns the position of the highest set bit of the event class into one character of a
 * fixed table and passes it to the sink as the event type. The type list collects characters added
 * by events, and the text list holds the going and coming texts.
 */
namespace LANTAVIA.Libraries.ProcessModel
{
  using System;
  using LANTAVIA.Libraries.Core;

  [Serializable]
  public class CProcessEventSource
  {
    private static readonly char[] cEventTypes = "_EAWTOLFMI__C__S_D_G_P".ToCharArray ();

    private uint   m_Class    = 0;
    private string m_TypeList = "";
    private string m_Textlist = "";

    private IProcessEventSink m_Sink = null;

    public CProcessEventSource ()
    {
    }

    public void AddType ( char type )
    {
      m_TypeList += type;
    }

    public void RegisterSink ( IProcessEventSink sink )
    {
      m_Sink = sink;
    }

    public void ResetSink ()
    {
      if ( m_Sink != null ) m_Sink.Reset ();
    }

    public void TriggerSink ( uint eventClass, bool isComing, bool isQuit )
    {
      if ( m_Sink == null ) return;

      // Classes sharing no bit with the mask are dropped, so eventClass is nonzero below.
      if ( ( eventClass & m_Class )  == 0 ) return;

      int index = 0;

      // The index becomes the bit length of the class, e.g. 8 (binary 1000) gives 4; indexes past
      // the table fall back to entry 0.
      for ( index = 0; eventClass != 0; eventClass >>= 1, index ++ );

      char type = index < cEventTypes.Length ? cEventTypes [ index ] : cEventTypes [ 0 ];
      m_Sink.Trigger ( type.ToString (), isComing, isQuit );
    }

    public uint Class
    {
      get { return m_Class; }
      set { m_Class = value; }
    }

    public string TypeList
    {
      get { return m_TypeList; }
    }

    public string GetText ( bool isComing )
    {
      CDelimitList list = new CDelimitList ( m_Textlist );

      // Entry 1 of the text list is the coming text, entry 0 the going text.
      if ( isComing ) return list.GetAt(1);
      return list.GetAt(0);
    }

    public string Textlist
    {
      get { return m_Textlist; }
      set { m_Textlist = value; }
    }

    public string Group
    {
      get 
      { 
        if ( m_Sink != null ) return m_Sink.Group;
        return string.Empty;
      }
    }
  };
}
