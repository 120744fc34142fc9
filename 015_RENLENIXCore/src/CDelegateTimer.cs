using System;
using System.Threading;
using System.Collections;
using System.Timers;
using System.Windows.Forms;

namespace RENLENIX.Core
{
  /// <summary>
  /// This class can handle some elapsed delegates.
  /// </summary>
  public class CDelegateTimer : System.Timers.Timer
  {
    #region Delegates
    public delegate void ElapsedDelegate(object source, ElapsedEventArgs e);    
    #endregion Delegates

    #region Fields
    private Hashtable m_ElapsedDelegates			=null;
    private long m_ElapsedTimes = 0;

    private bool m_disposed= false;
    private bool m_Started  = false;
    #endregion Fields

    #region Constructor & Destructor
    
    public CDelegateTimer(double interval)
      : base(interval)
    {
      base.AutoReset = false;
      base.Elapsed += new ElapsedEventHandler(OnElapsed);
      m_ElapsedDelegates= new Hashtable();
    }
    #endregion Constructor & Destructor

    #region Public Methods
    
    /// <summary>
    /// This method adds a new elapsed delegate to the hashtable.
    /// </summary>
    /// <param name="key">Key is used as a identifier for the delegate.</param>
    /// <param name="method">Method will be added to the internal hashtable. It will be called, when the timer has elapsed.</param>
    public virtual void AddElapsedDelegate(string key, System.Delegate method)
    {
      lock(m_ElapsedDelegates)
      {
        m_ElapsedDelegates.Add(key, method);
      }
    }
    /// <summary>
    /// This method removes a delegate with an existing key from the hashtable.
    /// </summary>
    /// <param name="key">Key is used as a identifier for the delegate.</param>
    public void RemoveElapsedDelegate(string key)
    {
      lock(m_ElapsedDelegates)
      {
        if (m_ElapsedDelegates == null)
        {
          return;
        }

        m_ElapsedDelegates.Remove(key);
      }
    }
    /// <summary>
    /// It Returns true, when the key already exists in the hashtable, otherwise false.
    /// </summary>
    /// <param name="key">Key is used as identifier for the delegate.</param>
    /// <returns>True or False</returns>
    public bool ContainsElapsedDelegate(string key)
    {
      lock(m_ElapsedDelegates)
      {
        if (m_ElapsedDelegates == null)
        {
          return false;
        }

        return m_ElapsedDelegates.Contains (key);
      }
    }
    /// <summary>
    /// This method removes all delegates out of the hashtable.
    /// </summary>
    public void RemoveAllElapsedDelegate()
    {
      lock(m_ElapsedDelegates)
      {
        if (m_ElapsedDelegates == null)
        {
          return;
        }

        m_ElapsedDelegates.Clear();
      }
    }
    /// <summary>
    /// It returns the counts of the delegates.
    /// </summary>
    public int CountElapsedDelegate
    {
      get
      {
        lock(m_ElapsedDelegates)
        {
          if (m_ElapsedDelegates == null)
          {
            return 0;
          }

          return m_ElapsedDelegates.Count;
        }
      }
    }
    /// <summary>
    /// It returns the times of this timer has elapsed.
    /// </summary>
    public long ElapsedTimes
    {
      get
      {
        return m_ElapsedTimes;
      }
    }
    /// <summary>
    /// Start this timer.
    /// </summary>
    public new void Start()
    {
      lock(m_ElapsedDelegates)
      {
        if (!Enabled)
        {
          base.Start();
          m_Started= true;
        }
      }
    }
    /// <summary>
    /// This method starts the timer with a interval. 
    /// </summary>
    /// <param name="interval">It presents the interval time till a event is raised.</param>
    public void Start(double interval)
    {
      lock(m_ElapsedDelegates)
      {
        if (!Enabled)
        {
          base.Interval = interval;
          base.Start();
          m_Started= true;
        }
      }
    }
    /// <summary>
    /// This method stops the timer.
    /// </summary>
    public new void Stop()
    {
      lock(m_ElapsedDelegates)
      {
        if (Enabled)          
        {
          base.Stop();
          m_Started= false;
        }
      }
    }
    /// <summary>
    /// This method gets or sets the status of the timer.
    /// </summary>
    public new bool Enabled
    {
      get
      {
        return base.Enabled;
      }
      set
      {
        base.Enabled= value;
        m_Started= value;
      }
    }
    #endregion Public Methods
    #region Protected Methods
    /// <summary>
    /// This method counts the elapse of a started timer and then calls all registered delegates.
    /// </summary>
    /// <param name="source">Source</param>
    /// <param name="e">ElapsedEventArgs-Parameter</param>
    protected virtual void OnElapsed(object source, ElapsedEventArgs e)
    {
      System.Delegate[] elapsedDelegates;
      lock(m_ElapsedDelegates)
      { 
        if (!m_Started )
        {
          return;
        }

        m_Started= false;

        if (m_ElapsedTimes >= long.MaxValue)
        {
          m_ElapsedTimes = 0;
        }
        m_ElapsedTimes++;

        if (m_ElapsedDelegates == null)
        {
          return;
        }

        if (m_ElapsedDelegates.Count == 0)
        {
          return;
        }
        
        elapsedDelegates= new System.Delegate[m_ElapsedDelegates.Count];
        m_ElapsedDelegates.Values.CopyTo(elapsedDelegates, 0);
      } 

      try
      {
        foreach (System.Delegate ed in elapsedDelegates)
        {
          ed.DynamicInvoke(source, e);
        }
      }
      catch (Exception ex)
      {
        MessageBox.Show(ex.ToString());
      }         
    }

    protected override void Dispose(bool disposing)
    {
      if (!m_disposed)
      {
        try
        {
          if (disposing)
          {
            lock (m_ElapsedDelegates)
            {
              m_ElapsedDelegates.Clear();
              m_ElapsedDelegates = null;
              base.Elapsed -= new ElapsedEventHandler(OnElapsed);
            }
          }
          m_disposed = true;
        }
        finally
        {
          base.Dispose(disposing);         
        }
      }

    }
    #endregion Protected Methods
  }
}
