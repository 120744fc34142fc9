/*
 * Builds process groups from group descriptions and links them into navigation trees, plus typed
 * lists for groups and for tag aspects. A group takes its blocks out of a shared block list by key
 * in Create, is set up from its description in Init once all groups and blocks exist, and is
 * linked below its parent by MakeNavigationTree, which recurses from a group into its children.
 * Reload takes the blocks again without touching the tree. Tag-list building and event joining run
 * over the group's blocks and can recurse into child groups, while Register and Deregister reach
 * only the group's own blocks. CProcessAspect holds a named subset of a block's tags and the
 * triggers registered on them, and hands those triggers to a trigger order when any tag fired.
 */
using System;
using System.Collections;

using LANTAVIA.Libraries.Core;
using LANTAVIA.Libraries.EventLog;

namespace LANTAVIA.Libraries.ProcessModel
{
    #region CProcessGroup
    /// <summary>
    /// A group of blocks of the mirror; groups form navigation trees (parent, children, successor).
    /// </summary>
    public abstract class CProcessGroup : IProcessObject, ICloneSource
    {
        /// <summary>
        /// Holds the blocks chosen out of the list passed to Create or Reload; AddBlocks puts a new
        /// list here each time, so a reload replaces the blocks rather than appending.
        /// </summary>
        protected CProcessBlockList m_Blocks = new CProcessBlockList();

        private string m_Id = string.Empty;
        private string m_Name = string.Empty;
        private string m_Type = string.Empty;
        private bool m_IsRoot = false;
        /// <summary>
        /// Parent, successor and children are set only by MakeNavigationTree; a new or copied group
        /// starts outside any tree.
        /// </summary>
        private CProcessGroup m_Parent = null;
        /// <summary>
        /// Next sibling in the parent's description order, set by the parent's MakeNavigationTree.
        /// </summary>
        private CProcessGroup m_Successor = null;
        private ArrayList m_Childs = new ArrayList();

        protected CProcessGroup()
        {
        }

        /// <summary>
        /// The copy shares the source's block list object and keeps its id, name, type and root
        /// flag, but gets no parent, successor or children.
        /// </summary>
        protected CProcessGroup(CProcessGroup group)
        {
            m_Id = group.m_Id;
            m_Name = group.m_Name;
            m_Type = group.m_Type;
            m_IsRoot = group.m_IsRoot;
            m_Blocks = group.m_Blocks;
        }

        #region overridables
        /// <summary>
        /// Hook that Init(modelBase) calls only when the description has a clone provider; its
        /// result is ANDed into Init's result.
        /// </summary>
        protected virtual bool Init(ICloneProvider provider)
        {
            return true;
        }

        /// <summary>Takes the group's data from its description.</summary>
        protected virtual bool Init(CProcessGroupDesc groupDesc)
        {
            // Init(modelBase) calls this before the clone-provider hook, so overrides can rely on
            // name, type and root flag being set first.
            m_Name = groupDesc.GroupName;
            m_Type = groupDesc.GroupType;
            m_IsRoot = groupDesc.IsRoot;
            return true;
        }

        /// <summary>
        /// Passed to CTraceLog when MakeNavigationTree cannot find a child group; the base returns
        /// null, and subclasses can supply a log.
        /// </summary>
        protected virtual IEventLog EventLog
        {
            get { return null; }
        }

        /// <summary>
        /// Clone reaches this through CCloneProvider.SelfCloneOf and casts the result to
        /// CProcessGroup.
        /// </summary>
        public abstract ICloneSource SelfClone(ICloneProvider provider);
        #endregion

        #region creation
        /// <summary>
        /// Creates the group from its description: its data and its blocks out of the mirror's blocks.
        /// </summary>
        public bool Create(CProcessModelBase modelBase, string groupId, CProcessBlockList blocks)
        {
            // The id is stored before the description is opened, so it stays set even when Open
            // fails and false is returned with the old blocks in place.
            m_Id = groupId;
            CProcessGroupDesc groupDesc = modelBase.CreateGroupDesc();
            if (!groupDesc.Open(groupId))
                return false;
            m_Name = groupDesc.GroupName;
            m_Type = groupDesc.GroupType;
            m_IsRoot = groupDesc.IsRoot;
            // The description must still be open here because AddBlocks reads the block names and
            // ids from it.
            bool res = AddBlocks(groupDesc, blocks);
            groupDesc.Close();
            return res;
        }

