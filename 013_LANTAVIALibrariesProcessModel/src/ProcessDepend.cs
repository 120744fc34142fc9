/*
 * Models values that depend on one another as chains of dependence objects. Each object names its
 * successor through GetDepend. Resolve follows the chain until it reaches an object with no
 * successor, and that terminal object supplies the value through GetValue, which is then checked
 * against the starting object's allowed data types. A visited bit in each object detects cycles
 * during a walk, and error codes plus a readable trace come back to be either logged or wrapped in
 * an error-trace object. Controlling objects keep lists of the objects that depend on them so
 * change and clone notices spread forward, and lists, arrays and clone helpers copy these graphs
 * through the shared clone provider.
 */
using System;
using System.Collections;

using LANTAVIA.Libraries.Core;
using LANTAVIA.Libraries.EventLog;

namespace LANTAVIA.Libraries.ProcessModel
{
    #region CCloneDependProvider implementation
    public class CCloneDependProvider : LANTAVIA.Libraries.Core.CCloneProvider
    {
        /// <summary>
        /// Casts the generic clone result, so a result that is not a CProcessDepend throws
        /// InvalidCastException.
        /// </summary>
        public static CProcessDepend SelfCloneOf(LANTAVIA.Libraries.Core.ICloneProvider provider, CProcessDepend original)
        {
            return (CProcessDepend)LANTAVIA.Libraries.Core.CCloneProvider.SelfCloneOf(provider, original);
        }
    }
    #endregion

    #region CProcessDepend class
    public class CProcessDepend : ICloneSource
    {
      // protected types
        protected internal enum eError
        {
            /// <summary>
            /// These values index m_ErrorMessages, so the order here must match the order of that
            /// array.
            /// </summary>
            pdeNoError    = 0,
            pdeUnresolved = 1,
            pdeTerminal   = 2,
            pdeCycle      = 3
        }
      // constructor
        protected CProcessDepend() {}
        protected CProcessDepend(TypeCode dataType)              { m_DataTypes = new TypeCode[] { dataType }; }
        protected CProcessDepend(TypeCode[] dataTypes)           { m_DataTypes = dataTypes;                   }
        protected CProcessDepend(CProcessDepend depend)          { m_DataTypes = depend.m_DataTypes;          }

      // public interface
        private CProcessDepend Resolve(CProcessDepend precDepend, CProcessValue[] argValues, CProcessDependList dependTrace, ref CProcessDepend succDepend)
                            {
                                string sErrorTrace  = string.Empty;
                                CProcessDepend depend = Resolve(precDepend, argValues, dependTrace, ref succDepend, ref sErrorTrace);
                                // Entry-point handling of a failed resolve. An error-trace wrapper
                                // is first unwrapped to the object that failed. If the resolve
                                // started at this object or had no predecessor, the failure is
                                // logged and the failing object is returned. Otherwise the failing
                                // object is returned wrapped together with its trace.
                                if (!depend.IsValid)
                                {
                                    if (depend is CErrorTraceDepend)
                                        depend = depend.GetDepend(null);

                                    if (precDepend == this || precDepend == null)
                                        HandleError(depend, sErrorTrace);
                                    else
                                        return new CErrorTraceDepend(depend, sErrorTrace);
                                }

                                return depend;
                            }

        protected internal  void HandleError(CProcessDepend errorDepend, string errorTrace) 
                            {
                                // The logged message is the error description, then the failing
                                // type's name, then the trace path.
                                string szTypeName   = errorDepend.GetType ().ToString();

                                string szErrorDesc  = m_ErrorMessages[(int)errorDepend.m_Error];
                                string szMessage    = string.Format("{0} {1}: {2}", szErrorDesc, szTypeName, errorTrace); 
                                CTraceLog.TraceError(szMessage);
                            } 

        /// <summary>
        /// When no data types are set, every type is accepted.
        /// </summary>
        protected internal  virtual  bool 
                            IsValidType(TypeCode dataType)
                            { return m_DataTypes == null || Array.IndexOf(m_DataTypes, dataType) != -1; }

        /// <summary>
        /// Base objects control nothing, so change and clone notices stop here.
        /// </summary>
        protected internal  virtual  
        CProcessDependList 
                            ControlledDepends
                            {
                                get { return null; }
                            }

