/*
 * Provides a block definition that accepts anything and a block table that lives only in memory.
 * The definition treats every block type string as defined and as a control block, and uses the
 * type string itself as both descriptions. The table stores keys and types in two parallel lists.
 * New must run before Open reports success or AddBlockInfo stores anything, and Save keeps nothing
 * beyond memory.
 */
using System;

using LANTAVIA.Libraries.Core;

namespace LANTAVIA.Libraries.ProcessModel
{
    #region CDefaultBlockDef implementation
    public class CDefaultBlockDef : CProcessBlockDef
    {
        public CDefaultBlockDef()
        {
          // Nothing else here.
        }

        /// <summary>
        /// Answers true for any string, including an empty one, so no block type is ever rejected.
        /// </summary>
        public override bool 
        IsDefined(string blockType)
        {
            return true;
        }

        public override bool 
        IsControl(string blockType)
        {
            return true;
        }

        public override bool 
        IsNonControl(string blockType)
        {
            return false;
        }

        public override bool 
        IsNonProcess(string blockType)
        {
            return false;
        }

        public override bool  
        Open()
        {
            return true;
        }

        public override string 
        GetBlockDesc(string blockType)
        {
            return blockType;
        }

        public override string 
        GetOperationDesc(string blockType)
        {
            return blockType;
        }

        public override CProcessBlockDef.eClass 
        GetClass(string blockType)
        {
            return eClass.bdControl;
        }
    }
    #endregion

    #region CDefaultBlockTable implementation
    public class CDefaultBlockTable : CProcessBlockTable
    {
        /// <summary>
        /// Two parallel lists where an entry's key and type share one index. Add appends to both
        /// and nothing removes entries, so the indexes stay aligned.
        /// </summary>
        protected   class CBlockTable
        {
            public int      Count   { get { return m_Keys.Count; } }
            public bool     Contains(string key)     { return m_Keys.Contains(key); }
            public int      IndexOf(string key)      { return m_Keys.IndexOf(key);  }
            public void     Add(string key, string type){
                                m_Keys .Add(key);
                                m_Types.Add(type);
                            }

            public string   Key(int  index) { return (string)m_Keys [index]; }
            public string   Type(int index) { return (string)m_Types[index];  }

            System.Collections.ArrayList  m_Keys  = new System.Collections.ArrayList();
            System.Collections.ArrayList  m_Types = new System.Collections.ArrayList();
        }

        /// <summary>
        /// Stays null until New runs. Before then BlockCount reads 0 and AddBlockInfo returns
        /// false.
        /// </summary>
        CBlockTable m_BlockTable = null;

        public CDefaultBlockTable()
        {
          // Nothing else here
        }

        public override int Find(CProcessKey blockKey)
        {
            return m_BlockTable.IndexOf(blockKey.Key);
        }

        public override bool New()
        {
            // Replaces any earlier table, which discards the entries already added.
            m_BlockTable = new CBlockTable();
            return true;
        }

        public override bool Open()
        {
            return m_BlockTable != null;
        }

        public override bool Save()
        {
            return true;
        }

        public override bool AddBlockInfo(CProcessKey blockKey, string type)
        {
            if (m_BlockTable == null)
                return false;

            string key = blockKey.Key;
            // The key that gets stored is the NameId of the key, because it overwrites the Key
            // value read on the line above.
            key = blockKey.NameId;

            // A key that is already present keeps its first type and the call still returns true,
            // so a repeat with a different type changes nothing.
            if (!m_BlockTable.Contains(key))
               m_BlockTable.Add(key, type);

            return true;
        }

        public override int BlockCount 
        { 
            get { return m_BlockTable != null ? m_BlockTable.Count : 0; }
        }

        public override void GetBlockInfo(int index, ref CProcessKey blockKey, ref string type)
        {
            // The outputs are cleared first. An index outside 0..BlockCount-1, for example 5 in a
            // three-entry table, therefore returns an empty key and an empty type.
            blockKey = CProcessKey.cEmptyKey;
            type     = string.Empty;

            if (index < 0 || index >= BlockCount)
                return;

            // A new key object is built from the stored string.
            blockKey = new CProcessKey(m_BlockTable.Key(index));
            type     = m_BlockTable.Type(index);
        }
    }
    #endregion
}
