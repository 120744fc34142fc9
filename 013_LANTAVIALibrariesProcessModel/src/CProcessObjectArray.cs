/*
 * Holds objects of the process image in an ArrayList-backed array, with a second list of integer
 * indices marking the objects in use. Subclasses set the element type through AsType, which Add
 * and Create use to filter, and the concrete array kind through CloneEmpty, which Clone and Select
 * use to build results of the same class. Select filters through the condition interface, and an
 * empty condition means no restriction rather than no match. Reference indices point into the
 * object list and are only cleared together with it. The tag list places each tag at the index of
 * its mirror id and can feed an order or a text dump.
 */
using System;
using System.Collections;
using System.Text.RegularExpressions;

using LANTAVIA.Libraries.Core;

namespace LANTAVIA.Libraries.ProcessModel
{
    /// <summary>An object of the process image (tag, block, group, aspect, trigger).</summary>
    public interface IProcessObject
    {
        /// <summary>
        /// Find, Replace and the name-based conditions compare this value with string ==, which is
        /// exact and case-sensitive.
        /// </summary>
        string Name { get; }
        IProcessObject Clone(ICloneProvider provider);
    }

    /// <summary>Selects process objects.</summary>
    public interface IProcessObjectSelectCondition
    {
        /// <summary>
        /// Select and the And condition call this only when IsEmpty is false, so an implementation
        /// may assume it has something to test there.
        /// </summary>
        bool Execute(IProcessObject prcObject);
        /// <summary>
        /// True means the condition does not restrict, so Select returns every non-null object.
        /// </summary>
        bool IsEmpty { get; }
    }

    /// <summary>Receives the events of the tags it is registered at.</summary>
    public interface IProcessEventSink
    {
        string Group { get; }
        void Reset();
        void Trigger(string type, bool isComing, bool isQuit);
    }

    /// <summary>An object that controls depend objects.</summary>
    public interface IProcessDependController
    {
    }

    public interface IProcessTagCreator
    {
        CProcessTag CreateTag(string tagName, TypeCode type);
    }

    public interface IProcessBlockCreator
    {
        CProcessBlock CreateBlock(CProcessKey key);
    }

    public interface IProcessGroupCreator
    {
        CProcessGroup CreateGroup(string groupId);
    }

    public interface IProcessMirrorCreator
    {
        CProcessMirror CreateMirror(IProcessTransProvider transProvider);
    }

    #region CProcessObjectArray
    /// <summary>
    /// An array of process objects with a second list of references (indices of the
    /// objects in use, e.g. acquired).
    /// </summary>
    public abstract class CProcessObjectArray
    {
        /// <summary>
        /// Can contain null places, added by Grow or written through the indexer setter. Find,
        /// Select and the tag methods skip them.
        /// </summary>
        private ArrayList m_Objects = new ArrayList();
        /// <summary>
        /// Holds boxed int positions into m_Objects in the order they were added, each position at
        /// most once.
        /// </summary>
        private ArrayList m_Refs = new ArrayList();

        protected CProcessObjectArray()
        {
        }

        /// <summary>
        /// The new ArrayLists hold the same object references as the source, so the process objects
        /// themselves are shared and not copied.
        /// </summary>
        protected CProcessObjectArray(CProcessObjectArray array)
        {
            m_Objects = new ArrayList(array.m_Objects);
            m_Refs = new ArrayList(array.m_Refs);
        }

        /// <summary>Returns a copy of the array (same objects).</summary>
        protected virtual CProcessObjectArray Clone()
        {
            // CloneEmpty supplies the derived class, so a clone of a tag list is again a tag list,
            // sharing its objects and references.
            CProcessObjectArray array = CloneEmpty();
            array.m_Objects.AddRange(m_Objects);
            array.m_Refs.AddRange(m_Refs);
            return array;
        }

        /// <summary>Returns an empty array of the same kind.</summary>
        protected abstract CProcessObjectArray CloneEmpty();

        /// <summary>Returns the object if it is of the array's element type, otherwise null.</summary>
        protected virtual IProcessObject AsType(IProcessObject prcObject)
        {
            // The base accepts any non-null object. A null still yields null here, so Add rejects
            // it.
            return prcObject;
        }

        public virtual void DeleteAll()
        {
            m_Objects.Clear();
            m_Refs.Clear();
        }

        public int Count
        {
            get { return m_Objects.Count; }
        }