        /// <summary>
        /// Walks the chain recursively and returns the terminal object, or the object where the
        /// walk failed. Example A → B → A: A marks itself visited and resolves B, and B resolves A.
        /// A is already visited, so its error becomes pdeCycle and A is returned. B's result
        /// differs from B, so B clears its own error and prefixes its name to the trace. A keeps
        /// pdeCycle, and the trace reads A, B, the cycle mark, then A.
        /// </summary>
        protected            CProcessDepend Resolve(CProcessDepend precDepend, CProcessValue[] argValues, CProcessDependList dependTrace, ref CProcessDepend succDepend, ref string errorTrace)
                            {
                                bool bVisited      = m_State.IsSet((int)eState.pdVisited);
                                if (bVisited)
                                {
                                    m_Error = eError.pdeCycle;
                                    // Returning here without recursing ends the walk. The outer
                                    // call that set the visited bit clears it.
                                    errorTrace = cCycle + Name;
                                    return this;
                                }

                                bool bClone        = m_State.IsSet((int)eState.pdClone) && dependTrace == null && succDepend == null;
                                // pdResolved stays set until NotifyChange clears it, while
                                // pdVisited is cleared again before this method returns.
                                m_State.Set(   (int)eState.pdResolved);
                                m_State.Set(   (int)eState.pdVisited);

                                CProcessDepend depend     = this;

                                try
                                {
                                    CProcessDepend curDepend = GetDepend(this);
                                    if (curDepend != null)
                                    {
                                        // Only a valid successor is followed. An invalid one, such
                                        // as CInvalidDepend.Exemplar, becomes the result, and the
                                        // trace ends with its value text, or with -# when that
                                        // text is empty.
                                        if (curDepend.IsValid)
                                        {
                                            depend = curDepend.Resolve(this, argValues, dependTrace, ref succDepend, ref errorTrace);
                                            // Names are prefixed while the recursion unwinds, so
                                            // the trace runs from the starting object to the point
                                            // of failure.
                                            if (!depend.IsValid)
                                                errorTrace = Name + CProcessDepend.cSeparator + errorTrace;
                                        }
                                        else
                                        {
                                            depend = curDepend;
                                            string szValue = curDepend.Value.ToString();
                                            if (szValue == string.Empty)
                                                szValue = cTerminal;

                                            errorTrace = Name + CProcessDepend.cSeparator + szValue;
                                        }
                                    }

                                    // Each object adds itself only after its successor has done
                                    // so, so the list runs from the terminal object back to the
                                    // starting one.
                                    if (dependTrace != null)
                                        dependTrace.Add(this);
                                    
                                    // Without cloning, each level overwrites succDepend with
                                    // itself while unwinding, so the caller ends up with the
                                    // object the resolve started from.
                                    if (bClone) 
                                      { succDepend = (CProcessDepend)succDepend.SelfClone(null); m_State.Reset((int)eState.pdClone); }
                                    else
                                        succDepend = this;

                                    // This object's error is cleared if it forwarded to another
                                    // object, or if it is a terminal other than CInvalidDepend.
                                    // Any remaining error then travels in the returned object.
                                    // CInvalidDepend keeps pdeUnresolved even when it is resolved
                                    // directly.
                                    if ((depend != this) || ((curDepend == null) && !(this is CInvalidDepend)))
                                        m_Error = eError.pdeNoError;
                                }
                                catch (Exception)
                                {
                                    // An exception anywhere in the walk marks this object
                                    // unresolved with the trace ??, and the method returns
                                    // whatever result had been reached.
                                    errorTrace = cUnkown;
                                    m_Error    = eError.pdeUnresolved;
                                }

                                // The visited bit is cleared after every walk, failed ones
                                // included, so the next resolve does not report a false cycle.
                                m_State .Reset((int)eState.pdVisited);
                                return depend;
                            }

        protected                       CProcessDepend  Resolve(CProcessDepend precDepend, CProcessValue[] argValues)   
                             { 
                                 // Passing CInvalidDepend.Exemplar rather than null as succDepend,
                                 // together with a null trace list, keeps the clone branch from
                                 // running.
                                 CProcessDepend succDepend = CInvalidDepend.Exemplar;
                                 return Resolve(precDepend, argValues, null, ref succDepend);  
                             }
 
