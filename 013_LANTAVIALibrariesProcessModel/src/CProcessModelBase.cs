/*
 * Declares the abstract model database a mirror is built from. CProcessModelBase hands out a block
 * definition, a group table, a group description, a block table, block descriptions and block
 * data, and combines them into block tables. CProcessSubModelBase implements that model over an
 * already running mirror. Open takes the mirror's groups, and the nested table and description
 * classes answer from those groups, with blocks filtered through a CSelectConditionSet. Shared
 * state links the classes: the sub block table's GetBlockInfo and the sub block data's Select
 * record a current key, which FindBlock(string) then prefers when a block description opens. Open
 * must run before any of these parts, since the group list stays null until then.
 */
using System;
using System.Collections;

using LANTAVIA.Libraries.Core;
using LANTAVIA.Libraries.IpcNet;

namespace LANTAVIA.Libraries.ProcessModel
{
    /// <summary>Global data the tags of a mirror share.</summary>
    public interface IProcessMirrorGlobalData
    {
        CValueInterval ValueTolerance { get; }
        CValueInterval RangeTolerance { get; }
    }

    /// <summary>The faceplate of a transaction server that shows its mirror.</summary>
    public interface IProcessFaceplate : ITransServFaceplate
    {
        CProcessMirror Mirror { set; }
    }

    /// <summary>Stands for the mirror of a sub server until the sub server has made its own.</summary>
    public interface IProcessSubMirrorProvider
    {
        CProcessMirror Mirror { get; }
        CSelectConditionSet Conditions { get; }
    }

    /// <summary>The conditions that select the part of a mirror a sub server serves.</summary>
    public class CSelectConditionSet
    {
        /// <summary>
        /// Null conditions are dropped in Add, so indexing never yields null.
        /// </summary>
        private ArrayList m_Conditions = new ArrayList();

        public void Add(IProcessObjectSelectCondition condition)
        {
            if (condition != null)
                m_Conditions.Add(condition);
        }

        public int Count
        {
            get { return m_Conditions.Count; }
        }

        public IProcessObjectSelectCondition this[int index]
        {
            get { return (IProcessObjectSelectCondition)m_Conditions[index]; }
        }

        /// <summary>True if the object meets all conditions.</summary>
        public bool Execute(IProcessObject prcObject)
        {
            for (int i = 0; i < m_Conditions.Count; i++)
            {
                IProcessObjectSelectCondition condition = this[i];
                // Empty conditions are skipped; a set with no conditions accepts every object.
                if (!condition.IsEmpty && !condition.Execute(prcObject))
                    return false;
            }
            return true;
        }
    }

    /// <summary>The state of the process a transaction server serves.</summary>
    public class CProcessStatusset
    {
    }

    /// <summary>Records (rows of texts), e.g. of an alarm list.</summary>
    public class CProcessRecordset
    {
        /// <summary>
        /// Records are kept as the arrays passed in, in insertion order.
        /// </summary>
        private ArrayList m_Records = new ArrayList();

        public void Add(string[] record)
        {
            m_Records.Add(record);
        }

        public void Clear()
        {
            m_Records.Clear();
        }

        public int Count
        {
            get { return m_Records.Count; }
        }

        public string[] this[int index]
        {
            get { return (string[])m_Records[index]; }
        }
    }

    /// <summary>The sequence of alarms read besides the mirror (none by default).</summary>
    public class CProcessAlarmSequence
    {
        private CProcessMirror m_FAMaster = null;
        private bool m_IsOpen = false;

        public virtual bool Create(CProcessModelBase modelBase)
        {
            // The base creates nothing; it only reports whether a model exists and asks for an
            // alarm sequence.
            return (modelBase != null) && modelBase.UseAlarmSequence;
        }

        public virtual bool Init(CProcessModelBase modelBase)
        {
            // Init ignores the model and marks the sequence open; Open then reports whether Init
            // has run.
            m_IsOpen = true;
            return true;
        }