        private bool AddBlocks(CProcessGroupDesc groupDesc, CProcessBlockList blocks)
        {
            m_Blocks = new CProcessBlockList();
            int count = groupDesc.BlockCount;
            // Room is reserved for every block the description lists, even if fewer are found.
            m_Blocks.Alloc(count);
            for (int i = 0; i < count; i++)
            {
                // The key joins this group's id with the i-th block's name and id. Blocks missing
                // from the list are skipped and the result is still true: five listed with three
                // found gives three blocks.
                CProcessKey key = new CProcessKey(m_Id, groupDesc.GetBlockName(i), groupDesc.GetBlockId(i));
                int index = blocks.Find(key);
                if (index != -1)
                    m_Blocks.Add(blocks[index]);
            }
            return true;
        }

        /// <summary>
        /// Initialises the group from its description after all groups and blocks are created
        /// (a clone also by its clone provider).
        /// </summary>
        public bool Init(CProcessModelBase modelBase)
        {
            CProcessGroupDesc groupDesc = modelBase.CreateGroupDesc();
            if (!groupDesc.Open(m_Id))
                return false;
            // The description's data is taken first, then the clone provider's, and both must
            // succeed for Init to return true.
            bool res = Init(groupDesc);
            ICloneProvider provider = groupDesc.CloneProvider;
            if (provider != null)
                res &= Init(provider);
            groupDesc.Close();
            return res;
        }

        /// <summary>Takes the reloaded blocks of the group.</summary>
        public bool Reload(CProcessModelBase modelBase, CProcessBlockList blocks)
        {
            CProcessGroupDesc groupDesc = modelBase.CreateGroupDesc();
            if (!groupDesc.Open(m_Id))
                return false;
            bool res = AddBlocks(groupDesc, blocks);
            groupDesc.Close();
            return res;
        }

        /// <summary>
        /// Links the child groups of the description (of the tree type) below this group, recursively.
        /// </summary>
        public bool MakeNavigationTree(CProcessModelBase modelBase, CProcessGroupList groups, string groupType, CProcessGroup parent)
        {
            // The parent is set and the children cleared before the description is opened, so even
            // on a failed open the group hangs under the new parent with no children.
            m_Parent = parent;
            m_Childs.Clear();
            CProcessGroupDesc groupDesc = modelBase.CreateGroupDesc();
            if (!groupDesc.Open(m_Id))
                return false;
            bool res = true;
            CProcessGroup previous = null;
            // The groupType argument is handed on unchanged to the recursive calls.
            for (int i = 0; i < groupDesc.GroupCount; i++)
            {
                int index = groups.FindById(groupDesc.GetGroupID(i));
                if (index == -1)
                {
                    // A missing child is logged and makes the result false, but the remaining
                    // children are still linked.
                    CTraceLog.TraceErrorCC(EventLog, "Group {0} of group {1} not found", groupDesc.GetGroupID(i), m_Id);
                    res = false;
                    continue;
                }
                CProcessGroup child = groups[index];
                // Skips the group itself, groups that an earlier call already put under a parent,
                // and this group's own ancestors, so a group is never linked below itself or its
                // ancestors.
                if ((child == this) || (child.m_Parent != null) || IsAncestor(child))
                    continue;
                m_Childs.Add(child);
                // Each linked child becomes the successor of the one linked before it; skipped
                // entries leave no gap in this chain.
                if (previous != null)
                    previous.m_Successor = child;
                previous = child;
            }
            groupDesc.Close();
            // Recursion starts only after all children of this level are linked and the
            // description is closed; each child's result is ANDed in.
            for (int i = 0; i < m_Childs.Count; i++)
                res &= ((CProcessGroup)m_Childs[i]).MakeNavigationTree(modelBase, groups, groupType, this);
            return res;
        }

        private bool IsAncestor(CProcessGroup group)
        {
            // The walk starts at the parent that MakeNavigationTree set on entry and follows
            // m_Parent up to the root.
            for (CProcessGroup parent = m_Parent; parent != null; parent = parent.m_Parent)
                if (parent == group)
                    return true;
            return false;
        }
        #endregion