        protected                       CProcessValue   GetValue()                                         
                             { 
                                 return GetValue(null);
                             }

        protected       TypeCode[]      DataTypes       { get { return m_DataTypes; } }
        protected virtual  CProcessDepend   GetDepend(CProcessDepend precDepend){ return null; }
        protected virtual  CProcessValue    GetValue (CProcessValue[] argValues){ return CProcessValue.Empty;}

        /// <summary>
        /// Aspect 0 appends this object's name, with a separator first if the list already has
        /// text. Other aspects add nothing in the base class.
        /// </summary>
        protected virtual  void AddDependName(int aspect, ref string list)
        {
            switch (aspect)
            {
              case 0:  // Full trace
                if (list != string.Empty)
                    list += cSeparator;
                list += Name;
                return;
            }
        }

        /// <summary>
        /// True when GetDepend yields no successor, meaning this object is a terminal.
        /// </summary>
        public            bool            IsIndepend  { get { return GetDepend(this) == null;  } }
        /// <summary>
        /// The base GetCondition returns CInvalidDepend.Exemplar, so this is false unless an
        /// override returns this object, or this object is that exemplar.
        /// </summary>
        public            bool            IsConditional { get { return GetCondition(null) == this; } }

        /// <summary>
        /// Clears the resolved bit here and, depth first, on every object registered as controlled.
        /// </summary>
        public            void          NotifyChange(IProcessDependController controller)
                          { 
                              m_State.Reset((int)eState.pdResolved); 
                              CProcessDependList controlledDepends = ControlledDepends;
                              if (controlledDepends != null)
                                  controlledDepends.NotifyChange(controller);
                          }

        /// <summary>
        /// Sets the clone bit here and on every controlled object.
        /// </summary>
        public            void          NotifyClone(IProcessDependController controller)
                          { 
                              m_State.Set((int)eState.pdClone      ); 
                              CProcessDependList controlledDepends = ControlledDepends;
                              if (controlledDepends != null)
                                  controlledDepends.NotifyClone(controller);
                          }

        public            CProcessDepend  Resolve     (CProcessDepend precDepend)
                          { 
                              return Resolve(precDepend, null);
                          }

        public            CProcessDepend  Resolve     (CProcessDepend precDepend, ref CProcessDepend clonedDepend)  
                          { 
                              CProcessDepend depend = CInvalidDepend.Exemplar;
                              CProcessDepend result = Resolve(precDepend, null, null, ref depend);
                              // clonedDepend is null unless the resolve produced a copy distinct
                              // from this object.
                              clonedDepend = (depend == this) ? null : depend;
                              return result;
                          }

        public            CProcessDependList 
                          ResolvedTrace(CProcessDepend precDepend)
                          { 
                              // The list receives every object on the chain. succDepend starts as
                              // null here, but the non-null list still keeps the clone branch off.
                              CProcessDependList dependList = new CProcessDependList();
                              CProcessDepend succDepend = null;
                              Resolve(precDepend, null, dependList, ref succDepend);
                              return dependList;
                          }


        public            string          ValueIfString 
                          { 
                              get 
                              { 
                                  CProcessValue prcValue = Value;
                                  // A value that is not a string gives an empty string, and so
                                  // does a failed resolve.
                                  return prcValue.IsString ? prcValue.ToString() : string.Empty; 
                              } 
                          }

        public   CProcessValue       Value             { get { return ResolvedValue(null); } }

        /// <summary>
        /// Resolves from this object, asks the terminal for its value, and accepts the value only
        /// if this object's data types allow it. Example: an object limited to Int32 whose chain
        /// ends in a string constant gets a String value and returns CProcessValue.Empty. An
        /// invalid chain or an exception also gives Empty.
        /// </summary>
        public   CProcessValue       ResolvedValue(CProcessValue[] argValues)  
        { 
            try
            {
                CProcessDepend resolvedDepend = Resolve(this, argValues);
                if (resolvedDepend.IsValid)
                {
                    CProcessValue resolvedValue = resolvedDepend.GetValue(argValues);
                    if (IsValidType(resolvedValue.DataType))
                        return resolvedValue;
                }
            }
            catch (System.Exception)
            {
            }

            return CProcessValue.Empty;
        }