        public virtual bool Open()
        {
            return m_IsOpen;
        }

        public virtual CProcessAlarmSequence Clone()
        {
            // MemberwiseClone is shallow: the clone refers to the same FAMaster mirror and copies
            // the open flag.
            return (CProcessAlarmSequence)MemberwiseClone();
        }

        /// <summary>The mirror whose fault analysis the sequence uses.</summary>
        public void AttachFAMaster(CProcessMirror mirror)
        {
            m_FAMaster = mirror;
        }

        protected CProcessMirror FAMaster
        {
            get { return m_FAMaster; }
        }

        /// <summary>Reads the alarms; false if nothing was read.</summary>
        public virtual bool DoWork(CProcessTriggerOrder triggerOrder)
        {
            // The base sequence reads nothing and always reports false.
            return false;
        }
    }

    #region block descriptions
    /// <summary>The definition of the block types of a model.</summary>
    public abstract class CProcessBlockDef
    {
        public enum eClass
        {
            bdUnknown = 0,
            bdControl = 1,
            bdNonControl = 2
        }

        public abstract bool Open();

        public virtual void Close()
        {
        }

        public abstract bool IsDefined(string blockType);
        public abstract bool IsControl(string blockType);
        public abstract bool IsNonControl(string blockType);
        public abstract bool IsNonProcess(string blockType);
        public abstract eClass GetClass(string blockType);
        public abstract string GetBlockDesc(string blockType);
        public abstract string GetOperationDesc(string blockType);
    }

    /// <summary>The table of the blocks (key and type) a mirror is made of.</summary>
    public abstract class CProcessBlockTable
    {
        public abstract bool New();
        public abstract bool Open();
        public abstract bool Save();

        public virtual void Close()
        {
        }

        public abstract int BlockCount { get; }
        public abstract bool AddBlockInfo(CProcessKey blockKey, string type);
        public abstract void GetBlockInfo(int index, ref CProcessKey blockKey, ref string type);

        /// <summary>
        /// A linear scan that returns the first index whose key == blockKey, comparing group, name
        /// and id; -1 means no match.
        /// </summary>
        public virtual int Find(CProcessKey blockKey)
        {
            for (int i = 0; i < BlockCount; i++)
            {
                // Initial values are needed because ref arguments must be assigned; GetBlockInfo
                // overwrites them.
                CProcessKey key = CProcessKey.cEmptyKey;
                string type = string.Empty;
                GetBlockInfo(i, ref key, ref type);
                if (key == blockKey)
                    return i;
            }
            return -1;
        }
    }

    /// <summary>The names of the tags of an aspect or event.</summary>
    public abstract class CProcessAspectDesc
    {
        public abstract int TagCount { get; }
        public abstract string GetTagName(int index);

        public virtual bool IsUseEvents
        {
            get { return false; }
        }
    }

    /// <summary>The description of a block type: its tags, aspects and events.</summary>
    public abstract class CProcessBlockDesc
    {
        public abstract bool Open(string blockType);

        public virtual void Close()
        {
        }

        public virtual ICloneProvider CloneProvider
        {
            get { return null; }
        }

        public abstract int TagCount { get; }
        public abstract string GetTagName(int index);
        public abstract CProcessTagDesc GetTagDesc(int index);
        public abstract CProcessTagDesc GetTagDesc(string name);

        public abstract int AspectCount { get; }
        public abstract string GetAspectName(int index);
        public abstract CProcessAspectDesc GetAspectDesc(int index);

        public abstract int EventCount { get; }
        public abstract string GetEventName(int index);
        public abstract CProcessAspectDesc GetEventDesc(int index);
    }

    /// <summary>The stored data of a block (text and tag data).</summary>
    public abstract class CProcessBlockData
    {
        public abstract bool Select(CProcessKey blockKey);
        public abstract string Text { get; }
        public abstract CProcessTagData CreateTagData();

        public virtual void Close()
        {
        }
    }
    #endregion