        public IProcessObject this[int index]
        {
            // Out-of-range reads return null instead of throwing, and out-of-range writes are
            // ignored. The setter therefore cannot append, and SetTag calls Grow before writing.
            get { return (index >= 0 && index < m_Objects.Count) ? (IProcessObject)m_Objects[index] : null; }
            set { if (index >= 0 && index < m_Objects.Count) m_Objects[index] = value; }
        }

        /// <summary>Reserves room for count objects; clear drops the objects held so far.</summary>
        public bool Alloc(int count, bool clear)
        {
            // A negative count fails before anything is cleared. Capacity is only ever raised, and
            // Count stays unchanged, so no places are created here.
            if (count < 0)
                return false;
            if (clear)
            {
                m_Objects.Clear();
                m_Refs.Clear();
            }
            if (m_Objects.Capacity < count)
                m_Objects.Capacity = count;
            return true;
        }

        public bool Alloc(int count)
        {
            return Alloc(count, false);
        }

        public bool Add(IProcessObject prcObject)
        {
            // Rejects null and objects of another element type, returning false. Duplicates are
            // accepted.
            if (AsType(prcObject) == null)
                return false;
            m_Objects.Add(prcObject);
            return true;
        }

        /// <summary>Index of the object with the name; -1 if none.</summary>
        public int Find(string name)
        {
            // Linear scan that returns the first match, so later objects with the same name are
            // never found. A null name matches only an object whose Name is null.
            for (int i = 0; i < m_Objects.Count; i++)
            {
                IProcessObject prcObject = (IProcessObject)m_Objects[i];
                if ((prcObject != null) && (prcObject.Name == name))
                    return i;
            }
            return -1;
        }

        /// <summary>Pads the array with empty places up to count.</summary>
        protected void Grow(int count)
        {
            // Pads with null so a later indexer write at index count - 1 lands inside the list.
            // Does nothing if Count is already at least count.
            while (m_Objects.Count < count)
                m_Objects.Add(null);
        }

        public int IndexOf(IProcessObject prcObject)
        {
            return m_Objects.IndexOf(prcObject);
        }

        #region references
        public int RefCount
        {
            get { return m_Refs.Count; }
        }

        public bool AddRef(int index)
        {
            // The index must name an existing place, which may hold null, and must not be
            // referenced already. Otherwise the call returns false and changes nothing.
            if (index < 0 || index >= m_Objects.Count || m_Refs.Contains(index))
                return false;
            m_Refs.Add(index);
            return true;
        }

        public void ClearRef()
        {
            m_Refs.Clear();
        }

        public IProcessObject GetRefObject(int index)
        {
            if (index < 0 || index >= m_Refs.Count)
                return null;
            // Here index is a position in m_Refs. The stored value is then resolved through the
            // indexer, which yields null if that object place holds null.
            return this[(int)m_Refs[index]];
        }
        #endregion

        /// <summary>
        /// Replaces the objects of this array that have the names of the given objects
        /// (from pos on, count objects; count 0 = all). False if nothing was replaced.
        /// </summary>
        public bool Replace(CProcessObjectArray array, int pos, int count)
        {
            if (array == null)
                return false;
            // Example: array.Count 10, pos 2, count 3 gives end 5, so i runs 2, 3, 4. With count
            // 0, i runs from 2 to 9. Negative positions read null through the indexer and are
            // skipped.
            int end = (count <= 0) ? array.Count : Math.Min(array.Count, pos + count);
            bool replaced = false;
            for (int i = pos; i < end; i++)
            {
                IProcessObject prcObject = array[i];
                if (prcObject == null)
                    continue;
                // Only the first object of this array with that name is replaced. Names not
                // present are not added.
                int index = Find(prcObject.Name);
                if (index == -1)
                    continue;
                // The object keeps its position, so reference indices still point at the same
                // place, now holding the new object.
                m_Objects[index] = prcObject;
                replaced = true;
            }
            return replaced;
        }

        /// <summary>The objects that meet the condition (all for no or an empty condition).</summary>
        public CProcessObjectArray Select(IProcessObjectSelectCondition condition)
        {
            // The result has no references, and null places are dropped, so an object's index in
            // the result can differ from its index here.
            CProcessObjectArray array = CloneEmpty();
            bool all = (condition == null) || condition.IsEmpty;
            for (int i = 0; i < m_Objects.Count; i++)
            {
                IProcessObject prcObject = (IProcessObject)m_Objects[i];
                if (prcObject == null)
                    continue;
                // Execute is never reached when all is true, so a null condition is not
                // dereferenced.
                if (all || condition.Execute(prcObject))
                    array.m_Objects.Add(prcObject);
            }
            return array;
        }

