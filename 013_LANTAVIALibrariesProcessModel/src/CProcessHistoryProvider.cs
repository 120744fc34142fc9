/*
 * Before a client changes a tag's value, range or unit, the old value is recorded in a history so
 * that it can be restored later. CProcessHistoryClient and CProcessHistoryTagProperty are the
 * originators of entries. Their IsEqual methods act as wildcards: the "*" key, a missing link or a
 * missing transaction id each match anything on the other side. CProcessHistoryProvider.Save asks
 * the history for the originator that matches its own and points that originator's Link at the tag
 * property. It then searches for an entry with that originator. Only when none exists does it
 * store a CProcessHistoryState holding the tag's transaction id and old value, so the first saved
 * value is kept.
 */
using System;

using LANTAVIA.Libraries.Core;

namespace LANTAVIA.Libraries.ProcessModel
{
    /// <summary>The history of tag values kept for the clients of the mirror.</summary>
    public interface IProcessHistory
    {
        CProcessValue GetTagValue(IHistoryLinkOriginator originator, CProcessTag tag);
        bool IsSaveable(CProcessHistoryTagProperty.eProperty property);
    }

    /// <summary>
    /// The client (originator) of history entries. Its link tells which tag property an
    /// entry belongs to; AnyClient matches every client.
    /// </summary>
    [Serializable]
    public class CProcessHistoryClient : IHistoryLinkOriginator
    {
        /// <summary>
        /// IsEmpty tests against this key; the public constructor turns a null key into
        /// string.Empty.
        /// </summary>
        public const string EmptyKey = "";
        /// <summary>
        /// Wildcard key: IsEqual lets a client with this key match a client with any key.
        /// </summary>
        private const string cAnyKey = "*";

        private string m_Key = string.Empty;
        private IHistoryOriginator m_Link = null;

        /// <summary>
        /// A single shared instance with the wildcard key, used to select the entries of every
        /// client.
        /// </summary>
        public static readonly CProcessHistoryClient AnyClient = new CProcessHistoryClient(cAnyKey);

        public CProcessHistoryClient(string key)
        {
            m_Key = (key == null) ? string.Empty : key;
        }

        /// <summary>
        /// Copy constructor used by Clone: the key is copied and the link is cloned through its own
        /// Clone, so the copy does not hold the source's link object; a null link stays null.
        /// </summary>
        protected CProcessHistoryClient(CProcessHistoryClient client)
        {
            m_Key = client.m_Key;
            if (client.m_Link != null)
                m_Link = (IHistoryOriginator)client.m_Link.Clone();
        }

        public static CProcessHistoryClient TryCast(object originator)
        {
            return originator as CProcessHistoryClient;
        }

        public string Key
        {
            get { return m_Key; }
        }

        public IHistoryOriginator Link
        {
            get { return m_Link; }
            set { m_Link = value; }
        }

        public bool IsEmpty
        {
            get { return m_Key == EmptyKey; }
        }

        /// <summary>
        /// Equal: the same client (or any client on either side) and, where both have a link, equal links.
        /// </summary>
        public bool IsEqual(IHistoryOriginator originator)
        {
            CProcessHistoryClient client = TryCast(originator);
            if (client == null)
                return false;
            // Keys must be equal unless either side is the wildcard: "A" against "B" is false,
            // while "A" against "*" goes on to the link test.
            if ((m_Key != client.m_Key) && (m_Key != cAnyKey) && (client.m_Key != cAnyKey))
                return false;
            // A missing link on either side matches every link, so a client without a link is
            // equal to all entries of that client.
            if ((m_Link == null) || (client.m_Link == null))
                return true;
            return m_Link.IsEqual(client.m_Link);
        }

        public virtual object Clone()
        {
            return new CProcessHistoryClient(this);
        }

        public override string ToString()
        {
            return m_Key;
        }
    }

    /// <summary>
    /// The tag property (value, range, unit) a history entry belongs to; without a
    /// transaction id it stands for that property of every tag.
    /// </summary>
    [Serializable]
    public class CProcessHistoryTagProperty : IHistoryOriginator
    {
        public enum eProperty
        {
            phNone = 0,
            phValue = 1,
            phRange = 2,
            phUnit = 3
        }

        private eProperty m_Property = eProperty.phNone;
        private IProcessTransId m_TransId = null;

        public CProcessHistoryTagProperty(eProperty property)
        {
            m_Property = property;
        }

        public CProcessHistoryTagProperty(IProcessTransId transId, eProperty property)
        {
            m_TransId = transId;
            m_Property = property;
        }

        public CProcessHistoryTagProperty(CProcessTag tag, eProperty property)
            : this(tag.TransId, property)
        {
        }

        public static CProcessHistoryTagProperty TryCast(object originator)
        {
            return originator as CProcessHistoryTagProperty;
        }