        #region structure
        public string Id { get { return m_Id; } }
        public string Name { get { return m_Name; } }
        public string Type { get { return m_Type; } }
        public bool IsRoot { get { return m_IsRoot; } }
        public CProcessGroup Parent { get { return m_Parent; } }
        public CProcessGroup Successor { get { return m_Successor; } }
        public int ChildCount { get { return m_Childs.Count; } }

        /// <summary>The group's text (its name).</summary>
        public virtual string Text { get { return m_Name; } }

        public CProcessGroup GetChild(int index)
        {
            // Gives null instead of throwing for an index outside the children.
            return (index >= 0 && index < m_Childs.Count) ? (CProcessGroup)m_Childs[index] : null;
        }

        public int BlockCount { get { return m_Blocks.Count; } }

        public CProcessBlockList Blocks
        {
            get { return m_Blocks; }
        }

        public bool Contains(CProcessKey blockKey)
        {
            // Compares by the full block key through the block list's Find.
            return m_Blocks.Find(blockKey) != -1;
        }
        #endregion

        #region tags and events
        /// <summary>Adds the tags of the aspect of the group's blocks (and of the child groups).</summary>
        public int BuildTagList(string aspect, bool withChilds, CProcessTagList tagList)
        {
            // Adds up the counts reported by the blocks and skips null entries. Recursive calls
            // always pass true, so with withChilds set the whole subtree contributes.
            int count = 0;
            for (int i = 0; i < m_Blocks.Count; i++)
            {
                CProcessBlock block = m_Blocks[i];
                if (block != null)
                    count += block.BuildTagList(aspect, tagList);
            }
            if (withChilds)
            {
                for (int i = 0; i < m_Childs.Count; i++)
                    count += ((CProcessGroup)m_Childs[i]).BuildTagList(aspect, true, tagList);
            }
            return count;
        }

        public bool GetBlockRefTagList(CProcessKey blockKey, bool eventsOnly, CProcessNcBlockTagList tagList)
        {
            // A block missing from this group gives false here, an empty string in GetNcBlockRefs
            // and CProcessValue.Empty in GetEventLevel.
            CProcessBlock block = m_Blocks.GetBlock(blockKey);
            if (block == null)
                return false;
            return block.GetBlockRefTagList(eventsOnly, tagList);
        }

        public string GetNcBlockRefs(CProcessKey blockKey, bool eventsOnly)
        {
            CProcessBlock block = m_Blocks.GetBlock(blockKey);
            if (block == null)
                return string.Empty;
            return block.GetBlockRefs(eventsOnly);
        }

        public CProcessValue GetEventLevel(CProcessKey blockKey, string eventType)
        {
            CProcessBlock block = m_Blocks.GetBlock(blockKey);
            if (block == null)
                return CProcessValue.Empty;
            // A block that exists but has no event of the given type also gives
            // CProcessValue.Empty.
            CProcessEvent prcEvent = block.GetEvent(eventType);
            if (prcEvent == null)
                return CProcessValue.Empty;
            return prcEvent.Level;
        }

        /// <summary>Joins the event tags of the blocks with their events (fault analysis).</summary>
        public void JoinEvents()
        {
            for (int i = 0; i < m_Blocks.Count; i++)
            {
                CProcessBlock block = m_Blocks[i];
                if (block == null)
                    continue;
                CProcessTagList tags = block.Tags;
                for (int k = 0; k < tags.Count; k++)
                {
                    CProcessTag tag = tags[k];
                    // Only tags flagged as events are joined; calling this on a root covers its
                    // whole subtree through the recursion below.
                    if ((tag != null) && tag.IsEvent)
                        block.JoinEvent(tag);
                }
            }
            for (int i = 0; i < m_Childs.Count; i++)
                ((CProcessGroup)m_Childs[i]).JoinEvents();
        }

        internal bool Register(string name, CProcessBlock.eRegType regType, CProcessTrigger trigger)
        {
            bool res = true;
            // Reaches only this group's own blocks, not its children. Every non-null block is
            // tried, and a single failure makes the result false.
            for (int i = 0; i < m_Blocks.Count; i++)
            {
                CProcessBlock block = m_Blocks[i];
                if (block != null)
                    res &= block.Register(name, regType, trigger);
            }
            return res;
        }