        /// <summary>
        /// Builds a readable path without resolving any values. Example: for A → B → C with C
        /// terminal and aspect 0, the result is A &gt; B &gt; C-#. Revisiting an object appends the
        /// cycle mark and its name, then stops.
        /// </summary>
        public  void       GetDependNameList(int aspect, ref string list)
        {
            bool visited = m_State.IsSet((int)eState.pdVisited);
            if (visited)
            {
               list += cCycle + Name;
               return;
            }

            AddDependName(aspect, ref list);
            m_State.Set((int)eState.pdVisited);

            // An exception from a successor appends ?? to whatever text has been built so far.
            try
            {
                CProcessDepend controllingDepend = GetDepend(this);
                if (controllingDepend != null)
                    controllingDepend.GetDependNameList(aspect, ref list);
                else
                    list += cTerminal;
            }
            catch(System.Exception)
            {
                list += cUnkown;
            }

            m_State.Reset((int)eState.pdVisited);
        }

        public  bool       IsValid           { get { return m_Error == eError.pdeNoError; } }
        public  virtual string       Name              { get { return this.GetType().ToString(); } }
        public  virtual CProcessValue       RawValue          { get { return Value; } }

        public  virtual bool        IsResolved        { get { return m_State.IsSet((int)eState.pdResolved); } }
        
        public  virtual  CProcessDepend 
                                    GetCondition      (CProcessValue[] condArgs)              
                                    { return CInvalidDepend.Exemplar; }

        public  virtual bool        AddControledDepend(CProcessDepend depend)                 
                                    { return false; }

        /// <summary>
        /// Indexed by eError. HandleError only receives invalid objects, so slot 0 is never used in
        /// a message.
        /// </summary>
        static string[] m_ErrorMessages =
            new string[]  {string.Empty, "Unresolved dependence", "GetValue not overwritten", "Cyclical dependence found"};

        /// <summary>
        /// Printing resolves the chain, so any error in the chain is logged as a side effect.
        /// </summary>
        public override string ToString() { return Value.ToString(); }

        /// <summary>
        /// Base objects are shared, not copied, when a graph is cloned. Classes that hold links
        /// override this.
        /// </summary>
        public virtual LANTAVIA.Libraries.Core.ICloneSource 
               SelfClone     (LANTAVIA.Libraries.Core.ICloneProvider provider) { return this; }

        bool LANTAVIA.Libraries.Core.ICloneSource.
        Resume               (
                              LANTAVIA.Libraries.Core.ICloneReEntryPoint reEntryPoint,
                              LANTAVIA.Libraries.Core.ICloneSource      original,
                              LANTAVIA.Libraries.Core.ICloneProvider    provider
                             ) { return false; }

      // private Members
        private const string   cSeparator = " > ";
        /// <summary>
        /// Trace markers: the separator goes between names, the cycle mark goes before a repeated
        /// name, -# ends a terminal, and ?? follows an exception.
        /// </summary>
        private const string   cCycle     = " >< ";
        private const string   cTerminal  = "-#";
        private const string   cUnkown    = "??";
       
        /// <summary>
        /// Bit positions within m_State.
        /// </summary>
        private       enum eState { pdResolved = 0, pdVisited = 1, pdClone = 2 }
        private CBitmask          m_State     = new CBitmask ();

        /// <summary>
        /// Null means there is no type restriction.
        /// </summary>
        private TypeCode[]        m_DataTypes     = null;

        /// <summary>
        /// Subclasses can set this, which lets sentinels and error wrappers start out invalid.
        /// </summary>
        protected internal eError m_Error         = eError.pdeNoError;  
    }
    #endregion

    #region CNullDepend class implementation
    /// <summary>
    /// A shared, valid terminal with an empty value. List and array lookups return it when nothing
    /// matches, so callers need no null check.
    /// </summary>
    public class CNullDepend : CProcessDepend
    {
        private CNullDepend() {}

        protected override CProcessValue GetValue(CProcessValue[] argValues)
        {
            return CProcessValue.Empty;
        }

        public static CProcessDepend Exemplar
        {
            get
            {
                if (m_Exemplar == null)
                    m_Exemplar = new CNullDepend();

                return m_Exemplar;
            }
        }

        private   static  CNullDepend m_Exemplar = null;
    }
    #endregion