    #region CProcessModelBase
    /// <summary>
    /// The model database a mirror is built from: groups, blocks and their descriptions,
    /// and the rates of the acquisition.
    /// </summary>
    public abstract class CProcessModelBase
    {
        protected string m_Name = string.Empty;

        protected CProcessModelBase()
        {
        }

        protected CProcessModelBase(string name)
        {
            m_Name = name;
        }

        public abstract bool Open();

        public virtual void Close()
        {
        }

        public abstract bool IsOpen { get; }
        public abstract bool IsSimulated { get; }
        public abstract string DataSource { get; }
        public abstract double ASRRate { get; }
        public abstract short MirrorRate { get; }
        public abstract short AlarmRate { get; }
        public abstract bool UseAlarmSequence { get; }

        public abstract CProcessBlockDef GetBlockDefinition();
        public abstract CProcessGroupTable GetGroupTable();
        public abstract CProcessGroupDesc CreateGroupDesc();
        public abstract CProcessBlockTable CreateBlockTable();
        public abstract CProcessBlockDesc CreateBlockDesc();
        public abstract CProcessBlockData CreateBlockData();

        /// <summary>The block table of all groups of the group table.</summary>
        public CProcessBlockTable CreateBlockTable(CProcessGroupTable groupTable)
        {
            CProcessBlockTable table = CreateBlockTable();
            // If New fails, the table is returned unfilled and unsaved.
            if (!table.New())
                return table;
            CProcessBlockDef blockDef = GetBlockDefinition();
            // If the block definition does not open, the table is still saved, but empty.
            if (blockDef.Open())
            {
                CProcessGroupDesc groupDesc = CreateGroupDesc();
                groupTable.FillBlockTable(groupDesc, blockDef, table);
                blockDef.Close();
            }
            table.Save();
            return table;
        }

        /// <summary>The block table of one group.</summary>
        public CProcessBlockTable CreateBlockTable(string groupId)
        {
            CProcessBlockTable table = CreateBlockTable();
            if (!table.New())
                return table;
            CProcessBlockDef blockDef = GetBlockDefinition();
            CProcessGroupDesc groupDesc = CreateGroupDesc();
            // Short-circuit: the group is not opened when the block definition fails. Both must
            // open for the table to be filled, and it is saved either way.
            if (blockDef.Open() && groupDesc.Open(groupId))
            {
                groupDesc.FillBlockTable(blockDef, table);
                groupDesc.Close();
                blockDef.Close();
            }
            table.Save();
            return table;
        }

        public string Name
        {
            get { return m_Name; }
        }

        /// <summary>The start values are written into the process when the mirror starts.</summary>
        public virtual bool IsWriteStartValues
        {
            get { return false; }
        }

        public virtual ICloneProvider CloneProvider
        {
            get { return null; }
        }

        /// <summary>
        /// By default the given creator is used unchanged; the sub model overrides this to create
        /// the mirror itself.
        /// </summary>
        public virtual IProcessMirrorCreator GetMirrorCreator(IProcessMirrorCreator server)
        {
            return server;
        }

        public virtual IProcessGroupCreator GetGroupCreator(IProcessGroupCreator mirror)
        {
            return mirror;
        }

        public virtual IProcessBlockCreator GetBlockCreator(IProcessBlockCreator mirror)
        {
            return mirror;
        }
    }
    #endregion

    #region sub model
    /// <summary>
    /// The model of a sub server: the groups and blocks of a running mirror that meet the
    /// conditions; the sub mirror is a clone of that mirror.
    /// </summary>
    public class CProcessSubModelBase : CProcessModelBase, IProcessMirrorCreator
    {
        private CProcessMirror m_Mirror = null;
        private CSelectConditionSet m_Conditions = null;
        /// <summary>
        /// Used only as the value ASRRate reports; the constructor overwrites it.
        /// </summary>
        private double m_ASRRate = 1;
        /// <summary>
        /// One provider is shared by the mirror clone and by every group, block and tag description
        /// of this model.
        /// </summary>
        private ICloneProvider m_CloneProvider = new CCloneProvider();
        private CProcessGroupList m_Groups = null;
        private bool m_IsOpen = false;
        // the block being created or initialised: the last one the block table or block data named
        private CProcessKey m_CurrentKey = CProcessKey.cEmptyKey;