        internal bool Deregister(string name, CProcessBlock.eRegType regType, CProcessTrigger trigger)
        {
            bool res = true;
            // Works like Register: every non-null block is tried, and any failure makes the result
            // false.
            for (int i = 0; i < m_Blocks.Count; i++)
            {
                CProcessBlock block = m_Blocks[i];
                if (block != null)
                    res &= block.Deregister(name, regType, trigger);
            }
            return res;
        }
        #endregion

        #region IProcessObject / ICloneSource
        public IProcessObject Clone(ICloneProvider provider)
        {
            // The cast requires SelfClone to return a CProcessGroup.
            return (CProcessGroup)CCloneProvider.SelfCloneOf(provider, this);
        }

        bool ICloneSource.Resume(ICloneReEntryPoint reEntryPoint, ICloneSource original, ICloneProvider provider)
        {
            // The group reports resumption as not done by returning false.
            return false;
        }
        #endregion
    }
    #endregion

    #region CProcessGroupList
    /// <summary>
    /// Typed group list: AsType admits only CProcessGroup, and the indexer gives null for any other
    /// entry.
    /// </summary>
    public class CProcessGroupList : CProcessObjectArray
    {
        public CProcessGroupList()
        {
        }

        protected override CProcessObjectArray CloneEmpty()
        {
            return new CProcessGroupList();
        }

        protected override IProcessObject AsType(IProcessObject prcObject)
        {
            return prcObject as CProcessGroup;
        }

        public new CProcessGroup this[int index]
        {
            get { return base[index] as CProcessGroup; }
        }

        public int FindById(string groupId, string groupType)
        {
            for (int i = 0; i < Count; i++)
            {
                CProcessGroup group = this[i];
                // An empty type matches any type and the first match in list order wins, so
                // FindById("G1") returns the first G1 of whatever type; -1 means none.
                if ((group != null) && (group.Id == groupId) && ((groupType == string.Empty) || (group.Type == groupType)))
                    return i;
            }
            return -1;
        }

        public int FindById(string groupId)
        {
            return FindById(groupId, string.Empty);
        }

        /// <summary>Index of the group of the type (and id, if given).</summary>
        public int FindByType(string groupType, string groupId)
        {
            for (int i = 0; i < Count; i++)
            {
                CProcessGroup group = this[i];
                // Mirrors FindById: an empty id matches any id of the given type.
                if ((group != null) && (group.Type == groupType) && ((groupId == string.Empty) || (group.Id == groupId)))
                    return i;
            }
            return -1;
        }

        /// <summary>The group of the block: the group named by the key, else the first holding the block.</summary>
        public CProcessGroup GetGroup(CProcessKey blockKey)
        {
            CProcessGroup found = null;
            for (int i = 0; i < Count; i++)
            {
                CProcessGroup group = this[i];
                if ((group == null) || !group.Contains(blockKey))
                    continue;
                // A group whose id equals the key's group wins at once. With the block in X and Y
                // and the key naming Y, Y is returned even though X comes first; if the key names
                // neither, X is returned.
                if (group.Id == blockKey.Group)
                    return group;
                if (found == null)
                    found = group;
            }
            return found;
        }

        /// <summary>The ids of the groups, comma separated.</summary>
        public string GroupIdList(bool onlyWithBlocks)
        {
            CDelimitList list = new CDelimitList(',');
            for (int i = 0; i < Count; i++)
            {
                CProcessGroup group = this[i];
                // With onlyWithBlocks set, groups without blocks are left out of the
                // comma-separated ids.
                if ((group != null) && (!onlyWithBlocks || group.BlockCount > 0))
                    list.Add(group.Id);
            }
            return list.ToString();
        }

        public new CProcessGroupList Select(IProcessObjectSelectCondition condition)
        {
            return (CProcessGroupList)base.Select(condition);
        }
    }
    #endregion

    #region aspects
    /// <summary>A named set of tags of a block, registered as a whole by triggers.</summary>
    public class CProcessAspect : IProcessObject
    {
        private string m_Name = string.Empty;
        private CProcessTagList m_Tags = new CProcessTagList();
        /// <summary>
        /// Triggers registered on the aspect; Register adds each one only once.
        /// </summary>
        private CProcessTriggerList m_Triggers = new CProcessTriggerList();
        private bool m_IsUseEvents = false;
        private const char cLineFeed = '\r';

        public CProcessAspect(string name)
        {
            m_Name = name;
        }