    #region CInvalidDepend class implementation
    /// <summary>
    /// A shared sentinel whose error is set at construction, so IsValid is false. Any resolve that
    /// reaches it fails with pdeUnresolved.
    /// </summary>
    public class CInvalidDepend : CProcessDepend
    {
        private CInvalidDepend() 
        {
            m_Error = eError.pdeUnresolved;
        }

        protected override CProcessValue GetValue(CProcessValue[] argValues)
        {
            return CProcessValue.Empty;
        }

        public static CProcessDepend Exemplar
        {
            get
            {
                if (m_Exemplar == null)
                    m_Exemplar = new CInvalidDepend();

                return m_Exemplar;
            }
        }

        private   static  CInvalidDepend m_Exemplar = null;
    }
    #endregion

    #region CIdentDepend class
    /// <summary>
    /// Has no successor, so a resolve that reaches it stops here and uses the base GetValue, which
    /// yields Empty.
    /// </summary>
    public class CIdentDepend : CProcessDepend
    {
        private CIdentDepend()
        {
        }

        protected override CProcessDepend GetDepend(CProcessDepend precDepend)
        {
            return null;
        }
    }
    #endregion

    #region CConstDepend class
    /// <summary>
    /// A terminal whose value is fixed at construction. The int and long overloads both tag the
    /// value as Int32.
    /// </summary>
    public class CConstDepend : CProcessDepend
    {
        public CConstDepend(CVariantValue val)    { m_Value = new CProcessValue(val); }
        public CConstDepend(CProcessValue val)    { m_Value = val.Clone(); }
        public CConstDepend(int val)              { m_Value = new CProcessValue((long)val, TypeCode.Int32 ); }
        public CConstDepend(long val)             { m_Value = new CProcessValue(   val, TypeCode.Int32 ); }
        public CConstDepend(double val)           { m_Value = new CProcessValue(   val, TypeCode.Double); }
        public CConstDepend(string szValue)       { m_Value = new CProcessValue(szValue, TypeCode.String);}

        protected override   CProcessValue GetValue(CProcessValue[] argValues) { return m_Value; }

        /// <summary>
        /// Lookups by name compare against this text: [C] followed by the value.
        /// </summary>
        public override string Name { get { return "[C]" + m_Value; } }

        private CProcessValue m_Value;
    }
    #endregion

    #region CProcessCtrlingDepend class
    /// <summary>
    /// Base class for objects that others depend on. It records those dependents so that
    /// NotifyChange and NotifyClone reach them.
    /// </summary>
    public abstract class CProcessCtrlingDepend : CProcessDepend
    {
      // constructor
        protected CProcessCtrlingDepend() {}

        protected CProcessCtrlingDepend(CProcessCtrlingDepend depend, LANTAVIA.Libraries.Core.ICloneProvider provider)
        : base(depend)
        {
            // The copy gets its own clone of the dependents list, made through the provider.
            m_ControlledDepends = (CProcessDependList)CCloneProvider.SelfCloneOf(provider, depend.m_ControlledDepends);
        }

      // public implementation
        protected internal  override  CProcessDependList 
                            ControlledDepends
                            {
                                get { return m_ControlledDepends; }
                            }

        public              override  bool AddControledDepend(CProcessDepend depend)                 
                            { if (depend == null) return true;
                              if (m_ControlledDepends == null) m_ControlledDepends = new CProcessDependList();
                              return m_ControlledDepends.Add(depend); }

        public abstract     override  LANTAVIA.Libraries.Core.ICloneSource 
                            SelfClone(LANTAVIA.Libraries.Core.ICloneProvider provider);

      // private members
        CProcessDependList m_ControlledDepends = null;
    }
    #endregion

    #region CProcessPropDepend class
    /// <summary>
    /// A named link that forwards resolves to a target. It registers itself as controlled by the
    /// target, so a change notice on the target reaches this link.
    /// </summary>
    public class CProcessPropDepend : CProcessCtrlingDepend
    {
      // constructor
        public CProcessPropDepend(string name, CProcessDepend depend)       { m_Name = name; m_Depend = depend; m_Depend.AddControledDepend(this); }

