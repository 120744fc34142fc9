/*
 * Exposes an existing Hashtable by reference across remoting. Every IDictionary and ICollection
 * member is implemented explicitly and forwards to the wrapped table, so remote callers read and
 * change the same instance the constructor received.
 */
using System;
using System.Collections;

namespace RENLENIX.Core
{
    public class MarshaledHashtable : MarshalByRefObject, IDictionary
    {
        private Hashtable m_Table;
        public MarshaledHashtable(Hashtable aTable)
        {
            // Only the reference is stored, so changes made through the wrapper and through the
            // original table act on one object.
            m_Table = aTable;
        }

        public override object InitializeLifetimeService()
        {
            // Returning null gives this remoted object an unlimited lease, so proxies to it do not
            // expire while idle.
            return null;
        }

        #region ICollection Members
        void ICollection.CopyTo(Array array, int arrayIndex)
        {
            // The members are explicit, so callers must go through IDictionary or ICollection; the
            // class itself has no public Count or indexer.
            m_Table.CopyTo(array, arrayIndex);
        }
        int ICollection.Count
        {
            get { return m_Table.Count; }
        }
        bool ICollection.IsSynchronized
        {
            get { return m_Table.IsSynchronized; }
        }
        object ICollection.SyncRoot
        {
            get { return m_Table.SyncRoot; }
        }
        #endregion

        #region IDictionary Members
        void IDictionary.Add(object key, object val)
        {
            m_Table.Add(key, val);
        }
        void IDictionary.Clear()
        {
            m_Table.Clear();
        }
        bool IDictionary.Contains(object key)
        {
            return m_Table.Contains(key);
        }
        IDictionaryEnumerator IDictionary.GetEnumerator()
        {
            return m_Table.GetEnumerator();
        }
        bool IDictionary.IsFixedSize
        {
            get { return m_Table.IsFixedSize; }
        }
        bool IDictionary.IsReadOnly
        {
            get { return m_Table.IsReadOnly; }
        }
        ICollection IDictionary.Keys
        {
            get { return m_Table.Keys; }
        }
        void IDictionary.Remove(object key)
        {
            m_Table.Remove(key);
        }
        object  IDictionary.this[object key]
        {
            // A missing key yields null, as with Hashtable's own indexer, rather than an
            // exception.
            get { return m_Table[key]; }
            set { m_Table[key] = value; }
        }
        ICollection IDictionary.Values
        {
            get { return m_Table.Values; }
        }
        #endregion

        #region IEnumerable members
        /// <summary>
        /// Both enumerators come from the wrapped table, so changing the table during enumeration
        /// breaks them as it would with Hashtable directly.
        /// </summary>
        IEnumerator IEnumerable.GetEnumerator()
        {
            return m_Table.GetEnumerator();
        }
        #endregion
    }
}