        public eProperty Property
        {
            get { return m_Property; }
        }

        public IProcessTransId TransId
        {
            get { return m_TransId; }
        }

        public bool IsEmpty
        {
            get { return m_Property == eProperty.phNone; }
        }

        public bool IsEqual(IHistoryOriginator originator)
        {
            CProcessHistoryTagProperty property = TryCast(originator);
            // The property kinds must match exactly; there is no wildcard kind, so phValue never
            // matches phRange.
            if ((property == null) || (property.m_Property != m_Property))
                return false;
            // A null transaction id, as the one-argument constructor leaves it, matches the same
            // property of every tag.
            if ((m_TransId == null) || (property.m_TransId == null))
                return true;
            return m_TransId.Equals(property.m_TransId);
        }

        public object Clone()
        {
            return new CProcessHistoryTagProperty(m_TransId, m_Property);
        }
    }

    /// <summary>A saved tag property: the tag's transaction id and the value to restore.</summary>
    [Serializable]
    public class CProcessHistoryState : IHistoryState
    {
        private IProcessTransId m_TransId = null;
        private CProcessValue m_Value = null;

        public CProcessHistoryState(IProcessTransId transId, CProcessValue value)
        {
            m_TransId = transId;
            m_Value = value;
        }

        public static CProcessHistoryState TryCast(object state)
        {
            return state as CProcessHistoryState;
        }

        public IProcessTransId TransId
        {
            get { return m_TransId; }
        }

        public CProcessValue Value
        {
            get { return m_Value; }
        }

        /// <summary>Equal states restore the same tag.</summary>
        public bool IsEqual(IHistoryState state)
        {
            CProcessHistoryState other = TryCast(state);
            // Only the transaction id is compared, not the value; a state whose own TransId is
            // null equals no state, not even itself.
            return (other != null) && (m_TransId != null) && m_TransId.Equals(other.m_TransId);
        }
    }

    /// <summary>
    /// Saves the tag properties before a client changes them, once per client and tag,
    /// so that they can be restored.
    /// </summary>
    public class CProcessHistoryProvider
    {
        /// <summary>
        /// The client this provider saves for; Save resolves it through the history on every call.
        /// </summary>
        private IHistoryLinkOriginator m_Originator = null;
        private CProcessHistory m_History = null;

        internal CProcessHistoryProvider(IHistoryLinkOriginator originator, CProcessHistory history)
        {
            m_Originator = originator;
            m_History = history;
        }

        /// <summary>
        /// Returns false when there is no history or tag, when the history does not save this
        /// property kind, or when no matching originator is found. Returns true when an entry
        /// already exists, leaving the first saved value untouched. Otherwise it returns whatever
        /// SaveState returns.
        /// </summary>
        private bool Save(CProcessTag tag, CProcessHistoryTagProperty.eProperty property, CProcessValue oldValue)
        {
            if ((m_History == null) || (tag == null))
                return false;
            if (!((IProcessHistory)m_History).IsSaveable(property))
                return false;
            // The history hands out its own originator object for this client; if that object
            // cannot carry a link, nothing can be saved.
            IHistoryLinkOriginator originator = m_History.GetOriginator(m_Originator) as IHistoryLinkOriginator;
            if (originator == null)
                return false;
            // The link is overwritten on each call, so the following search and save apply to
            // exactly this client, tag and property.
            originator.Link = new CProcessHistoryTagProperty(tag, property);
            // Searching from index 0, -1 means no entry exists; an existing entry means the value
            // before the client's first change is already kept.
            if (m_History.Find(new CHistorySelectCondition(originator), 0) != -1)
                return true;
            return m_History.SaveState(originator, new CProcessHistoryState(tag.TransId, oldValue));
        }

        public bool SaveValue(CProcessTag tag, CProcessValue newValue)
        {
            // An unchanged value, as CProcessValue's == operator judges it, is not saved; the
            // value stored is the tag's current one, not newValue.
            if ((tag == null) || (tag.Value == newValue))
                return false;
            return Save(tag, CProcessHistoryTagProperty.eProperty.phValue, tag.Value);
        }

        public bool SaveRange(CProcessTag tag, CProcessRange range)
        {
            if (tag == null)
                return false;
            // Unlike value and unit, there is no check against the new range, and the old range is
            // stored as its text form.
            return Save(tag, CProcessHistoryTagProperty.eProperty.phRange, new CProcessValue(tag.Range.ToString()));
        }

        public bool SaveUnit(CProcessTag tag, string unit)
        {
            if ((tag == null) || (tag.Unit == unit))
                return false;
            // The unit is stored as a text CProcessValue so that it fits the same state type as
            // values.
            return Save(tag, CProcessHistoryTagProperty.eProperty.phUnit, new CProcessValue(tag.Unit));
        }
    }
}