        /// <summary>
        /// Uses the parameterless base constructor, so the copy starts with no dependents list and
        /// no type restriction. The provider registration stays in place only while the target is
        /// cloned. The copy registers with the target only when the cloned target is a different
        /// object from the original target.
        /// </summary>
        protected CProcessPropDepend(CProcessPropDepend depend, 
                  LANTAVIA.Libraries.Core.ICloneProvider provider)
        {
            m_Name      = depend.m_Name;
            if (provider != null) provider.RegisterInProgress(depend, this, null);
            m_Depend    = (CProcessDepend)CCloneDependProvider.SelfCloneOf(provider, depend.m_Depend); 
            if (provider != null) provider.DeregisterInProgress(depend);
            if ((m_Depend != null) && (m_Depend != depend.m_Depend))
                m_Depend.AddControledDepend(this);
        }

      // public overrides
        protected override  CProcessDepend GetDepend(CProcessDepend precDepend)     { return m_Depend; }

                  /// <summary>
                  /// Lookups by name compare against this text: [DD] followed by the given name.
                  /// </summary>
                  public    override string Name                            { get { return "[DD]" + m_Name; } }

        public override  LANTAVIA.Libraries.Core.ICloneSource 
        SelfClone(LANTAVIA.Libraries.Core.ICloneProvider provider)                       { return new CProcessPropDepend(this, provider); }

        private string  m_Name      = string.Empty;
        private CProcessDepend m_Depend    = null;
    }
    #endregion

    #region CErrorTraceDepend class
    /// <summary>
    /// Carries a failure out of a resolve. It copies the failed object's error so IsValid stays
    /// false. It returns that object as its successor, which is how the entry-point resolve unwraps
    /// it, and it gives the trace text as its value.
    /// </summary>
    internal class CErrorTraceDepend : CProcessDepend
    {
        public CErrorTraceDepend(CProcessDepend depend, string errorTrace)
        {
            m_ErrorDepend = depend;
            m_Error       = depend.m_Error;
            m_ErrorTrace  = errorTrace;
        }

        protected override CProcessDepend GetDepend(CProcessDepend precDepend)
        {
            return m_ErrorDepend;
        }

        protected override CProcessValue GetValue(CProcessValue[] argValues)
        {
            return new CProcessValue(m_ErrorTrace, TypeCode.String);
        }

        private CProcessDepend m_ErrorDepend = null;
        private string         m_ErrorTrace  = string.Empty;
    }
    #endregion

    #region CProcessDependList class implementation
    /// <summary>
    /// An ordered collection of dependences with no duplicates. An index out of range or an unknown
    /// name gives CNullDepend.Exemplar.
    /// </summary>
    public class CProcessDependList : LANTAVIA.Libraries.Core.ICloneSource
    {
      // constructor
        public CProcessDependList() {}

        protected CProcessDependList(CProcessDependList dependList, LANTAVIA.Libraries.Core.ICloneProvider provider)
        : base()
        {
            // Each element is cloned through the provider.
            for (int i = 0; i < dependList.Count; i ++)
                m_Depends.Add(CCloneDependProvider.SelfCloneOf(provider, dependList[i]));
        }

      // public interface
        public CProcessDepend this[int index]
        {
            get 
            {
                if (index >= 0 && index < m_Depends.Count)
                    return (CProcessDepend)m_Depends[index]; 

                return CNullDepend.Exemplar;
            }
        }

        public CProcessDepend this[string name]
        {
            get 
            {
                // A linear search in which the first object with exactly this name wins.
                for (int i = 0; i < Count; i ++) 
                {
                    CProcessDepend depend = this[i];
                    if (name == depend.Name)
                        return depend;
                }

                return CNullDepend.Exemplar;
            }
        }

        public int  Count                       { get { return m_Depends.Count; } }
        /// <summary>
        /// Null, and any object that Contains reports as already present, return false without
        /// being added.
        /// </summary>
        public bool Add(CProcessDepend depend)  { if (depend == null || m_Depends.Contains(depend)) return false;
                                                  m_Depends.Add(depend); 
                                                  return true; }

        public  void    NotifyChange(IProcessDependController controller)   
                        { 
                            IEnumerator enumerator = m_Depends.GetEnumerator();
                            enumerator.Reset();
                            while (enumerator.MoveNext()) 
                            {
                                CProcessDepend depend = (CProcessDepend)enumerator.Current; 
                                depend.NotifyChange(controller);
                            }
                        }

