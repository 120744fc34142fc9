/*
 * Memoizes clones so each original maps to one clone per provider. CCloneProxy wraps plain objects
 * so they can act as ICloneSource. CCloneProvider keeps, for each runtime type of source, a table
 * from original to clone, and fills it by calling SelfClone when an original is not found. A
 * separate in-progress table lets a source still being cloned be reached again during recursion,
 * and then the partial clone is resumed and returned instead of a fresh copy.
 */
using System;
using System.Collections;

namespace LANTAVIA.Libraries.Core
{
  public class CCloneProxy : ICloneSource
  {
    #region ctor
    private CCloneProxy()
    {
    }
    private CCloneProxy(object source, eState state)
    {
      m_Object = source;
      m_State = state;
    }
    protected CCloneProxy(object original)
      : this(original, eState.ccOrignal)
    {
    }
    public CCloneProxy(ICloneable original)
      : this(original, eState.ccClonable)
    {
    }
    #endregion

    public object m_Object = null;

    /// <summary>
    /// ccOrignal wraps an object that cannot clone itself, ccClonable one whose ICloneable.Clone is
    /// used, and ccClone marks a clone that has been produced.
    /// </summary>
    private enum eState
    {
      ccUndef = 0,
      ccOrignal,
      ccClonable,
      ccClone
    }
    private eState m_State = eState.ccUndef;

    /// <summary>
    /// Returns null when the clone's runtime type differs from the wrapped object's;
    /// CCloneProvider's Register then gets a null clone and returns false.
    /// </summary>
    protected CCloneProxy AttachClone(object clone)
    {
      if (clone.GetType() == m_Object.GetType())
        return new CCloneProxy(clone, eState.ccClone);
      return null;
    }

    public static bool Register(ICloneProvider provider, object original, object clone)
    {
      if ((provider == null) || (original == null) || (clone == null))
        return false;
      CCloneProxy origin = new CCloneProxy(original);
      return provider.Register(origin, origin.AttachClone(clone));
    }
    /// <summary>
    /// An object without ICloneable gets a proxy whose SelfClone returns null, so it yields a clone
    /// only if Register stored one earlier. With a null provider nothing is cached.
    /// </summary>
    public static object SelfCloneOf(ICloneProvider provider, object original)
    {
      if (original == null)
        return null;
      CCloneProxy origin = (original is ICloneable) ? new CCloneProxy((ICloneable)original) : new CCloneProxy(original);
      CCloneProxy clone = (CCloneProxy)CCloneProvider.SelfCloneOf(provider, origin);
      if (clone != null)
        return clone.m_Object;
      return null;
    }

    public override int GetHashCode()
    {
      if (m_Object != null)
        return m_Object.GetHashCode();
      return base.GetHashCode();
    }
    /// <summary>
    /// Equality and hashing follow the wrapped object by reference, so separate proxies for one
    /// object find the same hashtable entry.
    /// </summary>
    public override bool Equals(object obj)
    {
      if ((m_Object == null) || (obj == null))
        return base.Equals(obj);
      return (m_Object == ((CCloneProxy)obj).m_Object);
    }

    #region ICloneSource
    ICloneSource ICloneSource.SelfClone(ICloneProvider provider)
    {
      if (m_State == eState.ccClonable)
        return new CCloneProxy(((ICloneable)m_Object).Clone(), eState.ccClone);
      return null;
    }

    bool ICloneSource.Resume(ICloneReEntryPoint reEntryPoint, ICloneSource original, ICloneProvider provider)
    {
      return false;
    }
    #endregion
  }

  public class CCloneProvider : ICloneProvider
  {
    #region Members
    /// <summary>
    /// Maps each Type to a Hashtable from original to clone.
    /// </summary>
    private Hashtable m_ClonedTypes = new Hashtable();
    private Hashtable m_CloneInProgress = new Hashtable();
    #endregion

    #region ctor
    public CCloneProvider()
    {
    }
    #endregion