        public CProcessSubModelBase(CProcessMirror mirror, CSelectConditionSet conditions, double asrRate)
            : base("SubModel")
        {
            m_Mirror = mirror;
            m_Conditions = (conditions == null) ? new CSelectConditionSet() : conditions;
            m_ASRRate = asrRate;
        }

        public override bool Open()
        {
            if (m_Mirror == null)
                return false;
            // The groups are read once, at Open; until then m_Groups is null, and FindGroup,
            // FindBlock and the group table cannot run.
            m_Groups = m_Mirror.SelectGroups(string.Empty, null);
            m_IsOpen = true;
            return true;
        }

        public override void Close()
        {
            m_IsOpen = false;
        }

        public override bool IsOpen { get { return m_IsOpen; } }
        public override bool IsSimulated { get { return false; } }
        public override string DataSource { get { return Name; } }
        public override double ASRRate { get { return m_ASRRate; } }
        public override short MirrorRate { get { return 1; } }
        public override short AlarmRate { get { return 1; } }
        public override bool UseAlarmSequence { get { return false; } }
        public override ICloneProvider CloneProvider { get { return m_CloneProvider; } }

        internal CProcessGroup FindGroup(string groupId)
        {
            // FindById returns -1 for an unknown id, which maps to null here.
            int index = m_Groups.FindById(groupId);
            return (index == -1) ? null : m_Groups[index];
        }

        /// <summary>The selected blocks of a group.</summary>
        internal CProcessBlockList GetBlocks(CProcessGroup group)
        {
            CProcessBlockList blocks = new CProcessBlockList();
            for (int i = 0; i < group.BlockCount; i++)
            {
                CProcessBlock block = group.Blocks[i];
                // Null blocks are skipped, and the conditions are tested anew on each call, so the
                // result reflects the blocks at call time.
                if ((block != null) && m_Conditions.Execute(block))
                    blocks.Add(block);
            }
            return blocks;
        }

        /// <summary>
        /// The block whose tags describe the type: the block being created or initialised,
        /// else the first selected block of the type.
        /// </summary>
        internal CProcessBlock FindBlock(string blockType)
        {
            // A block matches on Type or ConfType. The current block wins even when another block
            // of that type comes earlier, so a description reflects the block being created.
            CProcessBlock current = FindBlock(m_CurrentKey);
            if ((current != null) && ((current.Type == blockType) || (current.ConfType == blockType)))
                return current;
            // Fallback: groups are scanned in list order and the first selected block of the type
            // is used.
            for (int g = 0; g < m_Groups.Count; g++)
            {
                CProcessBlockList blocks = GetBlocks(m_Groups[g]);
                for (int i = 0; i < blocks.Count; i++)
                    if ((blocks[i].Type == blockType) || (blocks[i].ConfType == blockType))
                        return blocks[i];
            }
            return null;
        }

        internal CProcessKey CurrentKey
        {
            // Null becomes the empty key, which FindBlock(CProcessKey) treats as no current block.
            set { m_CurrentKey = (value == null) ? CProcessKey.cEmptyKey : value; }
        }

        internal CProcessBlock FindBlock(CProcessKey blockKey)
        {
            // An empty key, meaning no name, ends the search before any group is scanned.
            if (blockKey.IsEmpty)
                return null;
            for (int g = 0; g < m_Groups.Count; g++)
            {
                CProcessBlockList blocks = GetBlocks(m_Groups[g]);
                // Only selected blocks are searched, so a block that fails the conditions is never
                // found even if its key exists.
                int index = blocks.Find(blockKey);
                if (index != -1)
                    return blocks[index];
            }
            return null;
        }