        public  void     NotifyClone(IProcessDependController controller)   
                        { 
                            IEnumerator enumerator = m_Depends.GetEnumerator();
                            enumerator.Reset();
                            while (enumerator.MoveNext()) 
                            {
                                CProcessDepend depend = (CProcessDepend)enumerator.Current; 
                                depend.NotifyClone(controller);
                            }
                        }

        public  LANTAVIA.Libraries.Core.ICloneSource SelfClone(LANTAVIA.Libraries.Core.ICloneProvider provider) { return new CProcessDependList(this, provider); }

        bool            LANTAVIA.Libraries.Core.ICloneSource.
                        Resume(
                                LANTAVIA.Libraries.Core.ICloneReEntryPoint reEntryPoint,
                                LANTAVIA.Libraries.Core.ICloneSource      original,
                                LANTAVIA.Libraries.Core.ICloneProvider    provider
                               ) { return false; }

        private ArrayList   m_Depends   = new ArrayList();
    }
    #endregion

    #region CProcessDependArray class implementation
    /// <summary>
    /// A fixed-size array of dependences. Reads outside the bounds give CNullDepend.Exemplar and
    /// writes outside them are ignored, while slots inside the bounds that were never set read as
    /// null.
    /// </summary>
    public class CProcessDependArray : LANTAVIA.Libraries.Core.ICloneSource
    {
      // constructor
        protected CProcessDependArray() {}

        public CProcessDependArray(int size)                                                        { m_Depends = new CProcessDepend[size]; }
        public CProcessDependArray(CProcessDependArray depends, int startIndex, int count)
        { 
            m_Depends = new CProcessDepend[count];
            // Copies only as many elements as the source has after startIndex. Example: source
            // length 5, startIndex 3 and count 4 give a four-slot array with slots 0 and 1 filled
            // and slots 2 and 3 null.
            count = System.Math.Min(count, depends.m_Depends.Length - startIndex);
            for (int i = 0; i < count; i ++)
                m_Depends[i] = depends.m_Depends[startIndex + i];
        }

        protected CProcessDependArray(CProcessDependArray depends, LANTAVIA.Libraries.Core.ICloneProvider provider)
        { 
            m_Depends = new CProcessDepend[depends.Length];
            for (int i = 0; i < depends.Length; i ++)
                m_Depends[i] = CCloneDependProvider.SelfCloneOf(provider, depends[i]);
        }

      // public methods
        public CProcessDepend  this[int index] 
        {
            get { return (index >= 0 && index < m_Depends.Length) ? m_Depends[index] : CNullDepend.Exemplar;  } 
            set { if (index >= 0 && index < m_Depends.Length)  m_Depends[index] = value; }
        }

        public CProcessDepend  this[string name] 
        {
            get 
            { 
                for (int i = 0; i < m_Depends.Length; i ++) 
                {
                    CProcessDepend depend = this[i];
                    if (name == depend.Name)
                        return depend;
                }

                return CNullDepend.Exemplar;  
            }
        }

        public int               Length      { get { return m_Depends.Length; } }
        /// <summary>
        /// Returns the only element when there is exactly one, otherwise the given fallback. An
        /// array made by the protected parameterless constructor has no storage and gives
        /// CInvalidDepend.Exemplar.
        /// </summary>
        public CProcessDepend    DependIfSingle(CProcessDepend depend) 
                                 {
                                     if (m_Depends == null)
                                        return CInvalidDepend.Exemplar;

                                     return m_Depends.Length == 1 ? m_Depends[0] : depend;
                                 }

        public LANTAVIA.Libraries.Core.ICloneSource SelfClone(LANTAVIA.Libraries.Core.ICloneProvider provider) { return new CProcessDependArray(this, provider); }

        bool   LANTAVIA.Libraries.Core.ICloneSource.
               Resume(
                            LANTAVIA.Libraries.Core.ICloneReEntryPoint reEntryPoint,
                            LANTAVIA.Libraries.Core.ICloneSource      original,
                            LANTAVIA.Libraries.Core.ICloneProvider    provider
                     ) { return false; }

      // private members
        private CProcessDepend[]        m_Depends   = null;
    }
    #endregion
}