        /// <summary>
        /// Fills the array with the objects of the list that are of its element type;
        /// unique leaves out objects held already.
        /// </summary>
        public bool Create(CProcessObjectList list, bool unique)
        {
            // A null list returns false. Otherwise the method returns true even when every object
            // was filtered out.
            if (list == null)
                return false;
            for (int i = 0; i < list.Count; i++)
            {
                IProcessObject prcObject = list[i];
                if (AsType(prcObject) == null)
                    continue;
                // Contains compares by Equals with a linear scan, so unique filling costs
                // list.Count times Count comparisons.
                if (unique && m_Objects.Contains(prcObject))
                    continue;
                m_Objects.Add(prcObject);
            }
            return true;
        }
    }
    #endregion

    #region CProcessObjectList
    /// <summary>A plain list of process objects, filled from objects and arrays.</summary>
    public class CProcessObjectList
    {
        /// <summary>
        /// Unlike the array, this list applies no type filter and can hold null entries.
        /// </summary>
        private ArrayList m_Objects = new ArrayList();

        public void Add(IProcessObject prcObject)
        {
            m_Objects.Add(prcObject);
        }

        public void Add(CProcessObjectArray array)
        {
            if (array == null)
                return;
            // Copies null places as well, because the array indexer returns null for them.
            for (int i = 0; i < array.Count; i++)
                m_Objects.Add(array[i]);
        }

        public void Clear()
        {
            m_Objects.Clear();
        }

        public int Count
        {
            get { return m_Objects.Count; }
        }

        public IProcessObject this[int index]
        {
            // Unlike the array indexer, an out-of-range index throws ArgumentOutOfRangeException
            // from ArrayList.
            get { return (IProcessObject)m_Objects[index]; }
        }
    }
    #endregion

    #region CProcessTagList
    public class CProcessTagList : CProcessObjectArray
    {
        /// <summary>
        /// Chooses in Find between full transaction id equality and a comparison of the mirror ids
        /// only.
        /// </summary>
        public enum eCompare
        {
            cmpEqual,
            cmpMirrorId
        }

        /// <summary>
        /// Dump ends each tag's row with this character, a carriage return.
        /// </summary>
        private const char cLineFeed = '\r';

        public CProcessTagList()
        {
        }

        protected CProcessTagList(CProcessTagList tagList)
            : base(tagList)
        {
        }

        protected override CProcessObjectArray CloneEmpty()
        {
            return new CProcessTagList();
        }

        protected override IProcessObject AsType(IProcessObject prcObject)
        {
            // Only CProcessTag instances, including subclasses, pass. Anything else becomes null,
            // so Add returns false and Create skips it.
            return prcObject as CProcessTag;
        }

        public new CProcessTag this[int index]
        {
            get { return base[index] as CProcessTag; }
        }

        public bool Add(CProcessTag tag)
        {
            return base.Add(tag);
        }

        public bool Alloc(long count, bool clear)
        {
            // The unchecked long-to-int cast keeps the low 32 bits: 4294967301 becomes 5, and
            // 2147483648 becomes negative, so Alloc returns false.
            return base.Alloc((int)count, clear);
        }

        public bool Alloc(long count)
        {
            return base.Alloc((int)count, false);
        }

        public CProcessTag GetRefTag(int index)
        {
            return GetRefObject(index) as CProcessTag;
        }

        public CProcessTag GetTag(string name)
        {
            // A missing name gives Find -1, and the indexer returns null for -1, so GetTag yields
            // null without throwing.
            return this[Find(name)];
        }

        /// <summary>Index of the tag with the transaction id; -1 if none.</summary>
        public int Find(IProcessTransId transId, eCompare compare)
        {
            if (transId == null)
                return -1;
            for (int i = 0; i < Count; i++)
            {
                CProcessTag tag = this[i];
                if (tag == null)
                    continue;
                IProcessTransId tagId = tag.TransId;
                if (compare == eCompare.cmpMirrorId)
                {
                    // cmpMirrorId matches on the integer MirrorId alone. Any other value uses the
                    // trans id's Equals.
                    if (tagId.MirrorId == transId.MirrorId)
                        return i;
                }
                else if (tagId.Equals(transId))
                {
                    return i;
                }
            }
            return -1;
        }