        public string Name { get { return m_Name; } }
        public CProcessTagList Tags { get { return m_Tags; } }
        public bool IsUseEvents { get { return m_IsUseEvents; } }

        /// <summary>Takes the tags the description names out of the block's tags.</summary>
        public bool AddTags(string blockType, CProcessAspectDesc aspectDesc, CProcessTagList tagList)
        {
            // A null description counts as success and leaves the tags and IsUseEvents unchanged.
            if (aspectDesc == null)
                return true;
            m_IsUseEvents = aspectDesc.IsUseEvents;
            bool res = true;
            for (int i = 0; i < aspectDesc.TagCount; i++)
            {
                string tagName = aspectDesc.GetTagName(i);
                // A tag the block lacks is logged and makes the result false while the other tags
                // are still added; a second call appends the tags again.
                CProcessTag tag = tagList.GetTag(tagName);
                if (tag == null)
                {
                    CTraceLog.TraceError("Tag {0} of aspect {1} ({2}) not found", tagName, m_Name, blockType);
                    res = false;
                    continue;
                }
                m_Tags.Add(tag);
            }
            return res;
        }

        public void Register(CProcessTrigger trigger)
        {
            // Every tag is registered even when the trigger is null, but only a non-null trigger
            // is recorded, and only once.
            for (int i = 0; i < m_Tags.Count; i++)
                m_Tags[i].Register(trigger, false);
            if ((trigger != null) && !m_Triggers.Contains(trigger))
                m_Triggers.Add(trigger);
        }

        public void Deregister(CProcessTrigger trigger)
        {
            for (int i = 0; i < m_Tags.Count; i++)
                m_Tags[i].Deregister(trigger, false);
            // Deregisters the trigger from every tag, then removes it from the list unless it is
            // null.
            if (trigger != null)
                m_Triggers.Delete(trigger);
        }

        /// <summary>Renames the aspect.</summary>
        public void Replace(string name)
        {
            m_Name = name;
        }

        public string TagDump(ref int rows, ref int cols)
        {
            return m_Tags.Dump(ref rows, ref cols);
        }

        /// <summary>Hands the aspect's triggers to the order if one of its tags was triggered (or if forced).</summary>
        public void Trigger(CProcessKey blockKey, CProcessTriggerOrder order, bool trigger)
        {
            // Without triggers nothing is handed on, even when forced.
            if (m_Triggers.Count == 0)
                return;
            // Stops at the first tag whose IsTrigger is set: with trigger false and tags off, on,
            // off, the loop ends at the second tag and all triggers go to the order with the block
            // key.
            for (int i = 0; !trigger && i < m_Tags.Count; i++)
                trigger = m_Tags[i].IsTrigger;
            if (trigger)
                order.AddList(m_Triggers, blockKey);
        }

        public void Trigger(CProcessKey blockKey, CProcessTriggerOrder order)
        {
            Trigger(blockKey, order, false);
        }

        public IProcessObject Clone(ICloneProvider provider)
        {
            // The clone copies the name, IsUseEvents and provider clones of the tags but starts
            // with no triggers, so triggers must be registered on it again.
            CProcessAspect aspect = new CProcessAspect(m_Name);
            aspect.m_IsUseEvents = m_IsUseEvents;
            for (int i = 0; i < m_Tags.Count; i++)
                aspect.m_Tags.Add((CProcessTag)m_Tags[i].Clone(provider));
            return aspect;
        }
    }

    /// <summary>
    /// Typed list of aspects, in the same pattern as CProcessGroupList.
    /// </summary>
    public class CProcessAspectList : CProcessObjectArray
    {
        protected override CProcessObjectArray CloneEmpty()
        {
            return new CProcessAspectList();
        }

        protected override IProcessObject AsType(IProcessObject prcObject)
        {
            return prcObject as CProcessAspect;
        }

        public new CProcessAspect this[int index]
        {
            get { return base[index] as CProcessAspect; }
        }

        public string[] NameArray()
        {
            // Names are returned in list order, one for each entry.
            string[] names = new string[Count];
            for (int i = 0; i < Count; i++)
                names[i] = this[i].Name;
            return names;
        }

        public new CProcessAspectList Select(IProcessObjectSelectCondition condition)
        {
            return (CProcessAspectList)base.Select(condition);
        }
    }
    #endregion
}