        public override CProcessBlockDef GetBlockDefinition()
        {
            return new CDefaultBlockDef();
        }

        public override CProcessGroupTable GetGroupTable()
        {
            return new CSubGroupTable(this);
        }

        public override CProcessGroupDesc CreateGroupDesc()
        {
            return new CSubGroupDesc(this);
        }

        public override CProcessBlockTable CreateBlockTable()
        {
            return new CSubBlockTable(this);
        }

        public override CProcessBlockDesc CreateBlockDesc()
        {
            return new CSubBlockDesc(this);
        }

        public override CProcessBlockData CreateBlockData()
        {
            return new CSubBlockData(this);
        }

        public override IProcessMirrorCreator GetMirrorCreator(IProcessMirrorCreator server)
        {
            // The server's creator is ignored; the sub model creates the mirror itself.
            return this;
        }

        CProcessMirror IProcessMirrorCreator.CreateMirror(IProcessTransProvider transProvider)
        {
            // The sub mirror is cloned from the source mirror through the model's shared clone
            // provider.
            return m_Mirror.Clone(transProvider, m_CloneProvider);
        }

        internal CProcessGroupList Groups
        {
            get { return m_Groups; }
        }

        #region tables of the sub model
        private class CSubGroupTable : CProcessGroupTable
        {
            private CProcessSubModelBase m_Model;

            public CSubGroupTable(CProcessSubModelBase model)
                : base(model.Name)
            {
                m_Model = model;
            }

            public override bool Open() { return m_Model.IsOpen; }
            /// <summary>
            /// Indexes run over the group list taken at Open.
            /// </summary>
            public override int GroupCount { get { return m_Model.Groups.Count; } }
            public override string GetGroupId(int index) { return m_Model.Groups[index].Id; }
            public override string GetGroupName(int index) { return m_Model.Groups[index].Name; }
            public override string GetGroupType(int index) { return m_Model.Groups[index].Type; }
        }

        private class CSubBlockTable : CDefaultBlockTable
        {
            private CProcessSubModelBase m_Model;

            public CSubBlockTable(CProcessSubModelBase model)
            {
                m_Model = model;
            }

            public override void GetBlockInfo(int index, ref CProcessKey blockKey, ref string type)
            {
                // Recording the key here means a block description opened after this call
                // describes this block's tags.
                base.GetBlockInfo(index, ref blockKey, ref type);
                m_Model.CurrentKey = blockKey;
            }
        }

        private class CSubGroupDesc : CProcessGroupDesc
        {
            private CProcessSubModelBase m_Model;
            private CProcessGroup m_Group = null;
            private CProcessBlockList m_Blocks = new CProcessBlockList();

            public CSubGroupDesc(CProcessSubModelBase model)
            {
                m_Model = model;
            }

            public override bool Open(string groupId)
            {
                m_Group = m_Model.FindGroup(groupId);
                if (m_Group == null)
                    return false;
                // Only blocks meeting the conditions are listed, so BlockCount and the indexes
                // below count selected blocks.
                m_Blocks = m_Model.GetBlocks(m_Group);
                return true;
            }

            public override string GroupType { get { return m_Group.Type; } }
            public override bool IsRoot { get { return m_Group.IsRoot; } }
            public override string GroupID { get { return m_Group.Id; } }
            public override string GroupName { get { return m_Group.Name; } }
            /// <summary>
            /// Child groups come straight from the group and are not filtered by the conditions.
            /// </summary>
            public override int GroupCount { get { return m_Group.ChildCount; } }
            public override string GetGroupID(int index) { return m_Group.GetChild(index).Id; }
            public override string GetGroupName(int index) { return m_Group.GetChild(index).Name; }
            public override int BlockCount { get { return m_Blocks.Count; } }
            public override string GetBlockId(int index) { return m_Blocks[index].Key.Id; }
            public override string GetBlockName(int index) { return m_Blocks[index].Key.Name; }
            /// <summary>
            /// ConfType is reported as the block type, and FindBlock(string) also matches ConfType,
            /// so the block description can find these blocks.
            /// </summary>
            public override string GetBlockType(int index) { return m_Blocks[index].ConfType; }
            public override ICloneProvider CloneProvider { get { return m_Model.CloneProvider; } }
        }