        /// <summary>
        /// Puts the tag at the place of its mirror id (the list grows as needed).
        /// False if another tag holds the place.
        /// </summary>
        public bool SetTag(CProcessTag tag)
        {
            if (tag == null)
                return false;
            // The mirror id doubles as the position. A tag with mirror id 4 lands at index 4 after
            // Grow(5) has padded places 0 to 4.
            int index = tag.TransId.MirrorId;
            if (index < 0)
                return false;
            Grow(index + 1);
            CProcessTag current = this[index];
            // The write happens even when another tag holds the place. A false return only reports
            // that a different tag was overwritten.
            base[index] = tag;
            return (current == null) || (current == tag);
        }

        public new CProcessTagList Select(IProcessObjectSelectCondition condition)
        {
            // The cast holds because CloneEmpty in this class and its subclass returns a
            // CProcessTagList.
            return (CProcessTagList)base.Select(condition);
        }

        /// <summary>Fills the order with the tags of the list and makes it ready.</summary>
        public int BuildOrder(CProcessOrder order)
        {
            // Clears the order first, so earlier content is dropped. SetReady is still called when
            // no tag was accepted.
            order.Clear();
            int count = 0;
            for (int i = 0; i < Count; i++)
            {
                CProcessTag tag = this[i];
                if ((tag != null) && order.AddTag(tag, false))
                    count++;
            }
            order.SetReady();
            return count;
        }

        /// <summary>
        /// rows is reset and counts non-null tags. cols is not reset; it is passed by reference
        /// through each tag's Dump in turn.
        /// </summary>
        public string Dump(ref int rows, ref int cols)
        {
            string result = string.Empty;
            rows = 0;
            for (int i = 0; i < Count; i++)
            {
                CProcessTag tag = this[i];
                if (tag == null)
                    continue;
                result += tag.Dump(ref cols) + cLineFeed;
                rows++;
            }
            return result;
        }

        /// <summary>The names of the tags as a comma separated list.</summary>
        public string TagStringList()
        {
            // Tag names are added in list order, and null places are skipped.
            CDelimitList list = new CDelimitList(',');
            for (int i = 0; i < Count; i++)
            {
                CProcessTag tag = this[i];
                if (tag != null)
                    list.Add(tag.Name);
            }
            return list.ToString();
        }
    }

    /// <summary>The tags of a non-control block sorted by their block references.</summary>
    public class CProcessNcBlockTagList : CProcessTagList
    {
        /// <summary>
        /// Overriding CloneEmpty keeps this subclass as the runtime type of Clone and Select
        /// results.
        /// </summary>
        protected override CProcessObjectArray CloneEmpty()
        {
            return new CProcessNcBlockTagList();
        }
    }
    #endregion

    #region conditions
    /// <summary>A regular expression pattern for select conditions.</summary>
    [Serializable]
    public class CRegExPattern
    {
        private string m_Pattern = string.Empty;

        public CRegExPattern(string pattern)
        {
            // Null becomes empty, which every condition here treats as no restriction.
            m_Pattern = (pattern == null) ? string.Empty : pattern;
        }

        /// <summary>Matches every text.</summary>
        public static CRegExPattern All
        {
            // Returns a new instance on each call. Because ".*" is not empty, a condition built
            // from it still compiles and runs a Regex.
            get { return new CRegExPattern(".*"); }
        }

        /// <summary>Matches a text that holds any of the characters (a character class).</summary>
        public static CRegExPattern FormatClass(string characters)
        {
            if (string.IsNullOrEmpty(characters))
                return new CRegExPattern(string.Empty);
            // Backslash is escaped first, so the backslashes added by later replacements are not
            // doubled. Example: "a-z]" becomes "[a\-z\]]", which matches any of 'a', '-', 'z' or
            // ']'.
            return new CRegExPattern("[" + characters.Replace("\\", "\\\\").Replace("]", "\\]").Replace("^", "\\^").Replace("-", "\\-") + "]");
        }

        public string Pattern
        {
            get { return m_Pattern; }
        }

        public bool IsEmpty
        {
            // Empty means no restriction. A pattern is empty only when the constructor received
            // null or an empty string.
            get { return m_Pattern == string.Empty; }
        }

        public override string ToString()
        {
            return m_Pattern;
        }
    }

    /// <summary>Selects objects whose name matches a regular expression.</summary>
    public class CProcessSelectRegExCondition : IProcessObjectSelectCondition
    {
        private CRegExPattern m_Pattern = null;
        private Regex m_RegEx = null;