    #region CCloneProvider Members
    /// <summary>
    /// All proxies share the CCloneProxy table, since the key is the source's runtime type.
    /// </summary>
    protected Hashtable GetTypeTable(ICloneSource original, bool create)
    {
      if (original == null)
        return null;

      Type objType = original.GetType();

      if (m_ClonedTypes.ContainsKey(objType))
        return (Hashtable)m_ClonedTypes[objType];

      if (create == false)
        return null;

      Hashtable table = new Hashtable();
      m_ClonedTypes.Add(objType, table);

      return table;
    }
    /// <summary>
    /// Returns the stored clone, or calls SelfClone with this provider and stores a non-null
    /// result. Any exception, including one from ICloneable.Clone, gives null.
    /// </summary>
    protected ICloneSource SelfCloneOf(Hashtable clonedObjects, ICloneSource original)
    {
      try
      {
        if (clonedObjects == null)
          return null;

        ICloneSource clone = null;
        if ((clonedObjects.Count != 0) && (clonedObjects.ContainsKey(original)))
          clone = (ICloneSource)clonedObjects[original];
        else
        {
          clone = original.SelfClone(this);
          if (clone != null)
            clonedObjects.Add(original, clone);
        }

        return clone;
      }
      catch (Exception)
      {
      }
      return null;
    }

    private struct TInProgress
    {
      public ICloneSource clone;
      public ICloneReEntryPoint reEntryPoint;

      public TInProgress(ICloneSource clone, ICloneReEntryPoint reEntryPoint)
      {
        this.clone = clone;
        this.reEntryPoint = reEntryPoint;
      }
    }
    #endregion

    #region Static Methods
    public static ICloneSource SelfCloneOf(ICloneProvider provider, ICloneSource original)
    {
      if (original == null)
        return null;

      if (provider != null)
        return provider.SelfCloneOf(original);

      return original.SelfClone(null);
    }
    #endregion

    #region ICloneProvider Members
    /// <summary>
    /// Returns NULL when the original is unknown, TRUE when it maps to another object, and FALSE
    /// when it was registered as its own clone.
    /// </summary>
    CTriState ICloneProvider.IsCloned(ICloneSource original)
    {
      Hashtable table = GetTypeTable(original, false);
      if ((table == null) || (!table.ContainsKey(original)))
        return CTriState.NULL;
      ICloneSource clone = (ICloneSource)table[original];
      if (original != (object)clone)
        return CTriState.TRUE;
      return CTriState.FALSE;
    }

    /// <summary>
    /// The first registration for an original wins; later ones return false.
    /// </summary>
    bool ICloneProvider.Register(ICloneSource original, ICloneSource clone)
    {
      if ((original == null) || (clone == null))
        return false;

      Hashtable table = GetTypeTable(original, true);
      if ((table.Count != 0) && (table.ContainsKey(original)))
        return false;
      table.Add(original, clone);

      return true;
    }

    ICloneSource ICloneProvider.SelfCloneOf(ICloneSource original)
    {
      if (original == null)
        return null;

      // An in-progress entry takes precedence over the cache: Resume is called with the stored
      // re-entry point, and the partial clone is returned whatever Resume reports.
      if (m_CloneInProgress.Contains(original))
      {
        TInProgress inProgress = (TInProgress)m_CloneInProgress[original];
        ICloneSource incomplete = inProgress.clone;
        incomplete.Resume(inProgress.reEntryPoint, original, this);
        return incomplete;
      }

      Hashtable table = GetTypeTable(original, true);

      return SelfCloneOf(table, original);
    }

    /// <summary>
    /// Duplicate originals are rejected. Until DeregisterInProgress removes the entry, SelfCloneOf
    /// returns the partial clone; after that, lookups use the per-type table, which is filled once
    /// SelfClone returns.
    /// </summary>
    bool ICloneProvider.RegisterInProgress(ICloneSource original, ICloneSource clone, ICloneReEntryPoint reEntryPoint)
    {
      if ((original == null) || (clone == null))
        return false;

      if ((m_CloneInProgress.Count != 0) && (m_CloneInProgress.ContainsKey(original)))
        return false;
      m_CloneInProgress.Add(original, new TInProgress(clone, reEntryPoint));

      return true;
    }
    bool ICloneProvider.DeregisterInProgress(ICloneSource original)
    {
      if (original == null)
        return false;

      if (!m_CloneInProgress.ContainsKey(original))
        return false;
      m_CloneInProgress.Remove(original);

      return true;
    }
    #endregion
  }
}