        private class CSubBlockDesc : CProcessBlockDesc
        {
            private CProcessSubModelBase m_Model;
            private CProcessBlock m_Block = null;

            public CSubBlockDesc(CProcessSubModelBase model)
            {
                m_Model = model;
            }

            public override bool Open(string blockType)
            {
                m_Block = m_Model.FindBlock(blockType);
                return m_Block != null;
            }

            public override ICloneProvider CloneProvider { get { return m_Model.CloneProvider; } }
            public override int TagCount { get { return m_Block.Tags.Count; } }
            public override string GetTagName(int index) { return m_Block.Tags[index].Name; }

            public override CProcessTagDesc GetTagDesc(int index)
            {
                // Each description is built from the source mirror's tag at that index.
                return new CProcessSubMirrorTagDesc(m_Block.Tags[index], m_Model.CloneProvider);
            }

            public override CProcessTagDesc GetTagDesc(string name)
            {
                CProcessTag tag = m_Block.Tags.GetTag(name);
                return (tag == null) ? null : new CProcessSubMirrorTagDesc(tag, m_Model.CloneProvider);
            }

            /// <summary>
            /// The sub model describes no aspects or events.
            /// </summary>
            public override int AspectCount { get { return 0; } }
            public override string GetAspectName(int index) { return string.Empty; }
            public override CProcessAspectDesc GetAspectDesc(int index) { return null; }
            public override int EventCount { get { return 0; } }
            public override string GetEventName(int index) { return string.Empty; }
            public override CProcessAspectDesc GetEventDesc(int index) { return null; }
        }

        private class CSubBlockData : CProcessBlockData
        {
            private CProcessSubModelBase m_Model;
            private CProcessBlock m_Block = null;

            public CSubBlockData(CProcessSubModelBase model)
            {
                m_Model = model;
            }

            public override bool Select(CProcessKey blockKey)
            {
                // The current key is recorded before the lookup, so it is set even when no
                // selected block has that key.
                m_Model.CurrentKey = blockKey;
                m_Block = m_Model.FindBlock(blockKey);
                return m_Block != null;
            }

            public override string Text { get { return (m_Block == null) ? string.Empty : m_Block.Text; } }

            public override CProcessTagData CreateTagData()
            {
                // If Select failed, m_Block is null and the tag data selects nothing.
                return new CSubTagData(m_Block);
            }
        }

        private class CSubTagData : CProcessTagData
        {
            private CProcessBlock m_Block;
            private CProcessTag m_Tag = null;

            public CSubTagData(CProcessBlock block)
            {
                m_Block = block;
            }

            public override bool Select(string tagAddress, string blockRef)
            {
                m_Tag = null;
                if (m_Block == null)
                    return false;
                CProcessTagList tags = m_Block.Tags;
                for (int i = 0; i < tags.Count; i++)
                {
                    CProcessTag tag = tags[i];
                    // A tag must match both address and block reference; the first match in list
                    // order is taken.
                    if ((tag != null) && (tag.Address == tagAddress) && (tag.BlockRef == blockRef))
                    {
                        m_Tag = tag;
                        return true;
                    }
                }
                return false;
            }

            public override string Text { get { return (m_Tag == null) ? string.Empty : m_Tag.Text; } }
            public override string Unit { get { return (m_Tag == null) ? string.Empty : m_Tag.Unit; } }
            /// <summary>
            /// The start value is the source tag's current value as text, not a stored start value.
            /// </summary>
            public override string StartValue { get { return (m_Tag == null) ? string.Empty : m_Tag.Value.ToString(); } }
            public override string Range { get { return (m_Tag == null) ? string.Empty : m_Tag.Range.ToString(); } }
        }
        #endregion
    }
    #endregion
}
