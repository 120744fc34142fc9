/*
 * Maintains an in-memory mirror of process values. Blocks of tags and a tree of groups are built
 * from model tables, and values move between these tags and a transaction provider through read
 * and write orders. Create builds blocks and then groups; Init initializes them, fetches server
 * transaction ids, builds navigation trees and creates the reused cyclic read order. Register and
 * Deregister calls mark what to acquire and set a flag in m_State, and NotifyChange then flushes
 * pending writes, rebuilds the cyclic order from the registered tags and restarts acquisition.
 * DoWork drains posted orders, reads the cyclic order, fires triggers and writes picked-up values,
 * while m_Mutex guards block and tag data.
 */
using LANTAVIA.Libraries.Core;
using LANTAVIA.Libraries.EventLog;
using LANTAVIA.Libraries.IpcNet;
using System;

namespace LANTAVIA.Libraries.ProcessModel
{
    // =============================================================
    // === class LANTAVIA.Libraries.ProcessModel.CProcessMirror       ===
	// =============================================================
    public abstract class CProcessMirror: CProcessTransSource, IProcessMirrorGlobalData,
		IProcessGroupCreator, IProcessBlockCreator
    {
		// =========================================================
		// === Common                                            ===
		// =========================================================

        internal delegate bool DoProcessOrderDelegate(CProcessOrder order);

		/// <summary>
		/// Separator that OrderDump appends after each tag's dump line. It is a carriage return
		/// character, not a newline.
		/// </summary>
		private static char cLineFeed = '\r';

        /// <summary>
        /// Result of one completion pass. pmAgain asks CompleteOrder(order) for another pass,
        /// pmCancel makes it return false so the order is not sent, and pmDone ends the loop.
        /// </summary>
        protected internal enum eRepResult { pmAgain, pmCancel, pmDone };
        /// <summary>
        /// Flag positions inside m_State. Each value is cast to int and used as a bit index with
        /// Set, Reset, IsSet and XReset.
        /// </summary>
        private enum eState
        {
            pmsNotifyChange,		// not yet processed register triggers
            pmsMadeUpNotify,		// process pending register trigger
            pmsReadProtect,		    // no ReadTag
            pmsWriteProtect,		// no WriteTag
            pmsCancelOnRWFails,	// cancel operation if read or write fails
			/// <summary>
			/// Set by SetValue when a value is forced. DoWork reads and clears it at the top of
			/// each pass and repeats its read/write pass while it was set.
			/// </summary>
			pmsReadBackImdtly		// improve performance for setpoint changes
		}

		private CStopWatch	gStopWatch = new CStopWatch();

        /// <summary>
        /// Bitmask of eState flags shared by the register, notify, protect and DoWork paths. Most
        /// changes happen while m_Mutex is held, but NotifyChange and DoWork also touch it.
        /// </summary>
        private CBitmask  m_State = new CBitmask();

        /// <summary>
        /// Every group that was created successfully from the group table, whether root or not.
        /// </summary>
        private CProcessGroupList		m_Groups = new CProcessGroupList();
		/// <summary>
		/// Roots whose navigation tree was built. CreateGroups only reserves capacity here, and
		/// MakeNavigationTrees adds the entries.
		/// </summary>
		private CProcessGroupList		m_RootGroups = new CProcessGroupList();
        /// <summary>
        /// Every block of the mirror. It also keeps a reference subset of acquired block indices
        /// (AddRef, GetRefBlock, RefCount), which NotifyChange rebuilds and the write, trigger and
        /// cyclic read paths walk.
        /// </summary>
        private CProcessBlockList		m_Blocks = new CProcessBlockList();
        /// <summary>
        /// Stays null until Create finishes. The history and restore methods below dereference it
        /// without a check.
        /// </summary>
        private CProcessHistory			m_History = null;


		// =========================================================
		// === Exclusive access                                  ===
		// =========================================================

        protected CSyncMutex	m_Mutex = new CSyncMutex();


		// =========================================================
		// === Cyclic reads of Process                           ===
		// =========================================================

        private CProcessOrder		m_CyclicReadOrder = null;


        // for nested ReadOrder
        private int					m_Nested = 0;

        // === navigation group
        private CProcessGroup		m_FANavigate = null;

        // not to be used for client
        private CProcessMirror() : base(null)
        { }

        /// <summary>
        /// Hands the transaction provider to the base class. Every order call below goes through
        /// the inherited m_Provider.
        /// </summary>
        public CProcessMirror(IProcessTransProvider provider)
            : base(provider)
        { }

		// for derived constructors
		public CProcessMirror(CProcessMirror mirror, IProcessTransProvider transProvider, ICloneProvider cloneProvider)
			: base(transProvider)
		{ }

		/// <summary>
		/// Looks a tag up by transaction id. The inherited m_TransTagList is used as a direct index
		/// by MirrorId when the list exists and the id is in range; otherwise the blocks are
		/// searched.
		/// </summary>
		private CProcessTag GetTag(IProcessTransId transId)
		{
			// Example: with 10 entries, MirrorId 4 returns m_TransTagList[4], while MirrorId 12 or
			// a null list falls through to m_Blocks.GetTag.
			if ((m_TransTagList != null) && (transId.MirrorId < m_TransTagList.Count))
				return m_TransTagList[transId.MirrorId];
			return m_Blocks.GetTag(transId);
		}
		// === block config ================================================
		// =================================================================

		// create groups from table
        private bool CreateGroups(CProcessModelBase modelBase, CProcessGroupTable table)
		{
			CTraceLog.TraceCC(EventLog, "Creating groups");
			// Builds one CProcessGroup per table row and counts the roots, so that m_RootGroups
			// can be given its capacity at the end.
			int nGroups = table.GroupCount;
			bool res = true;

			int count = 0;
			int rootCount = 0;
			// res takes the allocation result. If the allocation fails, no group is built, the log
			// reports 0 of n, and false is returned.
			if (res = m_Groups.Alloc(nGroups))
			{
				for (int i = 0; i < nGroups; i++)
				{
					string id = table.GetGroupId(i);
					string name = table.GetGroupName(i);
					// Each group comes from the model base's creator for this mirror. By default
					// that is this class's IProcessGroupCreator, which delegates to the abstract
					// CreateGroup.
					IProcessGroupCreator group = modelBase.GetGroupCreator(this);
					CProcessGroup pGroup = group.CreateGroup(id);
					// A group whose Create fails is logged and skipped. It does not make the
					// overall result false, so the caller sees success with fewer groups.
					if (!pGroup.Create(modelBase, id, m_Blocks))
					{
						CTraceLog.TraceErrorCC(EventLog, "Error creating group {0}\n", name);
						continue;
					}
					m_Groups.Add(pGroup);
					// Only roots are counted here. They are added to m_RootGroups later, once
					// their navigation tree has been built.
					if (pGroup.IsRoot)
						rootCount++;
					count++;
				}
			}
            // Example: with 8 table rows of which one fails to create, this logs "7 of 8 groups
            // created".
            CTraceLog.TraceCC(EventLog, "{0} of {1} groups created", count, nGroups);
			// Root capacity is reserved only when at least one root exists. A failed allocation
			// turns the overall result false.
			if (rootCount > 0)
				res &= m_RootGroups.Alloc(rootCount);
			return res;
		}

		// create blocks from "blocks" table
		private bool CreateBlockList(CProcessModelBase modelBase, CProcessBlockTable table,
			CProcessBlockList blocks, bool reserve)
		{
			// An unopened table returns false at once, so Close is not called on this path.
			if (!table.Open())
			{
				CTraceLog.TraceErrorCC(EventLog, "Error opening block table\n");
				return false;
			}
			int nBlocks = table.BlockCount;
			bool res = true;

			// Blocks are only created when the capacity allocation succeeds. The log line and
			// Close run in either case.
			if (res = blocks.Alloc(nBlocks, true))
				res &= CreateBlocks(modelBase, table, blocks);
			CTraceLog.TraceCC(EventLog, "Blocks created");
			table.Close();
			return res;
		}
		private bool CreateBlockList(CProcessModelBase modelBase, CProcessBlockTable table,
			CProcessBlockList blocks)
		{
			// Convenience overload that passes false for the reserve flag.
			return CreateBlockList(modelBase, table, blocks, false);
		}

		

		// =================================================================
		// === Register ================================================
        // =================================================================

        private CProcessBlockList GetListToRegister(CProcessKey[] blockKeys)
        {
			// A null key array, or a single empty key, means all blocks. The live m_Blocks list
			// itself is returned, not a copy.
			if ((blockKeys == null) || ((blockKeys.Length == 1) && blockKeys[0].IsEmpty))
				return m_Blocks;

            // create blocklist from key list
			CProcessBlockList blocks = new CProcessBlockList();
            // Capacity is set for every key. Keys that Find cannot resolve (-1) are dropped, so
            // the result may be shorter than the key list, or empty.
            blocks.Alloc(blockKeys.Length);
			for (int i = 0; i < blockKeys.Length; i++)
			{
                int index = m_Blocks.Find(blockKeys[i]);
                if (index != -1)
                    blocks.Add(m_Blocks[index]);
			}
            return blocks;
        }

       private bool Register(CProcessKey[] blockKeys, string[] names, CProcessBlock.eRegType regType, CProcessTrigger trigger, bool notify)
		{
			// Registering with no blocks at all is logged and refused before the mutex is taken.
			if (m_Blocks.Count == 0)
			{
				CTraceLog.TraceErrorCC(EventLog, "No blocks defined at register");
				return false;
			}

            bool res = false;

			// If the mutex cannot be signalled, nothing is registered and false is returned.
			if (! m_Mutex.SignalWait())
				return false;
			try
			{
                CProcessBlockList blocks = GetListToRegister(blockKeys);

				// The result only says that at least one block matched the keys. It does not say
				// whether any block accepted the registration.
				res = (blocks.Count > 0);

                for (int k = 0; k < blocks.Count; k++)
                {
                    CProcessBlock block = blocks[k];
                    if (block == null)
                        continue;

                    bool isAcquired = block.IsAcquired;
					bool add = false;
					// rtTag hands the whole names array to the block, including null when a whole
					// block is registered. Other registration types act only when exactly one name
					// is given.
					switch (regType)
					{
						case CProcessBlock.eRegType.rtTag:
							add = block.Register(names, trigger);
							break;
						default:
							if ((names != null) && (names.Length == 1))
								add = block.Register(names[0], regType, trigger);
							break;
					}
					if (add)
					{
                        // Any accepted registration marks the acquisition set as changed, so the
                        // next NotifyChange rebuilds the cyclic order.
                        m_State.Set((int)eState.pmsNotifyChange);
					}
                }
                if (res)
                {
                    if (notify)
                    {
                        // If the cyclic order is not being processed, acquisition is rebuilt
                        // immediately. Otherwise pmsMadeUpNotify records the pending change.
                        // m_CyclicReadOrder is created in Init, so a notifying call needs Init to
                        // have run.
                        if (m_CyclicReadOrder.IsNotProcessed)
                            NotifyChange(m_CyclicReadOrder);
                        else
                            m_State.Set((int)eState.pmsMadeUpNotify);
                    }
                }
            }
			catch (Exception ex)
			{
				// Every exception is caught here, so control always reaches the Release below.
				CTraceLog.TraceErrorExceptionCC(EventLog, ex);
			}
			m_Mutex.Release();
			return res;
		}

		// return true: external synchronisierung möglich
        private bool Deregister(CProcessKey[] blockKeys, string[] names, CProcessBlock.eRegType regType, CProcessTrigger trigger, bool notify)
		{
            // Same flow as Register with the block Deregister calls. There is no empty-block
            // check: with no blocks, the list is empty and false is returned.
            bool res = false;

			if (! m_Mutex.SignalWait())
				return false;
			try
			{
                CProcessBlockList blocks = GetListToRegister(blockKeys);

				res = (blocks.Count > 0);

                for (int k = 0; k < blocks.Count; k++)
                {
                    CProcessBlock block = blocks[k];
                    if (block == null)
                        continue;

                    bool isAcquired = block.IsAcquired;
					bool remove = false;
					switch (regType)
					{
						case CProcessBlock.eRegType.rtTag:
							remove = block.Deregister(names, trigger);
							break;
						default:
							if ((names != null) && (names.Length == 1))
								remove = block.Deregister(names[0], regType, trigger);
							break;
					}
					if (remove)
					{
                        m_State.Set((int)eState.pmsNotifyChange);
					}
                }
                if (res)
                {
                    if (notify)
                    {
                        if (m_CyclicReadOrder.IsNotProcessed)
                            NotifyChange(m_CyclicReadOrder);
                        else
                            m_State.Set((int)eState.pmsMadeUpNotify);
                    }
                }
            }
			catch (Exception ex)
			{
				CTraceLog.TraceErrorExceptionCC(EventLog, ex);
			}
			m_Mutex.Release();
			return res;
		}

        // --------------------------------------------------------
        // --- aspect register support
        // --------------------------------------------------------

        // get static TransId from TransIdList
		private IProcessTransId ReadTransId(CProcessBlock block, object[] serverArgs)
		{
			// Resolves a transaction id for every tag of one block and returns the largest
			// MirrorId among the valid ids.
			CProcessTagList tags = block.Tags;
			string blockName = block.Name;
            // The result starts at cMinTransID, so a block without any valid id returns that
            // value.
            IProcessTransId maxTransId = CProcessTag.cMinTransID;
            // get all static TransIDs from ProcessData
			for (int k = 0; k < tags.Count; k++)
			{
				CProcessTag tag = tags[k];
				if (tag == null)
					continue;

                // sinumerik
				if (block.IsNonControl)
					blockName = tag.BlockRef;

				IProcessTransId transId = tag.TransId;
				// With an empty block name the tag keeps its current TransId, and the assignment
				// below stores it back unchanged.
				if (blockName != string.Empty)
				{
					string tagName = tag.Address;
					TypeCode typeCode = tag.DataType;
                    // Internal tags get cInternalTransID without asking the provider.
                    if (tag.IsInternal)
					    transId = CProcessTag.cInternalTransID;
                    else
                    {
					    // The tag's current id and serverArgs are passed to the provider along
					    // with name, address and data type.
					    transId = m_Provider.GetTransId(blockName, tagName, typeCode,
						    transId, serverArgs);
					    // An invalid id is only logged. It is still stored into the tag below, but
					    // it never raises the maximum.
					    if (transId.Equals(CProcessTag.cInvTransID))
					    {
						    string blockType = block.Type;
						    string ElementName = tag.Name;
						    CTraceLog.TraceWarningCC(EventLog, "TransactionID {0}.{1} (Type: {2}) not found\n",
							    blockName, ElementName, blockType);
					    }
                        else
                            if (transId.MirrorId > maxTransId.MirrorId)
                                maxTransId = transId;
                    }
                    }
                tag.TransId = transId;
			}
            return maxTransId;
		}


		// == PRIMITIVE: for synchronous create of blocklist
		private bool CreateBlocks(CProcessModelBase modelBase, CProcessBlockTable table, CProcessBlockList blocks)
		{
			int nBlocks = table.BlockCount;
			bool noError = true;
			for (int i = 0; i < nBlocks; i++)
			{
				// Placeholders that GetBlockInfo overwrites through ref for row i.
				CProcessKey key = CProcessKey.cEmptyKey;
				string type = string.Empty;
				table.GetBlockInfo(i, ref key, ref type);
				IProcessBlockCreator block = modelBase.GetBlockCreator(this);
				CProcessBlock pBlock = block.CreateBlock(key);
				// A null block, or one whose Create fails, is logged and left out of the list.
				// Later rows are still processed.
				if ((pBlock == null) || (! pBlock.Create(modelBase, key, type)))
				{
					CTraceLog.TraceErrorCC(EventLog, "Error creating block {0} ({1})\n", key.Name, type);
					continue;
				}
				blocks.Add(pBlock);
			}
			return noError;
		}

		// get a tag that must be acquired
		private CProcessTag GetAquiredTag(CProcessKey blockKey, string tagName)
		{
			// An empty key or an empty tag name is rejected with a logged error and null.
			if ((blockKey.IsEmpty) || (tagName == ""))
			{
				CTraceLog.TraceErrorCC(EventLog, "Invalid tag or blockname");
				return null;
			}
			CProcessBlock block = m_Blocks.GetBlock(blockKey);
			if (block == null)
				return null;
			CProcessTag tag = block.GetTag(tagName);
			if (tag == null)
				return null;
			// A tag that is not acquired is logged as an error but still returned, so callers read
			// or write it anyway.
			if (! tag.IsAcquired)
			{
                string blockName = block.Name;
                string blockType = block.Type;
                CTraceLog.TraceErrorCC(EventLog, "Tag {0}.{1} ({2}) is not acquired", blockName, tagName, blockType);
			}
			return tag;
		}

        private CProcessTag GetAquiredTag(CProcessTag tag)
        {
            if (tag == null)
                return null;
            // Replaces the caller's tag object with the tag the mirror indexes under the same
            // TransId. The result is null when no such tag exists.
            tag = GetTag(tag.TransId);
            if (tag == null)
                return null;
            return tag;
        }

		private bool SetValue(CProcessTag tag, CProcessValue prcValue, bool isAquired,
            bool forced, IHistoryLinkOriginator originator)
		{
            // isAquired true means the caller already looked the tag up by key and name. Otherwise
            // the tag is resolved again through its TransId.
            if (! isAquired)
                tag = GetAquiredTag(tag);
            if (tag == null)
                return false;
            // Wraps the originator and the shared history, so the tag's SetValue can record the
            // change against that originator.
            CProcessHistoryProvider provider = new CProcessHistoryProvider(originator, m_History);
			bool res = tag.SetValue(prcValue, true, provider);

			// force thru read
            if (forced)
            {
                // A forced value sets the read-back flag for DoWork and posts an empty read order.
                // The provider then calls back through AsyncCallbackProcessOrder.
                m_State.Set((int)eState.pmsReadBackImdtly);
                PostForceOrder();
            }
			return res;
		}

        // === post s7 offline value
        private bool PostForceOrder()
        {
            // Empty read order taken from the provider with no order type and no arguments. It is
            // cleared and wired to the async callback before posting.
            CProcessOrder order = m_Provider.GetReadOrder(null, null);
            if (order == null)
                return false;
            order.Clear();
            order.ServerCallback = AsyncCallbackProcessOrder;
            return m_Provider.PostOrder(order);
        }

        private bool IsNotPostable
        {
            get
            {
                // True while DoProcessOrder is running (m_Nested > 0) and the provider reports
                // nested transactions. Callers then process synchronously instead of posting.
                return ((m_Nested > 0) && (m_Provider.IsNestedTransaction));
            }
        }

        // should only be used for OfflineRead
        private bool ReadTagValue(CProcessOrder order, CProcessTag tag, ref CProcessValue prcValue)
        {
            // takes values by value from order vector
            order.ServerCallback = null;
            // The read is synchronous, because the server callback is cleared first. The value in
            // slot 0 is taken whether or not the read succeeded.
            bool res = ReadProcessOrder(order);
            prcValue = order.GetProcessValue(0);
            // The mirror's tag is updated only when a tag is given and slot 0 holds that tag's id.
            // ReadTagDirect passes null, so only the caller receives the value.
            if ((tag != null) && (order.GetTransId(0).Equals(tag.TransId)))
                tag.SetValue(prcValue);
            return res;
        }

        // returns failCount
        private int ReadOrder(bool isAsync, bool isForcedSync, CProcessOrder readOrder)
        {
            // The posted path yields 0. The synchronous path yields ReadOrder's result: -1 on
            // failure, otherwise 0 or the count from the callback.
            if (readOrder == null)
                return 0;
            int failCount = 0;
            try
            {
                // An async request is posted with AsyncCallbackProcessOrder as callback, unless
                // nesting forces it to run synchronously.
                if ((isAsync) && (!isForcedSync))
                {
                    readOrder.ServerCallback = AsyncCallbackProcessOrder;
                    m_Provider.PostOrder(readOrder);
                }
                else
                {
                    readOrder.ServerCallback = null;
                    int count = ReadOrder(readOrder);
                    failCount = count;
                }
            }
            catch (Exception ex)
            {
                CTraceLog.TraceErrorExceptionCC(EventLog, ex);
            }
            return failCount;
        }

		// externe read
        private int ReadTagList(CProcessTagList tagList, 
            CProcessOrderClient client, object[] transArgs)
		{
			// The order type comes from the client, or is null without a client. A null client
			// also means a synchronous read.
			if (tagList == null)
				return 0;
            Type orderType = (client == null) ? null : client.OrderType;
            CProcessOrder readOrder = m_Provider.GetReadOrder(orderType, transArgs);
            if (readOrder == null)
                return 0;
            // Inside a nested transaction the read must run synchronously, because posting would
            // not be processed in time.
            bool isForcedSync = IsNotPostable;
            bool isAsync = (client != null) && client.IsAsynchron;
			try
			{
                // The tag list fills the order, and the client is attached so its callback sees
                // the result.
                tagList.BuildOrder(readOrder);
                readOrder.Client = client;
				return ReadOrder(isAsync, isForcedSync, readOrder);
			}
			catch (Exception ex)
			{
				CTraceLog.TraceErrorExceptionCC(EventLog, ex);
			}
			// Reached only after an exception. On the normal path the order is not released here;
			// after a successful synchronous read, CallbackProcessOrder releases it.
			m_Provider.ReleaseOrder(readOrder);
			return 0;
		}

        // returns failCount
        private int WriteOrder(bool isAsync, bool isForcedSync, CProcessOrder writeOrder)
        {
            // Same dispatch as the read variant. A synchronous write returns WriteOrder's result,
            // where -1 means failure.
            if (writeOrder == null)
                return 0;
            int failCount = 0;
            try
            {
                if ((isAsync) && (!isForcedSync))
                {
                    writeOrder.ServerCallback = AsyncCallbackProcessOrder;
                    m_Provider.PostOrder(writeOrder);
                }
                else
                {
                    writeOrder.ServerCallback = null;
                    failCount = WriteOrder(writeOrder);
                }
            }
            catch (Exception ex)
            {
				CTraceLog.TraceErrorExceptionCC(EventLog, ex);
			}
            return failCount;
        }

        // externe write
        private int WriteTagList(CProcessTagList tagList, CProcessOrderClient client, object[] transArgs)
        {
			// Builds a write order from the tag list, choosing synchronous or posted handling from
			// the client and the nesting state, as ReadTagList does.
			if (tagList == null)
				return 0;
            Type orderType = (client == null) ? null : client.OrderType;
            // The false argument is passed to GetWriteOrder unchanged, as in every other write
            // order request in this class.
            CProcessOrder writeOrder = m_Provider.GetWriteOrder(orderType, false, transArgs);
            if (writeOrder == null)
                return 0;
            bool isForcedSync = IsNotPostable;
            bool isAsync = (client != null) && client.IsAsynchron;
			try
			{
                tagList.BuildOrder(writeOrder);
                writeOrder.Client = client;
				return WriteOrder(isAsync, isForcedSync, writeOrder);
			}
			catch (Exception ex)
			{
				CTraceLog.TraceErrorExceptionCC(EventLog, ex);
			}
			// Only the exception path releases the order here.
			m_Provider.ReleaseOrder(writeOrder);
			return 0;

        }


        // collect dependend variables
        private int ResolveDepend(ref int rsvCount)
        {
            // One pass of dependency resolution over every block. ResolveTags repeats it until a
            // pass resolves nothing.
            int resCount = 0;
            for (int i = 0; i < m_Blocks.Count; i++)
            {
                CProcessBlock block = m_Blocks[i];
                resCount += block.ResolveDepend(null);
            }
            // rsvCount accumulates across passes. Example: passes resolving 4, 1 and 0 leave
            // rsvCount at 5.
            rsvCount += resCount;
            return resCount;
        }

        private void NotifyRecorded(CProcessTransIdList transIds)
        {
            for (int i = 0; i < transIds.Count; i++)
            {
                // Each id must map to a tag, since the result is used without a null check.
                CProcessTag tag = GetTag(transIds[i]);
                tag.NotifyRecorded();
            }
        }

        // === order callbacks =========================================
        // =============================================================

        private bool DoProcessOrder(CProcessOrder order, DoProcessOrderDelegate pDelegate)
        {
			// Sends an order through the provider in three steps: confirm, complete, then run the
			// given read or write delegate.
			if ((m_Provider == null) || (order == null))
				return false;

            // nested transactions aren't synchron!!
            m_Nested++;
            bool isNowSent = false;
            try
            {
                isNowSent = m_Provider.ConfirmProcessOrder(order);
                isNowSent = isNowSent && CompleteOrder(order);
            }
			catch (Exception ex)
			{
				CTraceLog.TraceErrorExceptionCC(EventLog, ex);
			}
            // The decrement comes after the catch, so the counter stays balanced even when
            // confirmation throws.
            m_Nested--;
            if (! isNowSent)
                return false;
            // If every entry was suspended by ConfirmOrder there is nothing to send. Example:
            // Count 3 and Suspended 3 returns false without calling the provider.
            if (order.Count == order.Suspended)
                return false;
            order.SetSubmitted();
            return pDelegate(order);
        }

        // ===========================================================================
        // === primitives ============================================================



		// === executed setup ====================================================
		// =======================================================================

		// set global data interface for all blocks
		protected internal void SetGlobalData(CProcessBlockList blocks)
		{
			// Gives every block this mirror as its IProcessMirrorGlobalData. Null slots are
			// skipped.
			for (int i = 0; i < blocks.Count; i++)
			{
				CProcessBlock pBlock = blocks[i];
				if (pBlock != null)
					pBlock.GlobalData = this;
			}
		}

		// === executed main ===================================================
		// =====================================================================


		// === server read/write primitives ===============================
		// ================================================================

		// active only
		protected internal CProcessOrder.eState CancelOrder(CProcessOrder order)
		{
			// An order that is already canceled reports osCanceled without asking the provider.
			if (order.IsCanceled)
				return CProcessOrder.eState.osCanceled;
			return m_Provider.CancelOrder(order);
		}

		// active / synchron
		protected internal int ReadOrder(CProcessOrder order)
		{
			// Empty orders and read protection both return 0 without touching the server.
			if (order.Count == 0)
				return 0;

			if (IsReadProtect)
				return 0;
			// On failure the order is canceled. -1 is returned only when the cancel does not reach
			// osCanceled.
			bool res = ReadProcessOrder(order);
			if (! res)
			{
				if (CancelOrder(order) != CProcessOrder.eState.osCanceled)
					return -1;
				// else
				return 0;
			}

			// Asynchronous orders return 0 here, and their result arrives later through the
			// callback.
			if (order.IsSynchron)
			{
				if (order.IsSucceeded)
					return	CallbackProcessOrder(order);
				// A synchronous order that did not succeed is finished with Done. It counts as an
				// error only when no entry failed or was canceled.
				bool allSuspended = order.IsAnyFailed || order.IsAnyCanceled;
				order.Done();
				if (! allSuspended)
				{
					CTraceLog.TraceErrorCC(EventLog, "A synchronous order was not read synchronously");
					return -1;
				}
			}
			return 0;
		}

		// active / synchron
		protected internal int WriteOrder(CProcessOrder order)
		{
			// Same steps as ReadOrder, but no protect flag is tested here. WriteTags checks
			// IsWriteProtect before it calls this.
			if (order.Count == 0)
				return 0;

			bool res = WriteProcessOrder(order);
			if (! res)
			{
				if (CancelOrder(order) != CProcessOrder.eState.osCanceled)
					return -1;
				// else
				return 0;
			}
			if (order.IsSynchron)
			{
				if (order.IsSucceeded)
					return CallbackProcessOrder(order);
				bool allSuspended = order.IsAnyFailed || order.IsAnyCanceled;
				order.Done();
				if (! allSuspended)
				{
					CTraceLog.TraceErrorCC(EventLog, "A synchronous order was not written synchronously");
					return -1;
				}
			}
			return 0;
		}


		// running
		protected internal bool DoPostedOrder(CProcessOrder order)
		{
            // find orders to do an send
            bool processed = order.IsProcessable;
            // Only processable orders are executed. Anything else is released at the end.
            if (processed)
            {
                try
                {
                    // An order flagged for both write and read runs both, in that order, and the
                    // read's count is the one kept.
                    int count = 0;
                    // === write
                    if (order.IsWrite)
                        count = WriteOrder(order);
                    // === read
                    if (order.IsRead)
                        count = ReadOrder(order);
                    // On success the order is not released here; the completion callback path owns
                    // it.
                    if (count >= 0)
                        return true;
                }
                catch (Exception ex)
                {
                    CTraceLog.TraceErrorExceptionCC(EventLog, ex);
                }
            }
            m_Provider.ReleaseOrder(order);
            return false;
		}

		// running / all orders
		protected internal int DoPostedOrders()
		{
            // Drains the provider's posted queue until GetPostedOrder returns null. Each order is
            // dispatched by its state.
            if (m_Provider == null)
				return -1;

			int count = 0;

			try
			{
				CProcessOrder order = m_Provider.GetPostedOrder();
				int rcount = 0;
				while (order != null)
				{
                    // A terminate order ends the drain at once with -1, which makes DoWork return
                    // false.
                    if (order.IsTerminate)
					    // terminate read order
						return -1;
                    // An order with no entries is marked canceled before its state is read.
                    if (order.Count == 0)
                        order.SetCanceled();

                    // next for read, future for write
                    CProcessOrder.eState state = order.State;
                    // The state is sampled once. The branches are tried in this order: ready
                    // executes, completed runs the callback, canceled runs the callback, and
                    // anything else is released.
                    bool isReady = (state == CProcessOrder.eState.osReady);
                    bool isCanceled = order.IsCanceled;
                    bool isCompleted = order.IsCompleted;
                    if (isReady)
                    {
                        if (DoPostedOrder(order))
                            rcount++;
                    }
                    else if (isCompleted)
                    {
                        if (CallbackProcessOrder(order) >= 0)
                            rcount++;
                    }
                    else if (isCanceled)
                    {
                        // The callback on a canceled order finishes it with Done and releases it,
                        // unless it is the cyclic order.
                        CallbackProcessOrder(order);
                    }
                    else
					    m_Provider.ReleaseOrder(order);
                    order = m_Provider.GetPostedOrder();
				}
			}
			catch (Exception ex)
			{
				CTraceLog.TraceErrorExceptionCC(EventLog, ex);
			}

			return count;
		}


		// running / single order for passive order call back
		protected internal int CallbackReadOrder(CProcessOrder order)
		{
			// Handles a successful read. Tags first adjust the order, then the data is copied into
			// the blocks under the mutex, and the follow-up work runs after the mutex is released.
			if (!order.IsSucceeded)
				return -1;

			// Lets each tag adjust its slot before the values are copied into the mirror.
			OrderCompleted(order);

			// first release lock to avoid deadlocks
			if (! ConfirmAcceptOrder(order))
			    return 0;
            // Reached only if the derived class accepts the order. Rejection returns 0 before the
            // mutex is taken and before any tag is read.
            order.ClearCounter();

			int count = 0;

			// A failed mutex signal returns -1, even though OrderCompleted has already run.
			if (! m_Mutex.SignalWait())
				return -1;

			try
			{
				// An order that is not sync-registered is applied to every block. Otherwise only
				// the referenced (acquired) blocks are visited.
				if (! order.IsSyncRegistered)
				{
					for (int i = 0; i < m_Blocks.Count; i++)
					{
						CProcessBlock block = m_Blocks[i];
						if (block != null)
							count += block.ReadTags(order, null);
					}
				}
				else
				{
					for (int i = 0; i < m_Blocks.RefCount; i++)
					{
						CProcessBlock block = m_Blocks.GetRefBlock(i);
						if (block != null)
							count += block.ReadTags(order, null);
					}
				}
			}
			catch (Exception ex)
			{
				CTraceLog.TraceErrorExceptionCC(EventLog, ex);
			}
			m_Mutex.Release();

			bool isFaultAnalysis = order.IsFaultAnalysis;
            // Events reported by the read, or an explicit fault-analysis request from
            // CyclicReadTags, trigger ProcessFaultAnalysis.
            if ((order.Events > 0) || isFaultAnalysis)
            {
                ProcessFaultAnalysis();
            }

            // When values changed, dependent tags are resolved and written out. This runs without
            // holding m_Mutex.
            if (order.Changed != 0)
			{
				CTraceLog.TraceCC(EventLog, "CallbackReadOrder: {0} changed, {1} triggered\n", order.Changed, order.Trigger);
                ResolveTags();
			}
			// now resolve references again
			ResponseOrder(order);
			order.ResetSuspended();
			order.Done();
			// Only the cyclic order triggers a rebuild check, and NotifyChange acts only if a
			// registration change is pending.
			if (order == m_CyclicReadOrder)
				NotifyChange(order);
			return count;
		}

		// running / single order for passive order call back
		protected internal int CallbackWriteOrder(CProcessOrder order)
		{
			// A failed write returns -1 without Done. A successful one returns the number of
			// entries.
			if (!order.IsSucceeded)
				return -1;

			OrderCompleted(order);
			ResponseOrder(order);
			order.ResetSuspended();
			order.Done();
			return order.Count;
		}

		// running / single order for passive order call back
		protected internal int CallbackProcessOrder(CProcessOrder order)
		{
			int count = 0;

			try
			{
                // Dispatches a finished order to the read or write handler. A failed order is just
                // finished with Done.
                if (order.IsSucceeded)
				{
					if (order.IsRead)
						count = CallbackReadOrder(order);
					else
						count = CallbackWriteOrder(order);
				}
				else
				{
					order.Done();
				}
			}
			catch (Exception ex)
			{
				CTraceLog.TraceErrorExceptionCC(EventLog, ex);
			}
			// The object casts force reference comparison. The cyclic order is reused, so it is
			// the one order never released here.
			if ((object)m_CyclicReadOrder != (object)order)
				m_Provider.ReleaseOrder(order);
			return count;
		}

		// running (only async)
		protected internal bool AsyncCallbackProcessOrder(CProcessOrder order)
		{
            // wenn im nested callback, simuliere asynchrone verarbeitung
            if (IsNotPostable)
                return (CallbackProcessOrder(order) >= 0);
            return m_Provider.PostOrder(order);
        }

        // prepare data for order before sending to server
        // repeated answer from server: triggered by request of mirror
        protected internal eRepResult CompleteOrder(CProcessOrder order, CProcessOrder additional,
            int retries)
        {
            // Base pass: clears the additional order and reports pmDone, so no extra tags are
            // requested.
            additional.Clear();
            return eRepResult.pmDone;
        }

        // prepare data for order before sending to server
        // repeated answer from server: triggered by request of prc

        protected internal bool CompleteOrder(CProcessOrder order)
        {
            // Entries whose tag rejects the order are suspended before any completion pass runs.
            ConfirmOrder(order);
            int retry = 0;
            // Empty clone that collects the extra tags a completion pass asks for.
            CProcessOrder additional = order.CloneEmpty();
            // The update clause resets res to pmAgain, so the loop ends only through break or
            // return. With the base three-argument overload it breaks after the first pass.
            for (eRepResult res = eRepResult.pmAgain; res == eRepResult.pmAgain; res = eRepResult.pmAgain)
            {
                res = CompleteOrder(order, additional, retry++);

                if (res == eRepResult.pmCancel)
                    return false;
                if ((res == eRepResult.pmDone) || (additional.Count == 0))
                    break;
                // ConfirmOrder returns the number of suspended entries. 0 ends the loop, and the
                // current additional entries are kept.
                if (ConfirmOrder(additional) == 0)
                {
                    res = eRepResult.pmDone;
                    break;
                }
                additional.Clear();
            }

            // transfer references to original transid
            for (int i = 0; i < additional.Count; i++)
            {
                // Tags collected in additional are appended to the original order, so they are
                // sent in the same transaction.
                CProcessTag tag = GetTag(additional.GetTransId(i));
                order.AddTag(tag, false);
            }
            return true;
        }

		// === block management =============================================
		// ==================================================================

        // read BlockConfig and setup blocks
        protected bool CreateBlocks(CProcessModelBase modelBase, CProcessBlockTable table)
        {
            // Builds m_Blocks, points each block at this mirror, and only then creates m_Mutex.
            CTraceLog.TraceCC(EventLog, "Creating blocklist");
            if (!CreateBlockList(modelBase, table, m_Blocks))
            {
                CTraceLog.TraceErrorCC(EventLog, "Error creating block list\n");
                return false;
            }
			SetGlobalData(m_Blocks);
			// m_Mutex.Create is first called here. Creation of the blocks fails the whole step if
			// it fails.
			if (! m_Mutex.Create())
				return false;
            return true;
        }

		protected CProcessBlock GetBlock(CProcessKey blockKey)
		{
			return m_Blocks.GetBlock(blockKey);
		}

		/// <summary>
		/// Key and name lookup without the acquisition check made by GetAquiredTag.
		/// </summary>
		protected CProcessTag GetTag(CProcessKey blockKey, string tagName)
		{
			return m_Blocks.GetTag(blockKey, tagName);
		}

        protected CProcessTagList GetTagListFromTransIdList(CProcessTransIdList transIds, CProcessTagList.eCompare compare)
        {
			CProcessTagList tags = new CProcessTagList();
            // If allocation fails, an empty list is returned. Ids with no matching tag under the
            // given compare mode are skipped.
            if (! tags.Alloc((long)transIds.Count))
                return tags;
			for (int i = 0; i < transIds.Count; i++)
			{
                CProcessTag tag = m_Blocks.GetTag(transIds[i], compare);
                if (tag != null)
					tags.Add(tag);
			}
            return tags;
		}

		// === navigation trees ============================================
		// =================================================================

		// create navigation tree
		protected bool MakeNavigationTrees(CProcessModelBase modelBase)
		{
			// Each root builds its tree from all groups. Only roots that succeed are added to
			// m_RootGroups.
			CTraceLog.TraceCC(EventLog, "Create navigation trees");
			bool res = true;
			for (int i = 0; i < m_Groups.Count; i++)
			{
				CProcessGroup group = m_Groups[i];
				if (group.IsRoot)
				{
					if (group.MakeNavigationTree(modelBase, m_Groups, group.Type, null))
						m_RootGroups.Add(group);
					else
					{
						// A failed tree is logged and makes the result false, but the remaining
						// roots are still processed.
						CTraceLog.TraceErrorCC(EventLog, "Error creating Grouptree {0}", group.Name);
						res = false;
					}
				}
			}
			CTraceLog.TraceCC(EventLog, "{0} Navigation trees created", m_RootGroups.Count);
			return res;
		}


		// === block initialisation ============================================
		// =====================================================================


        // init blocklist after their subblocks are initialized
		protected bool InitGroups(CProcessModelBase modelBase, CProcessGroupList groups)
		{
			bool res = true;
			// res &= keeps calling Init on every group after a failure. Example: results true,
			// false, true give false, and all three groups are initialized.
			for (int i = 0; i < groups.Count; i++)
			{
				CProcessGroup group = groups[i];
				if (group != null)
					res &= group.Init(modelBase);
			}
			return res;
		}

        // init blocklist after their subblocks are initialized
		protected bool InitBlocks(CProcessModelBase modelBase, CProcessBlockList blocks)
		{
			bool res = true;
			// Same accumulation as InitGroups: every block is initialized even after one fails.
			for (int i = 0; i < blocks.Count; i++)
			{
				CProcessBlock block = blocks[i];
				if (block != null)
					res &= block.Init(modelBase);
			}
			return res;
		}

        // === extern access =================================================
        // ===================================================================

		protected CProcessValue GetValue(CProcessKey blockKey, string tagName)
		{
            // CProcessValue.Empty is returned when the tag cannot be found. A tag that is not
            // acquired still yields its value, after an error is logged.
            CProcessTag tag = GetAquiredTag(blockKey, tagName);
			if (tag == null)
				return CProcessValue.Empty;
			return tag.Value;
		}

		protected CProcessValue GetValue(CProcessTag tag)
		{
			// The caller's tag is resolved again through its TransId before its value is read.
			tag = GetAquiredTag(tag);
			if (tag == null) 
				return CProcessValue.Empty;
			return tag.Value;
		}

		protected bool SetValue(CProcessKey blockKey, string tagName, CProcessValue prcValue,
            bool forced, IHistoryLinkOriginator originator)
		{
            CProcessTag tag = GetAquiredTag(blockKey, tagName);
			if (tag == null)
				return false;

            // true tells the core SetValue that the tag is already resolved, so a second lookup is
            // skipped.
            return SetValue(tag, prcValue, true, forced, originator);
        }

		protected bool SetValue(CProcessTag tag, CProcessValue prcValue,
			bool forced, IHistoryLinkOriginator originator)
		{
			// false makes the core SetValue resolve the tag through its TransId first.
			return SetValue(tag, prcValue, false, forced, originator);
		}


		protected CProcessValue GetEventLevel(CProcessKey blockKey, string eventType)
		{
            // The event level is asked of the group that contains the block. Empty is returned
            // when no group does.
            CProcessGroup group = m_Groups.GetGroup(blockKey);
            CProcessValue prcValue = CProcessValue.Empty;
            if (group == null)
				return prcValue;
			prcValue = group.GetEventLevel(blockKey, eventType);
            return prcValue;
        }


        protected int GroupCount(string groupType)
        {
            // An empty type counts all groups. Otherwise the type must belong to at least one root
            // group.
            if (groupType == string.Empty)
                return m_Groups.Count;
            int i = 0;
            for (i = 0; i < m_RootGroups.Count; i++)
            {
                if (m_RootGroups[i].Type == groupType)
                    break;
            }
            // Example: with roots of types A and B, type C returns 0 even if non-root groups of
            // type C exist.
            if (i == m_RootGroups.Count)
            {
                return 0;
            }
            int count = 0;
            // Counts matching groups over all groups, not only roots.
            for (i = 0; i < m_Groups.Count; i++)
            {
                if (m_Groups[i].Type == groupType)
                    count++;
            }
            return count;
        }

        protected CProcessGroupList GetGroups(string groupType)
        {
            // Capacity comes from GroupCount. A type without a root returns an empty list.
            int count = GroupCount(groupType);
            CProcessGroupList groups = new CProcessGroupList();
            groups.Alloc(count, false);
            if (count == 0)
                return groups;
            for (int j = 0; j < m_Groups.Count; j++)
            {
                CProcessGroup group = m_Groups[j];
                // Uses the same filter as GroupCount, so an empty type copies every group.
                if ((groupType == string.Empty) || (groupType == group.Type))
                    groups.Add(group);
            }
            return groups;
        }


		// === properties ================================================
		// ===============================================================
        protected int BlockCount { get { return m_Blocks.Count; } }

        /// <summary>
        /// Returns the live list, not a copy.
        /// </summary>
        protected CProcessBlockList Blocks { get { return m_Blocks; } }


		// === virtual base behavior =========================================
        // ===================================================================

        protected virtual string GetGenericBlockName(string name)
        {
            // Base mapping returns the name unchanged.
            return name;
        }

        protected virtual bool ConfirmCreate(CProcessModelBase modelBase)
        {
            // Called first by Create, after the model check and before the tables are opened.
            // Returning false stops Create.
            return true;
        }

        protected virtual bool CreateCompleted(CProcessModelBase modelBase)
        {
            // Called by Create after blocks and groups exist, before the group table is closed.
            return true;
        }

        protected virtual bool ConfirmInit(CProcessModelBase modelBase)
        {
            // Called by Init after InitGroups. Its result is ANDed in before InitBlocks runs.
            return true;
        }

        // called for section InitBlocks
        protected virtual bool Init(ICloneProvider provider)
        {
            // Init calls this after InitBlocks, and only when the model base supplies a clone
            // provider.
            return true;
        }

        protected virtual bool InitCompleted(CProcessModelBase modelBase)
        {
            // Last Init hook. A false result is logged and returned, but the cyclic order is still
            // created.
            return true;
        }

        // POST != OPC2.0 / 3.0
        protected virtual bool ConfirmAcceptOrder(CProcessOrder order)
        {
            // Checked by CallbackReadOrder before the mutex is taken. False ends the callback with
            // 0, and no tag is read.
            return true;
        }

        // running / outside GranMutex
        protected virtual int NotifyChange(CProcessOrder order)
        {
            // Rebuilds acquisition only when a registration change is pending. Otherwise it
            // returns 0.
            if (order == null)
                return 0;
			if (m_State.IsSet((int)eState.pmsNotifyChange))
			{
				// Pending writes of the current acquired set are flushed before the reference list
				// changes.
				if (m_Blocks.RefCount > 0)
					WriteTags(true, false);
				CTraceLog.TraceDebugCC(EventLog, "Stop data acquisition ...");
				m_Provider.StopAcquisition(order);
				order.Clear();
				int tagCount = 0;
				// primitive creates order from register information
				m_Blocks.ClearRef();
				for (int i = 0; i < m_Blocks.Count; i++)
				{
					CProcessBlock block = m_Blocks[i];
					tagCount += block.NotifyChange(order);
					if (block.IsAcquired)
						m_Blocks.AddRef(i);
				}
				// Both pending flags are cleared before acquisition is restarted, whether or not
				// the start succeeds.
				m_State.Reset((int)eState.pmsNotifyChange);
                m_State.Reset((int)eState.pmsMadeUpNotify);
				// no locking
				order.SetReady();
				if (m_Provider.StartAcquisition(order))
				{
					CTraceLog.TraceDebugCC(EventLog, "Data acquisition started, acquire {0} tags", tagCount);
					// Returns the number of acquired tags. -1 means the provider could not start
					// acquisition.
					return tagCount;
				}
				// else
				CTraceLog.TraceErrorCC(EventLog, "Error starting data acquisition");
				return -1;
			}
			return 0;
        }

        protected virtual int PickUpWriteTags(CProcessOrder order, bool forced)
        {
            // Only referenced (acquired) blocks contribute. forced is passed to each block, and
            // the order is marked ready even when nothing was picked up.
            order.Clear();
            int tagCount = 0;
            for (int i = 0; i < m_Blocks.RefCount; i++)
            {
                CProcessBlock block = m_Blocks.GetRefBlock(i);
                if (block != null)
                    tagCount += block.PickUpWriteTags(order, forced);
            }
            order.SetReady();
            return tagCount;
        }

        protected virtual int PickUpWriteTagsWait(CProcessOrder order, bool forced)
        {
            int tagCount = 0;
            // A failed mutex signal reports 0 tags, so WriteTags treats it as nothing to write.
            if (!m_Mutex.SignalWait())
                return 0;
			try
			{
				tagCount = PickUpWriteTags(order, forced);
			}
			catch (Exception ex)
			{
				CTraceLog.TraceErrorExceptionCC(EventLog, ex);
			}
			m_Mutex.Release();
			return tagCount;
        }

        // for dequeued cyclic orders only
        protected virtual int CyclicReadTags(bool forceJoin)
        {
            // Returns 0 when read protection is set, when Init has not created the cyclic order,
            // or when the order is empty.
            if (this.IsReadProtect)
                return 0;
			if (m_CyclicReadOrder == null)
				return 0;

            int count = 0;
            if (!m_Mutex.SignalWait())
                return 0;

			try
			{
				count = m_CyclicReadOrder.Count;
				if (count > 0)
				{
					// no locking
					m_CyclicReadOrder.SetReady();
					m_CyclicReadOrder.ServerCallback = null;
					m_CyclicReadOrder.SyncAcquired = true;
					// forceJoin requests fault analysis, which CallbackReadOrder runs after
					// applying the values.
					m_CyclicReadOrder.FaultAnalysis = forceJoin;
				}
			}
			catch (Exception ex)
			{
				CTraceLog.TraceErrorExceptionCC(EventLog, ex);
			}
			m_Mutex.Release();

            if (count == 0)
                return 0;
            // The read runs after the mutex is released. CallbackReadOrder, reached from ReadOrder
            // on success, takes m_Mutex itself.
            count = ReadOrder(m_CyclicReadOrder);
            return count;
        }

        protected virtual int WriteTags(bool syncAcquired, bool forced)
        {
            // Write protection, for example while ResolveTags runs, makes this a no-op that
            // returns 0.
            if (this.IsWriteProtect)
                return 0;

            CProcessOrder order = m_Provider.GetWriteOrder(null, false, null);
            if (order == null)
                return 0;

            int tagCount = 0;
            try
            {
                order.SyncAcquired = true;
                // Pending values from the referenced blocks are gathered under the mutex into a
                // synchronously acquired order.
                tagCount = PickUpWriteTagsWait(order, forced);
                if (tagCount > 0)
                {
                    order.ServerCallback = null;
                    // The write runs synchronously. After success the order is released by
                    // CallbackProcessOrder, so it is not released here.
                    tagCount = WriteOrder(order);
                    return tagCount;
                }
                // else
                order.Done();
            }
			catch (Exception ex)
			{
				CTraceLog.TraceErrorExceptionCC(EventLog, ex);
				// An exception reports -1, and the order is released below.
				tagCount = -1;
			}

            m_Provider.ReleaseOrder(order);
            return tagCount;
        }


        // read last reference tags
        protected virtual bool ResolveTags()
        {
            CStopWatch stopWatch = new CStopWatch();
            stopWatch.Start();

            // While this runs, cyclic reads and WriteTags return 0, because both protect flags are
            // set.
            IsReadWriteProtect = true;

			int rsvCount = 0;
            while (ResolveDepend(ref rsvCount) > 0) ;

            bool res = true;
			if (rsvCount != 0)
			{
				// No write order means the resolved values stay local. Protection is lifted and
				// true returned.
				CProcessOrder order = m_Provider.GetWriteOrder(null, false, null);
				if (order == null)
				{
                    IsReadWriteProtect = false;
                    return true;
                }

				try
				{
					order.Clear();
					int ttlCount = 0;
                    for (int j = 0; j < m_Blocks.Count; j++)
                    {
                        CProcessBlock block = m_Blocks[j];
                        if (block != null)
                            ttlCount += block.PickUpResolvedTags(order);
                    }
                    // WriteProcessOrder is called directly. WriteTags would return 0 here because
                    // IsWriteProtect is set.
                    if (ttlCount != 0)
						res = WriteProcessOrder(order);
                }
				catch (Exception ex)
				{
					CTraceLog.TraceErrorExceptionCC(EventLog, ex);
				}
				m_Provider.ReleaseOrder(order);
			}
            // Logs the elapsed time through the plain debug trace, not the mirror's event log.
            CTraceLog.TraceDebug("time resolving dependencies: {0}",
                stopWatch.SplitTimeSpan.ToString());
            IsReadWriteProtect = false;
			return res;
		}

        // read last reference tags
        protected bool ResolveTagsWait()
        {
            bool res = false;
            if (!m_Mutex.SignalWait())
                return false;
			try
			{
				// Variant that holds m_Mutex for the whole resolution.
				res = ResolveTags();
			}
			catch (Exception ex)
			{
				CTraceLog.TraceErrorExceptionCC(EventLog, ex);
			}
            m_Mutex.Release();
            return res;
        }

        // === server callback ==============================================
        // ==================================================================

        protected virtual int ConfirmOrder(CProcessOrder order)
        {
            for (int i = 0; i < order.Count; i++)
            {
                IProcessTransId transId = order.GetTransId(i);
                CProcessTag tag = GetTag(transId);
                // Entries whose tag rejects the order are suspended. Example: 5 entries with 2
                // rejections return 2.
                order.Suspend(i, ! tag.ConfirmOrder(order, i));
            }
            return order.Suspended;
        }

		// perform own changes to information vector of order
        protected virtual void OrderCompleted(CProcessOrder order)
        {
            for (int i = 0; i < order.Count; i++)
            {
                IProcessTransId transId = order.GetTransId(i);
                CProcessTag tag = GetTag(transId);
                // Each tag adjusts its own slot of the finished order before the values are used.
                tag.OrderCompleted(order, i);
            }
        }


        // POST != OPC2.0 sollte nur für nested order benutzt werden
        // oder order verwendet werden, die sofort beendet wird.

        // client operation for async responses
        protected virtual bool PostOrder(CProcessOrder order)
        {
            // Synchronous orders are refused. Async ones are read or written, synchronously if
            // nested, and succeed when the result is not negative.
            if (! order.IsAsynchron)
                return false;
			// nested transactions aren't synchron!!
			bool isForcedSync = IsNotPostable;
			if (order.IsRead)
				return ReadOrder(true, isForcedSync, order) >= 0;
			return WriteOrder(true, isForcedSync, order) >= 0;
        }


        /// ComputeResult
        protected virtual void Trigger(CProcessTriggerOrder triggerOrder)
        {
            if (!m_Mutex.SignalWait())
                return;
			try
			{
				// All referenced blocks see the trigger first. Only then does each receive
				// NotifyTriggered, so notifications follow the whole trigger pass.
				for (int k = 0; k < m_Blocks.RefCount; k++)
				{
					CProcessBlock block = m_Blocks.GetRefBlock(k);
                    if (block != null)
						block.Trigger(triggerOrder);
				}
                for (int k = 0; k < m_Blocks.RefCount; k++)
                {
                    CProcessBlock block = m_Blocks.GetRefBlock(k);
                    if (block != null)
                        block.NotifyTriggered();
                }
            }
			catch (Exception ex)
			{
				CTraceLog.TraceErrorExceptionCC(EventLog, ex);
			}
            m_Mutex.Release();
        }

        // called after Read and Write
        protected virtual void ResponseOrder(CProcessOrder order)
        {
            for (int i = 0; i < order.Count; i++)
            {
                IProcessTransId transId = order.GetTransId(i);
                CProcessTag tag = GetTag(transId);
                // Each tag gets its response slot after the read or write has been applied.
                tag.ResponseOrder(order, i);
            }
		}


        /// <summary>
        /// Base returns null. Every trace call in this class passes this value as its log target.
        /// </summary>
        protected virtual IEventLog EventLog { get { return null; } }
        public string OrderDump(CProcessOrder order, ref int rows, ref int cols)
        {
            // A null order returns an empty string without resetting rows and cols.
            if (order == null)
                return string.Empty;
            rows = cols = 0;
            string res = string.Empty;
            for (int i = 0; i < order.Count; i++)
            {
                IProcessTransId transId = order.GetTransId(i);
                CProcessTag tag = GetTag(transId);
                if (tag != null)
                {
                    // Each found tag adds one row and may widen cols through ref. Ids without a
                    // tag are skipped.
                    res += tag.Dump(ref cols) + cLineFeed;
                    rows++;
                }
            }
            return res;
        }

        protected override bool ProcessFaultAnalysis()
        {
            // Returns false when no navigation group is set. Otherwise it joins that group's
            // events.
            if (m_FANavigate == null)
                return false;
            m_FANavigate.JoinEvents();
            return true;
        }

        // === internal spaces ============================

		internal bool IsReadProtect
		{
			// While set, ReadOrder and CyclicReadTags return 0.
			get { return m_State.IsSet((int)eState.pmsReadProtect); }
			set { m_State.Set((int)eState.pmsReadProtect, value); }
		}

        internal bool IsWriteProtect
        {
            // While set, WriteTags returns 0.
            get { return m_State.IsSet((int)eState.pmsWriteProtect); }
			set { m_State.Set((int)eState.pmsWriteProtect, value); }
        }

		internal bool IsReadWriteProtect
		{
			// Reads true only when both flags are set. The setter changes both together.
			get { return m_State.IsSet((int)eState.pmsReadProtect) &&
				m_State.IsSet((int)eState.pmsWriteProtect); }
			set 
			{
				m_State.Set((int)eState.pmsReadProtect, value);
				m_State.Set((int)eState.pmsWriteProtect, value); 
			}
		}

        internal CProcessGroupList SelectGroups(string groupType, IProcessObjectSelectCondition condition)
        {
            // Filters first by group type through GetGroups, then by the condition. An empty type
            // selects from all groups.
            CProcessGroupList groups = GetGroups(groupType);
            if (groups.Count == 0)
                return groups;
            return groups.Select(condition);
        }

        internal int ReadBlock(CProcessBlock block, string aspect, 
            CProcessOrderClient.CallbackDelegate pCallback, object[] transArgs)
        {
            // Reads the block's tags for one aspect. A null block or an empty tag list returns 0
            // without creating an order.
            if (block == null)
                return 0;
            CProcessTagList tagList = new CProcessTagList();
            block.BuildTagList(aspect, tagList);
            if (tagList.Count == 0)
                return 0;
            // The client wraps the block and its callback. The client decides whether the read is
            // posted or synchronous.
            return ReadTagList(tagList, new CProcessOrderClient(block, pCallback), transArgs);
        }

        internal int WriteBlock(CProcessBlock block, string aspect,
             CProcessOrderClient.CallbackDelegate pCallback, object[] transArgs)
        {
            // Write counterpart of ReadBlock, with the same empty-input shortcuts.
            if (block == null)
                return 0;
            CProcessTagList tagList = new CProcessTagList();
            block.BuildTagList(aspect, tagList);
            if (tagList.Count == 0)
                return 0;
            return WriteTagList(tagList, new CProcessOrderClient(block, pCallback), transArgs);
        }

        internal int ReadGroup(CProcessGroup group, string aspect, 
            bool readChilds,
            CProcessOrderClient.CallbackDelegate pCallback, object[] transArgs)
        {
            if (group == null)
                return 0;
            CProcessTagList tagList = new CProcessTagList();
            // readChilds is passed to the group's BuildTagList together with the aspect.
            group.BuildTagList(aspect, readChilds, tagList);
            if (tagList.Count == 0)
                return 0;
            return ReadTagList(tagList, new CProcessOrderClient(group, pCallback), transArgs);
        }
        internal int WriteGroup(CProcessGroup group, string aspect,
            bool writeChilds, 
            CProcessOrderClient.CallbackDelegate pCallback, object[] transArgs)
        {
            if (group == null)
                return 0;
            CProcessTagList tagList = new CProcessTagList();
            // writeChilds is passed to the group's BuildTagList together with the aspect.
            group.BuildTagList(aspect, writeChilds, tagList);
            if (tagList.Count == 0)
                return 0;
            return WriteTagList(tagList, new CProcessOrderClient(group, pCallback), transArgs);
        }

		internal int ReadTagList(CProcessTagList tagList)
		{
			// No client means the default order type and a synchronous read.
			return ReadTagList(tagList, null, null);
		}

		internal int WriteTagList(CProcessTagList tagList)
		{
			// No client means the default order type and a synchronous write.
			return WriteTagList(tagList, null, null);
		}

		internal bool WriteTagDirect(CProcessTag tag, CProcessValue prcValue, bool syncAcquired)
		{
			if (tag == null)
				return false;

		    CProcessOrder order = null;

			bool res = false;
			// Internal tags get the value in the mirror only, under the mutex, with no server
			// traffic.
			if (tag.IsInternal)
			{
                if (!m_Mutex.SignalWait())
                    return false;
                try
				{
					tag.Value = prcValue;
					res = true;
				}
				catch (Exception ex)
				{
					CTraceLog.TraceErrorExceptionCC(EventLog, ex);
				}
                m_Mutex.Release();
			}
			else
			{
				// Other tags are written through a one-entry order, sent with WriteProcessOrder
				// and released here, whatever the outcome.
				order = m_Provider.GetWriteOrder(null, false, null);
				if (order == null)
					return false;
				try
				{
					order.Clear();
					order.AddTagValue(tag, prcValue, false);
					// The caller decides whether the order is marked as synchronously acquired.
					order.SyncAcquired = syncAcquired;
					order.SetReady();
					res = WriteProcessOrder(order);
					order.Done();
				}
				catch (Exception ex)
				{
					CTraceLog.TraceErrorExceptionCC(EventLog, ex);
				}
				m_Provider.ReleaseOrder(order);
			}
			return res;
		}

        // low level access, no checks, catch exceptions
        internal bool ReadProcessOrder(CProcessOrder order)
        {
            // Runs the provider's read through DoProcessOrder, so confirmation, completion and
            // nesting apply.
            return DoProcessOrder(order, new DoProcessOrderDelegate(m_Provider.ReadProcessOrder));
        }

        internal bool WriteProcessOrder(CProcessOrder order)
        {
            // Runs the provider's write through DoProcessOrder in the same way.
            return DoProcessOrder(order, new DoProcessOrderDelegate(m_Provider.WriteProcessOrder));
        }

		// === executed setup ====================================================
		// =======================================================================

		// read BlockConfig and setup blocks
		public bool Create(CProcessModelBase modelBase)
		{
			// Setup sequence: model check, ConfirmCreate, open the group table, create the blocks
			// and the mutex, create the groups, CreateCompleted, then close the table.
			if (!modelBase.IsOpen)
			{
				CTraceLog.TraceErrorCC(EventLog, "Model database {0} not opened at create", 
                    modelBase.Name);
				return false;
			}

            if (! ConfirmCreate(modelBase))
            {
                CTraceLog.TraceErrorCC(EventLog, "Error preparing data before initialize\n");
                return false;
            }

            // read groups
			bool res = true;
			CProcessGroupTable groupTable = modelBase.GetGroupTable();
			if (!groupTable.Open())
			{
				CTraceLog.TraceErrorCC(EventLog, "Error opening group table {0}\n", groupTable.Name);
				return false;
			}

			// The block table is derived from the open group table, so groups and blocks come from
			// the same model data.
			CProcessBlockTable table = modelBase.CreateBlockTable(groupTable);
			res = CreateBlocks(modelBase, table);
            if (res)
				res &= CreateGroups(modelBase, groupTable);
            if (res)
                res &= CreateCompleted(modelBase);
            groupTable.Close();

			// History is created even when a step failed, as long as the group table could be
			// opened.
			m_History = new CProcessHistory();
            return res;
		}

		// initializing blocks by utilization
		// static init after all blocks are created
		public bool Init(CProcessModelBase modelBase)
		{
			if (!modelBase.IsOpen)
			{
				CTraceLog.TraceErrorCC(EventLog, "Model database {0} not opened at init", modelBase.Name);
				return false;
			}
			// Groups are initialized first. ConfirmInit is still called and ANDed in when a group
			// fails.
			bool res = InitGroups(modelBase, m_Groups);
            res &= ConfirmInit(modelBase);
            // An early failure returns before the cyclic read order is created.
            if (! res)
            {
                CTraceLog.TraceErrorCC(EventLog, "Error preparing data before initialize\n");
                return false;
            }
			if (res)
				res = InitBlocks(modelBase, m_Blocks);
            if (res)
            {
                ICloneProvider provider = modelBase.CloneProvider;
                if (provider != null)
                    Init(provider);
            }
            if (res)
            {
                // Resets the transaction id state, then resolves ids for every block before the
                // navigation trees are built.
                CProcessTransId.Init();
                ReadServerTransId(null);
            }

			if (res && (m_Groups.Count > 0))
                MakeNavigationTrees(modelBase);
            if (res)
            {
                res = InitCompleted(modelBase);
    			if (! res)
    			{
    				CTraceLog.TraceErrorCC(EventLog, "Error processing data after initialize\n");
    			}
            }
			// The reused cyclic read order is created here. Register, Deregister and
			// CyclicReadTags rely on it existing.
			m_CyclicReadOrder = m_Provider.CreateProcessOrder();
			m_CyclicReadOrder.Init();
			m_CyclicReadOrder.Read = true;
			m_CyclicReadOrder.Cyclic = true;
			m_CyclicReadOrder.SyncAcquired = true;

			if (res)
				CTraceLog.TraceCC(EventLog, "ProcessMirror initialized");
			else
				CTraceLog.TraceErrorCC(EventLog, "Error initializing ProcessMirror");
			return res;
		}


		// set value to plc and read it back
		public bool Synchronize(bool write, bool read)
		{
            // Registers every block with notify, so NotifyChange builds the cyclic order, then
            // deregisters all again at the end.
            bool res = RegisterAll();
			if (res)
			{
			    if (write)
			    {
				    CTraceLog.TraceCC(EventLog, "Write values for each group into process");
					// Writes the picked-up values of every referenced block as forced.
					res = (WriteTags(true, true) != -1);
			    }
			    if (read)
			    {
				    CTraceLog.TraceCC(EventLog, "Read actual values for each group from process");
					// When both steps run, res holds the outcome of the read.
					res = (CyclicReadTags(false) != -1);
			    }
			}
			DeregisterAll();
			if (res)
				CTraceLog.TraceCC(EventLog, "ProcessMirror initialized");
			else
				CTraceLog.TraceErrorCC(EventLog, "Error initializing ProcessMirror");

			// Failures are reported only when the cancel-on-failure flag is set. Otherwise true is
			// returned.
			if (m_State.IsSet((int)eState.pmsCancelOnRWFails))
				return res;
			// else
			return true;
		}

		public IProcessTransId ReadServerTransId(object[] serverArgs)
		{
            IProcessTransId maxTransId = CProcessTag.cMinTransID;
            for (int i = 0; i < m_Blocks.Count; i++)
            {
                CProcessBlock block = m_Blocks[i];
                if (block == null)
                    continue;
                // Each block's largest id is computed and stored on the block list, and the
                // overall largest is kept. Example: block maxima 4, 11 and 7 return 11.
                IProcessTransId blockMax = ReadTransId(block, serverArgs);
                m_Blocks.MaxTransId = blockMax;
                if (blockMax.MirrorId > maxTransId.MirrorId)
                    maxTransId = blockMax;
            }
            return maxTransId;
		}

        public void ClearServerTransId()
        {
            for (int i = 0; i < m_Blocks.Count; i++)
            {
                CProcessBlock block = m_Blocks[i];
				// Every block clears its server ids. There is no null check on the block.
				block.ClearServerTransId();
            }
        }

        public IProcessTransId MaxTransId { get { return m_Blocks.MaxTransId;  } }

        public bool Register(CProcessKey blockKey, CProcessTrigger trigger, bool notify)
        {
            CProcessKey[] keyList = new CProcessKey[1];
            keyList[0] = blockKey;
			// null names with rtTag lets the block decide which of its tags to register.
			return Register(keyList, null, CProcessBlock.eRegType.rtTag, trigger, notify);
        }

        public bool Register(CProcessKey blockKey, string tagName, CProcessTrigger trigger, 
            bool notify)
        {
            CProcessKey[] keyList = new CProcessKey[1];
            keyList[0] = blockKey;
            string[] nameList = new string[1];
            nameList[0] = tagName;
			return Register(keyList, nameList, CProcessBlock.eRegType.rtTag, trigger, notify);
        }

        public bool Register(CProcessKey blockKey, string[] tagNames, CProcessTrigger trigger, 
            bool notify)
        {
            CProcessKey[] keyList = new CProcessKey[1];
            keyList[0] = blockKey;
			return Register(keyList, tagNames, CProcessBlock.eRegType.rtTag, trigger, notify);
        }

        public bool RegisterAspect(CProcessKey blockKey, string aspect, CProcessTrigger trigger, 
            bool notify)
        {
            CProcessKey[] keyList = new CProcessKey[1];
            keyList[0] = blockKey;
            string[] nameList = new string[1];
            nameList[0] = aspect;
			// An aspect is sent as a one-element name list with rtAspect, which is the single-name
			// path of Register.
			return Register(keyList, nameList, CProcessBlock.eRegType.rtAspect, trigger, notify);
        }
        /// <summary>
        /// Register all members of a group
        /// </summary>
        /// <param name="groupId">unique group id can be obtained from table /groups</param>
        /// <param name="aspect">the members are filtered by this aspect</param>
        /// <param name="trigger">pick up events by this trigger</param>
        /// <param name="notify">Release Acquire by this call</param>
		public bool RegisterGroup(string groupId, string aspect, CProcessTrigger trigger, bool notify)
		{
            bool noError = true;
			if (! m_Mutex.SignalWait())
				return false;
			try
			{
				// Group lookup by id. A missing group is logged and returns false.
				int index = m_Groups.FindById(groupId);
				if (index != -1)
				{
					noError = m_Groups[index].Register(aspect, CProcessBlock.eRegType.rtAspect,
						trigger);
					// The change flag is set even when the group's Register returns false.
					m_State.Set((int)eState.pmsNotifyChange);
				}
				else
				{
					CTraceLog.TraceErrorCC(EventLog, "Group {0} not found at register", groupId);
					noError = false;
				}
                if (notify)
                {
                    // immediately notify change <=> simple for user
                        if (m_CyclicReadOrder.IsNotProcessed)
                            NotifyChange(m_CyclicReadOrder);
                    else
						m_State.Set((int)eState.pmsMadeUpNotify);
                }
			}
			catch (Exception ex)
			{
				CTraceLog.TraceErrorExceptionCC(EventLog, ex);
			}
            m_Mutex.Release();
            return noError;
		}

		public bool RegisterAll()
		{
			// Null keys select every block. There is no trigger, and acquisition is rebuilt.
			return Register(null, null, CProcessBlock.eRegType.rtTag, null, true);
		}

        public bool Deregister(CProcessKey blockKey, CProcessTrigger trigger, bool notify)
        {
            CProcessKey[] keyList = new CProcessKey[1];
            keyList[0] = blockKey;
			// null names with rtTag lets the block decide which of its tags to deregister.
			return Deregister(keyList, null, CProcessBlock.eRegType.rtTag, trigger, notify);
        }

        public bool Deregister(CProcessKey blockKey, string tagName, CProcessTrigger trigger, 
            bool notify)
        {
            CProcessKey[] keyList = new CProcessKey[1];
            keyList[0] = blockKey;
            string[] nameList = new string[1];
            nameList[0] = tagName;
			return Deregister(keyList, nameList, CProcessBlock.eRegType.rtTag, trigger, notify);
        }

        public bool Deregister(CProcessKey blockKey, string[] tagNames, CProcessTrigger trigger, 
            bool notify)
        {
            CProcessKey[] keyList = new CProcessKey[1];
            keyList[0] = blockKey;
			return Deregister(keyList, tagNames, CProcessBlock.eRegType.rtTag, trigger, notify);
        }

        public bool DeregisterAspect(CProcessKey blockKey, string aspect, CProcessTrigger trigger, 
            bool notify)
        {
            CProcessKey[] keyList = new CProcessKey[1];
            keyList[0] = blockKey;
            string[] nameList = new string[1];
            nameList[0] = aspect;
			// An aspect is sent as a one-element name list with rtAspect.
			return Deregister(keyList, nameList, CProcessBlock.eRegType.rtAspect, trigger, notify);
        }

        //  "dep..." wg. mißverständnis
        public bool DeregisterGroup(string groupId, string aspect, CProcessTrigger trigger, bool notify)
        {
            bool noError = true;
			if (! m_Mutex.SignalWait())
				return false;
			try
			{
				int index = m_Groups.FindById(groupId);
				if (index != -1)
				{
					noError = m_Groups[index].Deregister(aspect, CProcessBlock.eRegType.rtAspect, 
						trigger);
					// The change flag is set whether or not the group accepted the deregistration.
					m_State.Set((int)eState.pmsNotifyChange);
				}
				else
				{
					CTraceLog.TraceErrorCC(EventLog, "Group {0} not found at deregister", groupId);
					noError = false;
				}
                if (notify)
                {
                    // immediately notify change <=> simple for user
                    if (m_CyclicReadOrder.State == CProcessOrder.eState.osReady)
                        NotifyChange(m_CyclicReadOrder);
                    else
						m_State.Set((int)eState.pmsMadeUpNotify);
                }
			}
			catch (Exception ex)
			{
				CTraceLog.TraceErrorExceptionCC(EventLog, ex);
			}
			m_Mutex.Release();
			return noError;
		}

		public bool DeregisterAll()
		{
            // Null keys select every block, with no trigger and with notify.
            return Deregister(null, null, CProcessBlock.eRegType.rtTag, null, true);
		}

        // exit application
		public void PanicDeregister(CProcessTriggerList triggerList)
		{
            // One pass over all blocks per trigger. Each pass may rebuild acquisition.
            for (int i = 0; i < triggerList.Count; i++)
    			Deregister(null, null, CProcessBlock.eRegType.rtTag, triggerList[i], true);
		}

		// reload BlockConfig and Tag definitions
        public bool ReloadGroup(CProcessModelBase modelBase, string groupId)
        {
            // An unknown group id returns false before the model is opened.
            CProcessGroup group = GetGroup(groupId);
            if (group == null)
                return false;

			if (! modelBase.Open())
				return false;

			bool res = false;
            // Builds a fresh block list for this group only. It replaces the group's blocks in
            // m_Blocks, then the group reloads from it.
            CProcessBlockTable table = modelBase.CreateBlockTable(groupId);
			CProcessBlockList blocks = new CProcessBlockList();
			if (CreateBlockList(modelBase, table, blocks, false))
			{
				m_Blocks.Replace(groupId, blocks);
                res = group.Reload(modelBase, blocks);
            }

			// The model is closed whether or not the reload succeeded.
			modelBase.Close();
			return res;
		}


        public CProcessTransIdArray TransIdArray
        {
            get
            {
                // Sized by the block list's MaxTransId. Each block's id list is added in block
                // order.
                CProcessTransIdArray res = new CProcessTransIdArray(m_Blocks.MaxTransId);
                for (int i = 0; i < m_Blocks.Count; i++)
                    res.AddList(m_Blocks[i].TransIdList);
                return res;
            }
        }

        public CProcessTagList GetTagListFromOperationTags(IProcessOperationTag[] tags)
        {
            CProcessTagList tagList = new CProcessTagList();
            if ((tags == null) || (tags.Length == 0))
                return tagList;
			tagList.Alloc(tags.Length);
			for (int i = 0; i < tags.Length; i++)
			{
				IProcessOperationTag evTag = tags[i];
                // A cached tag is reused; otherwise it is looked up by key and name. The result,
                // even null, is written back to the operation tag, so later calls skip the lookup.
                CProcessTag tag = evTag.Tag;
                if (tag == null)
                    tag = GetTag(evTag.Key, evTag.Name);
                if (tag != null)
                    tagList.Add(tag);
				evTag.Tag = tag;
			}
            return tagList;
        }

		public string GetBlockType(CProcessKey blockKey, bool config)
		{
            int index = m_Blocks.Find(blockKey);
			// An unknown key returns an empty string.
			if (index == -1)
				return string.Empty;
			return m_Blocks[index].Type;
		}

		public string GetBlockType(CProcessKey blockKey)
		{
			return GetBlockType(blockKey, false);
		}

		public CProcessTag.eClass GetTagClass(CProcessKey blockKey, string tagName)
		{
			CProcessTag tag = m_Blocks.GetTag(blockKey, tagName);
			// A missing tag reports tcUnknown.
			if (tag == null)
				return CProcessTag.eClass.tcUnknown;
			return tag.Class;
		}

		public CProcessValue GetValueWait(CProcessKey blockKey, string tagName)
		{
			CProcessValue prcValue = CProcessValue.Empty;
			// A failed mutex signal returns Empty.
			if (!m_Mutex.SignalWait())
				return prcValue;
			try
			{
				prcValue = GetValue(blockKey, tagName);
            }
			catch (Exception ex)
			{
				CTraceLog.TraceErrorExceptionCC(EventLog, ex);
			}
			m_Mutex.Release();
			return prcValue;
		}

		public CProcessValue GetValueWait(CProcessTag tag)
		{
			CProcessValue prcValue = CProcessValue.Empty;
			if (tag == null)
				return prcValue;
			if (!m_Mutex.SignalWait())
				return prcValue;
			try
			{
				prcValue = GetValue(tag);
            }
			catch (Exception ex)
			{
				CTraceLog.TraceErrorExceptionCC(EventLog, ex);
			}
			m_Mutex.Release();
			return prcValue;
		}

		public bool SetValueWait(CProcessKey blockKey, string tagName, CProcessValue prcValue)
        {
            // Default overloads: not forced, no originator.
            return SetValueWait(blockKey, tagName, prcValue, false, null);
        }

		public bool SetValueWait(CProcessKey blockKey, string tagName, CProcessValue prcValue,
            IHistoryLinkOriginator originator)
        {
            return SetValueWait(blockKey, tagName, prcValue, false, originator);
        }

		public bool SetValueWait(CProcessKey blockKey, string tagName, CProcessValue prcValue,
			bool forced)
        {
            return SetValueWait(blockKey, tagName, prcValue, forced, null);
        }

		public bool SetValueWait(CProcessKey blockKey, string tagName, CProcessValue prcValue,
            bool forced, IHistoryLinkOriginator originator)
        {
            bool noError = false;
			if (!m_Mutex.SignalWait())
				return false;
			try
			{
				// Runs the key and name SetValue under the mutex. Exceptions are logged and report
				// false.
				noError = SetValue(blockKey, tagName, prcValue, forced, originator);
            }
			catch (Exception ex)
			{
				CTraceLog.TraceErrorExceptionCC(EventLog, ex);
            }
			m_Mutex.Release();
            return noError;
        }


        public bool SetValueWait(CProcessTag tag, CProcessValue prcValue)
        {
            // Default overloads: not forced, no originator.
            return SetValueWait(tag, prcValue, false, null);
        }

        public bool SetValueWait(CProcessTag tag, CProcessValue prcValue,
            IHistoryLinkOriginator originator)
        {
            return SetValueWait(tag, prcValue, false, originator);
        }

		public bool SetValueWait(CProcessTag tag, CProcessValue prcValue, bool forced)
        {
            return SetValueWait(tag, prcValue, forced, null);
        }

		public bool SetValueWait(CProcessTag tag, CProcessValue prcValue,
            bool forced, IHistoryLinkOriginator originator)
        {
			bool res = false;
            if (tag == null)
                return false;
			if (!m_Mutex.SignalWait())
				return false;
			try
			{
					// The tag is resolved through its TransId inside the core SetValue.
					res = SetValue(tag, prcValue, forced, originator);
            }
			catch (Exception ex)
			{
				CTraceLog.TraceErrorExceptionCC(EventLog, ex);
			}
			m_Mutex.Release();
            return res;
        }

		public CProcessValue GetEventLevelWait(CProcessKey blockKey, string eventType)
		{
			CProcessValue prcValue = CProcessValue.Empty;
			if (!m_Mutex.SignalWait())
				return prcValue;
			try
			{
				// Group event level read under the mutex. Empty is returned when the mutex or the
				// group is missing.
				prcValue = GetEventLevel(blockKey, eventType);
            }
			catch (Exception ex)
			{
				CTraceLog.TraceErrorExceptionCC(EventLog, ex);
			}
			m_Mutex.Release();
			return prcValue;
		}

		public int GetValuesWait(CProcessOrder order)
		{
			if (!m_Mutex.SignalWait())
				return 0;

			int count = 0;
			try
			{
				// Copies mirror values into the order's slots, with no server access. Ids without
				// a tag keep their slot unchanged and are not counted.
				for (int i = 0; i < order.Count; i++)
				{
					IProcessTransId transId = order.GetTransId(i);
					CProcessTag tag = GetTag(transId);
					if (tag != null)
					{
						order.SetProcessValue(i, tag.Value);
						count++;
					}
				}
			}
			catch (Exception ex)
			{
				CTraceLog.TraceErrorExceptionCC(EventLog, ex);
			}
			m_Mutex.Release();
			return count;
		}


		// GetInterface
        public CProcessGroup GetRootGroup(string groupType, string groupId)
		{
            // Root lookup by type and id. The one-argument overload passes an empty id.
            int index = m_RootGroups.FindByType(groupType, groupId);
			if (index == -1)
			{
				CTraceLog.TraceErrorCC(EventLog, "RootGroup {0} ({1}) not found", groupType, groupId);
				return null;
			}
			return m_RootGroups[index];
		}

        public CProcessGroup GetRootGroup(string groupType)
        {
            return GetRootGroup(groupType, string.Empty);
        }

        public CProcessGroup GetGroup(string groupId, string groupType)
        {
            // Lookup over all groups. A miss is logged and returns null.
            int index = m_Groups.FindById(groupId, groupType);
            if (index == -1)
            {
                CTraceLog.TraceErrorCC(EventLog, "Group {0} ({1}) not found", groupId, groupType);
                return null;
            }
            return m_Groups[index];
        }

        public CProcessGroup GetGroup(string groupId)
        {
            return GetGroup(groupId, string.Empty);
        }

		public string GetNcBlockRefs(CProcessKey blockKey, bool eventsOnly)
		{
            // Answered by the group that contains the block. An empty string is returned when no
            // group does.
            CProcessGroup group = m_Groups.GetGroup(blockKey);
            if (group == null)
                return string.Empty;
            return group.GetNcBlockRefs(blockKey, eventsOnly);
        }

		public string GetNcBlockRefs(CProcessKey blockKey)
		{
			return GetNcBlockRefs(blockKey, false);
		}

		public bool GetBlockRefTagList(CProcessKey blockKey, bool eventsOnly, CProcessNcBlockTagList tagList)
		{
            // Fills tagList from the group that contains the block. False is returned when no
            // group does.
            CProcessGroup group = m_Groups.GetGroup(blockKey);
            if (group == null)
                return false;
            return group.GetBlockRefTagList(blockKey, eventsOnly, tagList);
        }


        // low level access, no checks, catch exceptions
        public bool ReadTagDirect(CProcessTag tag, ref CProcessValue prcValue)
        {
            if (tag == null)
                return false;

            bool res = false;
            // Internal tags return the mirror value under the mutex, with no server access.
            if (tag.IsInternal)
            {
                if (!m_Mutex.SignalWait())
                    return false;
                try
                {
                    prcValue = tag.Value;
                    res = true;
                }
                catch (Exception ex)
                {
                    CTraceLog.TraceErrorExceptionCC(EventLog, ex);
                }
                m_Mutex.Release();
            }
            else
            {
                // Other tags use a one-entry synchronous read. The value goes to the caller only,
                // because ReadTagValue gets a null tag.
                CProcessOrder order = m_Provider.GetReadOrder(null, null);
                if (order == null)
                    return false;
                try
                {
                    order.Clear();
                    order.AddTag(tag, false);
                    order.SetReady();
                    res = ReadTagValue(order, null, ref prcValue);
                    order.Done();
                }
                catch (Exception ex)
                {
                    CTraceLog.TraceErrorExceptionCC(EventLog, ex);
                }
                m_Provider.ReleaseOrder(order);
            }
            return res;
        }

        public bool ReadTagDirect(CProcessKey blockKey, string tagName, ref CProcessValue prcValue)
        {
            // A missing tag gives null, which ReadTagDirect turns into false.
            return ReadTagDirect(m_Blocks.GetTag(blockKey, tagName), ref prcValue);
        }

        public bool WriteTagDirect(CProcessTag tag, CProcessValue prcValue)
        {
            // Not marked as synchronously acquired.
            return WriteTagDirect(tag, prcValue, false);
        }

        public bool WriteTagDirect(CProcessKey blockKey, string tagName, CProcessValue prcValue)
        {
            return WriteTagDirect(m_Blocks.GetTag(blockKey, tagName), prcValue);
        }

        public int SyncReadTagList(CProcessTagList tagList,
            CProcessOrderClient client, object[] transArgs)
        {
            // Whether the read is posted or run synchronously still depends on the client and on
            // nesting.
            return ReadTagList(tagList, client, transArgs);
        }

        public int SyncWriteTagList(CProcessTagList tagList, 
            CProcessOrderClient client, object[] transArgs)
        {
            // Whether the write is posted or run synchronously still depends on the client and on
            // nesting.
            return WriteTagList(tagList, client, transArgs);
        }

        public bool AsyncReadTagList(CProcessTagList tagList,
            CProcessOrderClient client, object[] transArgs)
        {
            // Requires a non-null asynchronous client. A posted read returns 0, which counts as
            // success.
            if (client == null)
                return false;
            if (client.IsSynchron)
                return false;
            return ReadTagList(tagList, client, transArgs) >= 0;
        }

        public bool AsyncWriteTagList(CProcessTagList tagList, 
            CProcessOrderClient client, object[] transArgs)
        {
            // Requires a non-null asynchronous client. A posted write returns 0, which counts as
            // success.
            if (client == null)
                return false;
            if (client.IsSynchron)
                return false;
            return WriteTagList(tagList, client, transArgs) >= 0;
        }

        public CProcessOrder GetAsyncReadOrder(CProcessTagList tagList, 
            CProcessOrderClient client, object[] transArgs)
        {
            if (tagList == null)
                return null;
            if (client == null)
                return null;
            if (client.IsSynchron)
                return null;
            // Builds the order with the default order type and the async callback but does not
            // send it. The caller owns the returned order and must post it.
            CProcessOrder readOrder = m_Provider.GetReadOrder(null, transArgs);
            if (readOrder == null)
                return null;
			try
			{
                tagList.BuildOrder(readOrder);
                readOrder.ServerCallback = AsyncCallbackProcessOrder;
                readOrder.Client = client;
                readOrder.Cyclic = false;
				return readOrder;
			}
			catch (Exception ex)
			{
				CTraceLog.TraceErrorExceptionCC(EventLog, ex);
			}
			m_Provider.ReleaseOrder(readOrder);
			return null;
        }

        public CProcessOrder GetAsyncWriteOrder(CProcessTagList tagList, 
            CProcessOrderClient client, object[] transArgs)
        {
            if (tagList == null)
                return null;
            if (client == null)
                return null;
            if (client.IsSynchron)
                return null;
            // Write counterpart: built, not sent, and non-cyclic. It is released here only when
            // building throws.
            CProcessOrder writeOrder = m_Provider.GetWriteOrder(null, false, transArgs);
            if (writeOrder == null)
                return null;
			try
			{
                tagList.BuildOrder(writeOrder);
                writeOrder.ServerCallback = AsyncCallbackProcessOrder;
                writeOrder.Client = client;
                writeOrder.Cyclic = false;
				return writeOrder;
			}
			catch (Exception ex)
			{
				CTraceLog.TraceErrorExceptionCC(EventLog, ex);
			}
			m_Provider.ReleaseOrder(writeOrder);
			return null;
        }

        // IProcessHistoryProvider
        public virtual void RegisterOriginator(IHistoryOriginator originator)
        {
            // m_History is created by Create, so history calls need Create to have run.
            m_History.Register(originator);
        }

        public virtual void DeregisterOriginator(IHistoryOriginator originator)
        {
            m_History.Deregister();
        }

        public virtual void ClearHistory(IHistoryLinkOriginator originator, CProcessOrder order)
        {
            // Every tag whose entry was cleared from the history is told it is recorded.
            CProcessTransIdList transIds = m_History.Clear(originator, order);
            NotifyRecorded(transIds);
        }

        public virtual int RestoreFromHistory(IHistoryLinkOriginator originator)
        {
			// An unknown originator returns 0 before the mutex is taken.
			if (! m_History.Contains(originator))
				return 0;

			int count = 0;
            if (!m_Mutex.SignalWait())
                return 0;

            CProcessOrder order = m_Provider.GetWriteOrder(null, false, null);
			try
			{
                // Range and unit restores mark their tags as recorded. Value restores are applied
                // afterwards.
                if (m_History.RestoreRange(originator, order))
                    NotifyRecorded(order.TransIdList);
				if (m_History.RestoreUnit(originator, order))
                    NotifyRecorded(order.TransIdList);
				bool lSend = false;
				if (m_History.RestoreValue(originator, order))
				{
					if (lSend)
					{
						order.ServerCallback = null;
                        count = WriteOrder(order);
					}
					else
					{
						count = 0;
						// Restored values are stored into the mirror's tags one by one, and count
						// ends at the number of entries.
						for (; count < order.Count; count++)
						{
							CProcessTag tag = GetTag(order.GetTransId(count));
							tag.SetValue(order.GetProcessValue(count), true);
						}
					}
				}
				order.Done();
			}
			catch (Exception ex)
			{
				CTraceLog.TraceErrorExceptionCC(EventLog, ex);
			}
			// The order is released and the mutex freed after the catch, so an exception does not
			// leave it held.
			m_Provider.ReleaseOrder(order);
			m_Mutex.Release();
			return count;
        }

        public string GroupIdList(bool onlyWithBlocks)
        {
            return m_Groups.GroupIdList(onlyWithBlocks);
        }

        public string RootGroupIdList(string groupType)
        {
            // An empty type lists all root ids. Otherwise roots of that type are collected, and
            // the list is converted to the returned string.
            if (groupType == string.Empty)
                return m_RootGroups.GroupIdList(false);
            CDelimitList list = new CDelimitList();
            for (int i = 0; i < m_RootGroups.Count; i++)
            {
                CProcessGroup group = m_RootGroups[i];
                if (group.Type == groupType)
                    list.Add(group.Id);
            }
            return list;
        }

        public string BlockDump(bool acquired, ref int cols)
        {
            // Dumps the block list; acquired and cols are passed through to it.
            return m_Blocks.Dump(acquired, ref cols);
        }

        public override bool DoWork(CProcessTriggerOrder triggerOrder)
        {
			int count;
			// Posted orders are handled first. A terminate order stops the worker by returning
			// false.
			count = DoPostedOrders();
			// terminate read order
			if (count == -1)
				return false;
			int wCount = -1;
			bool second;
			do
			{
				// second receives the read-back flag from XReset. While it is true, another
				// read/write pass follows, so a value forced during a pass is read back promptly.
				second = m_State.XReset((int)eState.pmsReadBackImdtly);
				 count = CyclicReadTags(false);
				 if (m_State.IsSet((int)eState.pmsCancelOnRWFails) && (count == -1))
					 return false;
				 // Triggers fire only when the cyclic read returned values and a trigger order was
				 // given.
				 if (count > 0)
				 {
					 if (triggerOrder != null)
						 Trigger(triggerOrder);
				 }
				 // Pending tag values are written after the read. A -1 result aborts only when the
				 // cancel flag is set.
				 wCount = WriteTags(true, false);
				 if (m_State.IsSet((int)eState.pmsCancelOnRWFails) && (wCount == -1))
					 return false;
            } while (second);
			return true;
		}


        CProcessGroup IProcessGroupCreator.CreateGroup(string groupId)
        {
            // The group id is ignored. The derived class supplies the concrete group, and
            // CreateGroups then calls its Create with the id.
            return CreateGroup();
        }

 
        CProcessBlock IProcessBlockCreator.CreateBlock(CProcessKey key)
        {
            // The key is ignored. The derived class supplies the concrete block, and CreateBlocks
            // then calls its Create with key and type.
            return CreateBlock();
        }

        protected abstract CProcessBlock CreateBlock();

        protected abstract CProcessGroup CreateGroup();

        /// <summary>
        /// Base tolerances use the shared cInterval from CProcessTag. Derived classes may override
        /// them.
        /// </summary>
        public virtual CValueInterval ValueTolerance { get { return CProcessTag.cInterval; } }
        public virtual CValueInterval RangeTolerance { get { return CProcessTag.cInterval; } }

        /// <summary>
        /// Null until Create has run.
        /// </summary>
        public IProcessHistory ParamHistory { get { return m_History; } }

        public virtual object GetGlobalUnknown(string key)
        {
            // Base mirror provides no global objects for any key.
            return null;
        }

        public abstract CProcessMirror Clone(IProcessTransProvider transProvider, ICloneProvider cloneProvider);

	}
}