        public CProcessSelectRegExCondition(CRegExPattern pattern)
        {
            m_Pattern = (pattern == null) ? new CRegExPattern(string.Empty) : pattern;
            // The Regex is built only for a non-empty pattern. An invalid pattern makes the Regex
            // constructor throw ArgumentException here.
            if (!m_Pattern.IsEmpty)
                m_RegEx = new Regex(m_Pattern.Pattern);
        }

        public CProcessSelectRegExCondition(string pattern)
            : this(new CRegExPattern(pattern))
        {
        }

        public bool IsMatch(string text)
        {
            // Without a regex every text matches. IsMatch is unanchored, so the pattern "AB"
            // matches the name "XABY".
            if (m_RegEx == null)
                return true;
            // A null text is matched as the empty string.
            return m_RegEx.IsMatch(text == null ? string.Empty : text);
        }

        public virtual bool Execute(IProcessObject prcObject)
        {
            return (prcObject != null) && IsMatch(prcObject.Name);
        }

        public virtual bool IsEmpty
        {
            get { return m_Pattern.IsEmpty; }
        }
    }

    /// <summary>Both conditions (an empty condition does not restrict).</summary>
    public class CProcessObjectAndCondition : IProcessObjectSelectCondition
    {
        private IProcessObjectSelectCondition m_Condition1 = null;
        private IProcessObjectSelectCondition m_Condition2 = null;

        public CProcessObjectAndCondition(IProcessObjectSelectCondition condition1, IProcessObjectSelectCondition condition2)
        {
            m_Condition1 = condition1;
            m_Condition2 = condition2;
        }

        private static bool IsEmptyCondition(IProcessObjectSelectCondition condition)
        {
            return (condition == null) || condition.IsEmpty;
        }

        public bool Execute(IProcessObject prcObject)
        {
            // An empty or null sub-condition counts as true. Condition2 is not evaluated when
            // condition1 fails.
            return (IsEmptyCondition(m_Condition1) || m_Condition1.Execute(prcObject))
                && (IsEmptyCondition(m_Condition2) || m_Condition2.Execute(prcObject));
        }

        public bool IsEmpty
        {
            // Reports empty only when both parts are empty, in which case Select keeps every
            // object.
            get { return IsEmptyCondition(m_Condition1) && IsEmptyCondition(m_Condition2); }
        }
    }

    /// <summary>The opposite of a condition.</summary>
    public class CProcessObjectNotCondition : IProcessObjectSelectCondition
    {
        private IProcessObjectSelectCondition m_Condition = null;

        public CProcessObjectNotCondition(IProcessObjectSelectCondition condition)
        {
            m_Condition = condition;
        }

        public bool Execute(IProcessObject prcObject)
        {
            // Inverts without checking IsEmpty. Select tests IsEmpty first, so a Not around an
            // empty condition selects everything rather than nothing.
            return !m_Condition.Execute(prcObject);
        }

        public bool IsEmpty
        {
            get { return (m_Condition == null) || m_Condition.IsEmpty; }
        }
    }

    /// <summary>Selects the objects with one of the names.</summary>
    public class CProcessSelectFromNamesCondition : IProcessObjectSelectCondition
    {
        private string[] m_Names = null;

        public CProcessSelectFromNamesCondition(string[] names)
        {
            m_Names = names;
        }

        public bool Execute(IProcessObject prcObject)
        {
            // Array.IndexOf uses string equality, so names must match exactly, including case.
            return (prcObject != null) && (m_Names != null) && (Array.IndexOf(m_Names, prcObject.Name) != -1);
        }

        public bool IsEmpty
        {
            // A null or zero-length name array counts as no restriction, so Select keeps every
            // object even though Execute alone would return false.
            get { return (m_Names == null) || (m_Names.Length == 0); }
        }
    }
    #endregion
}

namespace LANTAVIA.Libraries.ProcessModel
{
    /// <summary>Flags of the state of process objects.</summary>
    public abstract class CProcessObject
    {
        /// <summary>
        /// isEvent takes the numeric value of CProcessTag.eState.ptTrigger, so casting between the
        /// two enums keeps this flag.
        /// </summary>
        public enum eState
        {
            /// <summary>An event has come or gone and waits to trigger (the tag's trigger bit).</summary>
            isEvent = CProcessTag.eState.ptTrigger
        }
    }
}
