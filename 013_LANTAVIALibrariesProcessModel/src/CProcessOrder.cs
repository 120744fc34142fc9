/*
 * Models a read or write order as it passes through a transaction server, with per-tag data kept
 * behind abstract storage that CVirtualOrder fills from fixed-size parallel arrays. The base class
 * holds the order's state, a bitmask of kind flags plus a done bit, the client to notify, an
 * optional server callback, transaction arguments and an order-level error code. An order is
 * prepared with Init, set ready, moved through the server states by the setters, finished with
 * Done (which notifies the client's callback at most once per round), and handed back with
 * Release. Separately, CProcessTriggerOrder gathers the triggers fired by an acquisition, each
 * with the block keys that fired it, and runs them, collecting the ones that report an error.
 */
using System;
using System.Collections;

using LANTAVIA.Libraries.Core;

namespace LANTAVIA.Libraries.ProcessModel
{
    #region CProcessOrder
    /// <summary>
    /// A read or write order: the transaction ids and values of the tags it carries, its
    /// state on the way through the transaction server and the client it answers.
    /// </summary>
    public abstract class CProcessOrder
    {
        /// <summary>
        /// The states of an order. Names used by the servers for the same state are aliases.
        /// </summary>
        public enum eState
        {
            osNone = 0,
            osReady = 1,
            osSubmitted = 2,
            /// <summary>
            /// Each alias has the same numeric value as the os state it follows, so psRunning ==
            /// osSubmitted is true and a switch can hold only one of the two as a case label.
            /// </summary>
            psRunning = osSubmitted,
            osWaitProcessed = 3,
            ProcWaiting = osWaitProcessed,
            psWCommuication = osWaitProcessed,
            osJustProcessed = 4,
            ActiveProcessed = osJustProcessed,
            osProcSucceeded = 5,
            osProcFailed = 6,
            osProcCanceled = 7,
            osCanceled = 8,
            psTError = osCanceled,
            osFailed = 9,
            Error = osFailed,
            psSError = osFailed,
            /// <summary>
            /// No SetXxx method in this class sets this state, yet IsFailed counts it as failed.
            /// </summary>
            osAsyncNotSupported = 10
        }

        /// <summary>
        /// Signature of the server callback kept in m_ServerCallback; Invoke passes its return
        /// value straight through.
        /// </summary>
        public delegate bool ProcessCallbackDelegate(CProcessOrder order);
        /// <summary>
        /// Signature of a client's own transaction, reached through TransDelegate from the client's
        /// synchronous constructor.
        /// </summary>
        public delegate eState DoTransDelegate(CProcessOrder order, ProcessCallbackDelegate pCallback);

        /// <summary>
        /// The values are bit positions in m_Flags, not masks.
        /// </summary>
        private enum eFlag
        {
            ofRead = 0,
            ofWrite = 1,
            ofCyclic = 2,
            ofSyncAcquired = 3,
            ofFaultAnalysis = 4,
            ofDone = 5
        }

        private eState m_State = eState.osNone;
        /// <summary>
        /// The copy constructor takes over every bit except ofDone.
        /// </summary>
        private CBitmask m_Flags = new CBitmask();
        private CProcessOrderClient m_Client = null;
        private ProcessCallbackDelegate m_ServerCallback = null;
        /// <summary>
        /// ReleaseTransArgs runs only while this is non-null, just before it is replaced or
        /// dropped.
        /// </summary>
        private object[] m_TransArguments = null;
        /// <summary>
        /// Kept non-null by the ErrorCode setter, so IsAnyFailed can read it without a check.
        /// </summary>
        private CProcessTagErrorCode m_ErrorCode = CProcessTagErrorCode.SuccessCode;
        private int m_Changed = 0;
        private int m_Events = 0;
        private int m_Trigger = 0;

        protected CProcessOrder()
        {
        }

        /// <summary>Takes over the kind of order (read, write, cyclic, synchronisation).</summary>
        protected CProcessOrder(CProcessOrder order)
        {
            // Copying the raw bits carries read, write, cyclic, sync and fault analysis; clearing
            // ofDone lets the new order notify the client in its own right. State, arguments,
            // error code and counters are not copied.
            m_Flags = new CBitmask((uint)order.m_Flags);
            m_Flags.Reset((int)eFlag.ofDone);
            m_Client = order.m_Client;
            m_ServerCallback = order.m_ServerCallback;
        }

        #region overridables
        /// <summary>
        /// Returns false when the storage can take no more tags; the public overload guards null
        /// and duplicates before calling it.
        /// </summary>
        protected abstract bool AddTag(CProcessTag tag);
        protected abstract bool AddTagValue(CProcessTag tag, CProcessValue prcValue);
        public abstract int Count { get; }
        public abstract IProcessTransId GetTransId(int index);
        public abstract CProcessTransIdList TransIdList { get; }
        public abstract bool RemoveTag(CProcessTag tag);
        public abstract void SuspendTag(CProcessTag tag, bool exclude);
        public abstract CProcessValue ReadProcessValue(CProcessTag tag);
        public abstract void WriteProcessValue(CProcessTag tag, CProcessValue prcValue);
        public abstract CProcessValue GetProcessValue(int index);
        public abstract void SetProcessValue(int index, CProcessValue prcValue);
        /// <summary>
        /// Returns an order of the same kind and client with no tags; CVirtualOrder also keeps the
        /// capacity.
        /// </summary>
        public abstract CProcessOrder CloneEmpty();
        public abstract CProcessTagErrorCode GetErrorCode(int index);
        public abstract void SetErrorCode(int index, CProcessTagErrorCode error);

        internal virtual bool IsTerminate
        {
            get { return false; }
        }

        /// <summary>Empties the order (its tags); the kind of order stays.</summary>
        public virtual void Clear()
        {
            // Derived classes empty their storage first and then call this to reset the counters
            // and the order-level error.
            ClearCounter();
            m_ErrorCode = CProcessTagErrorCode.SuccessCode;
        }

        /// <summary>Takes the transaction arguments the order was asked for with.</summary>
        protected virtual void UnpackTransArgs(object[] transArgs)
        {
        }

        /// <summary>
        /// Called by Release and the TransArguments setter only while arguments are set, so an
        /// override can rely on them being present.
        /// </summary>
        protected virtual void ReleaseTransArgs()
        {
        }
        #endregion

        #region tags
        /// <summary>
        /// Adds the tag; a tag in the order already is added again only if forced.
        /// </summary>
        public bool AddTag(CProcessTag tag, bool forced)
        {
            if (tag == null)
                return false;
            // A tag already present by transaction id counts as added: true is returned and
            // nothing changes.
            if (!forced && (Find(tag) != -1))
                return true;
            // Forced adds may put the same transaction id in twice; Find and RemoveTag then reach
            // only the first.
            return AddTag(tag);
        }

        public bool AddTagValue(CProcessTag tag, CProcessValue prcValue, bool forced)
        {
            if (tag == null)
                return false;
            if (!forced)
            {
                int index = Find(tag);
                if (index != -1)
                {
                    // The existing slot gets the new value; its error code is left as it was.
                    SetProcessValue(index, prcValue);
                    return true;
                }
            }
            // Reached for a new tag or when forced; storage may still refuse when full.
            return AddTagValue(tag, prcValue);
        }

        /// <summary>Index of the tag's transaction id in the order; -1 if none.</summary>
        public int Find(CProcessTag tag)
        {
            if (tag == null)
                return -1;
            // Matching is by transaction id with Equals, so two tag objects sharing an id find the
            // same slot; null ids are skipped and the scan is linear in Count.
            IProcessTransId transId = tag.TransId;
            for (int i = 0; i < Count; i++)
            {
                IProcessTransId orderId = GetTransId(i);
                if ((orderId != null) && orderId.Equals(transId))
                    return i;
            }
            return -1;
        }

        /// <summary>Index of the transaction id with the server key; -1 if none.</summary>
        public int Find(string serverKey)
        {
            for (int i = 0; i < Count; i++)
            {
                IProcessTransId orderId = GetTransId(i);
                // String == compares by value; a null serverKey matches ids whose ServerKey is
                // null.
                if ((orderId != null) && (orderId.ServerKey == serverKey))
                    return i;
            }
            return -1;
        }

        public void Suspend(int index, bool suspend)
        {
            IProcessTransId transId = GetTransId(index);
            // Null ids are skipped.
            if (transId != null)
                transId.Suspend = suspend;
        }

        /// <summary>Number of suspended transaction ids.</summary>
        public int Suspended
        {
            get
            {
                int count = 0;
                for (int i = 0; i < Count; i++)
                {
                    IProcessTransId transId = GetTransId(i);
                    if ((transId != null) && transId.Suspend)
                        count++;
                }
                return count;
            }
        }

        public void ResetSuspended()
        {
            // Clears the suspend flag on every id in the order.
            for (int i = 0; i < Count; i++)
                Suspend(i, false);
        }

        /// <summary>
        /// Turns a read order into a write order of its values. readBack: the values read are
        /// written back into the mirror's own process, a synchronization that the server does at
        /// once (nobody is called back), not a transfer to the device.
        /// </summary>
        public bool ConvertToWrite(bool readBack)
        {
            // An empty order is not converted: false is returned and the flags stay as they were.
            if (Count == 0)
                return false;
            // Write is set and read and cyclic cleared, so the order is a plain write;
            // SyncAcquired and FaultAnalysis keep their values.
            m_Flags.Set((int)eFlag.ofWrite);
            m_Flags.Reset((int)eFlag.ofRead);
            m_Flags.Reset((int)eFlag.ofCyclic);
            if (readBack)
            {
                // Dropping the server callback makes IsSynchron true and Invoke return false, so
                // nobody is called back for the read-back.
                SyncAcquired = true;
                m_ServerCallback = null;
            }
            return true;
        }
        #endregion

        #region life cycle
        /// <summary>Prepares a new order of the server's pool.</summary>
        public void Init()
        {
            // Resets everything, the done bit included, so a pooled order starts as if new; Clear
            // runs last so derived storage is emptied too.
            m_Flags.Clear();
            m_State = eState.osNone;
            m_Client = null;
            m_ServerCallback = null;
            m_TransArguments = null;
            Clear();
        }

        /// <summary>Ends the processing: the client is told once.</summary>
        public void Done()
        {
            // The done bit guards the notification: once set, later calls return here until
            // SetReady, Init, Release or a copy resets it.
            if (m_Flags.XSet((int)eFlag.ofDone))
                return;
            // The client's Invoke calls its callback only when it has one, so synchronous clients
            // are not called.
            if (m_Client != null)
                m_Client.Invoke(this);
        }

        /// <summary>Gives the order back to the server's pool.</summary>
        public void Release()
        {
            // Arguments are released first, while the derived class can still see them, then the
            // order is reset as in Init.
            if (m_TransArguments != null)
                ReleaseTransArgs();
            m_TransArguments = null;
            m_Client = null;
            m_ServerCallback = null;
            m_State = eState.osNone;
            m_Flags.Clear();
            Clear();
        }

        /// <summary>Calls the server callback (asynchronous orders).</summary>
        public bool Invoke()
        {
            // Reading the field once into a local means the null check and the call use the same
            // delegate even if the field is reset in between; synchronous orders return false.
            ProcessCallbackDelegate callback = m_ServerCallback;
            if (callback == null)
                return false;
            return callback(this);
        }
        #endregion

        #region counters
        public void ClearCounter()
        {
            // Chained assignment zeroes all three counters.
            m_Changed = m_Events = m_Trigger = 0;
        }

        public void IncChanged() { m_Changed++; }
        public void IncEvent() { m_Events++; }
        public void IncTrigger() { m_Trigger++; }

        public int Changed { get { return m_Changed; } }
        public int Events { get { return m_Events; } }
        public int Trigger { get { return m_Trigger; } }
        #endregion

        #region state
        public eState State
        {
            get { return m_State; }
        }

        public void SetReady()
        {
            // Clearing ofDone lets a resubmitted order notify its client again after its next
            // Done.
            m_State = eState.osReady;
            m_Flags.Reset((int)eFlag.ofDone);
        }

        /// <summary>
        /// The setters check nothing: any state can follow any other.
        /// </summary>
        public void SetSubmitted() { m_State = eState.osSubmitted; }
        public void SetCanceled() { m_State = eState.osCanceled; }
        public void SetFailed() { m_State = eState.osFailed; }
        public void SetProcCanceled() { m_State = eState.osProcCanceled; }
        public void SetProcFailed() { m_State = eState.osProcFailed; }
        public void SetProcSucceeded() { m_State = eState.osProcSucceeded; }
        public void SetJustProcessed() { m_State = eState.osJustProcessed; }
        public void SetWaitProcessed() { m_State = eState.osWaitProcessed; }

        /// <summary>
        /// True only in osReady, the state SetReady puts the order into.
        /// </summary>
        public bool IsProcessable { get { return m_State == eState.osReady; } }

        /// <summary>Not on its way through the server.</summary>
        public bool IsNotProcessed
        {
            get
            {
                // True for osNone, osReady and every end state; aliases such as psRunning are
                // covered since they share values.
                return (m_State != eState.osSubmitted) && (m_State != eState.osWaitProcessed)
                    && (m_State != eState.osJustProcessed);
            }
        }

        public bool IsSucceeded { get { return m_State == eState.osProcSucceeded; } }

        public bool IsFailed
        {
            get
            {
                // Covers osFailed and its aliases Error and psSError; osCanceled (alias psTError)
                // counts as canceled, not failed.
                return (m_State == eState.osFailed) || (m_State == eState.osProcFailed)
                    || (m_State == eState.osAsyncNotSupported);
            }
        }

        public bool IsCanceled
        {
            get { return (m_State == eState.osCanceled) || (m_State == eState.osProcCanceled); }
        }

        /// <summary>The server has finished with the order (successfully or not).</summary>
        public bool IsCompleted
        {
            get
            {
                // Only the three osProc states; an order in osFailed is failed but not completed.
                return (m_State == eState.osProcSucceeded) || (m_State == eState.osProcFailed)
                    || (m_State == eState.osProcCanceled);
            }
        }

        /// <summary>The order or one of its items failed.</summary>
        public bool IsAnyFailed
        {
            get
            {
                // The order-level checks come first; then each item's error code is tested,
                // stopping at the first failure.
                if (IsFailed || m_ErrorCode.IsFailed)
                    return true;
                for (int i = 0; i < Count; i++)
                {
                    CProcessTagErrorCode error = GetErrorCode(i);
                    if ((error != null) && error.IsFailed)
                        return true;
                }
                return false;
            }
        }

        public bool IsAnyCanceled
        {
            // Looks only at the order state; item error codes are not consulted.
            get { return IsCanceled; }
        }
        #endregion

        #region kind
        public bool Read
        {
            get { return m_Flags.IsSet((int)eFlag.ofRead); }
            // Set with a bool sets or clears the bit; Read and Write are separate bits, so both
            // can be true unless ConvertToWrite clears one.
            set { m_Flags.Set((int)eFlag.ofRead, value); }
        }

        public bool Write
        {
            get { return m_Flags.IsSet((int)eFlag.ofWrite); }
            set { m_Flags.Set((int)eFlag.ofWrite, value); }
        }

        public bool Cyclic
        {
            get { return m_Flags.IsSet((int)eFlag.ofCyclic); }
            set { m_Flags.Set((int)eFlag.ofCyclic, value); }
        }

        public bool SyncAcquired
        {
            get { return m_Flags.IsSet((int)eFlag.ofSyncAcquired); }
            set { m_Flags.Set((int)eFlag.ofSyncAcquired, value); }
        }

        public bool FaultAnalysis
        {
            get { return m_Flags.IsSet((int)eFlag.ofFaultAnalysis); }
            set { m_Flags.Set((int)eFlag.ofFaultAnalysis, value); }
        }

        /// <summary>
        /// Aliases that read the same bits as the properties above.
        /// </summary>
        public bool IsRead { get { return Read; } }
        public bool IsWrite { get { return Write; } }
        public bool IsCyclic { get { return Cyclic; } }
        public bool IsSyncRegistered { get { return SyncAcquired; } }
        public bool IsFaultAnalysis { get { return FaultAnalysis; } }

        /// <summary>Synchronous: nobody is called back; the caller waits for the result.</summary>
        public bool IsSynchron
        {
            // Decided by the server callback only; CProcessOrderClient.IsSynchron instead tests
            // the client's callback, so the two can differ.
            get { return m_ServerCallback == null; }
        }

        public bool IsAsynchron
        {
            get { return !IsSynchron; }
        }
        #endregion

        #region clients
        public CProcessOrderClient Client
        {
            get { return m_Client; }
            // Assigning a client does not reset the done bit.
            set { m_Client = value; }
        }

        public ProcessCallbackDelegate ServerCallback
        {
            get { return m_ServerCallback; }
            set { m_ServerCallback = value; }
        }

        /// <summary>The client's own transaction, if it brings one.</summary>
        public DoTransDelegate TransDelegate
        {
            // Null without a client and for a client made with the callback constructor, which
            // leaves its transaction delegate unset.
            get { return (m_Client == null) ? null : m_Client.TransDelegate; }
        }

        public object[] TransArguments
        {
            get { return m_TransArguments; }
            set
            {
                // Old arguments are released before the new ones are unpacked; assigning the same
                // array again releases and unpacks it anew.
                if (m_TransArguments != null)
                    ReleaseTransArgs();
                m_TransArguments = value;
                if (value != null)
                    UnpackTransArgs(value);
            }
        }

        public CProcessTagErrorCode ErrorCode
        {
            get { return m_ErrorCode; }
            // Null is stored as SuccessCode.
            set { m_ErrorCode = (value == null) ? CProcessTagErrorCode.SuccessCode : value; }
        }
        #endregion
    }
    #endregion

    #region CProcessOrderClient
    /// <summary>
    /// The block or group an order is made for: asynchronous with a callback, or
    /// synchronous with an order type and the client's own transaction.
    /// </summary>
    public class CProcessOrderClient
    {
        /// <summary>
        /// Called with the finished order and the client's process object.
        /// </summary>
        public delegate void CallbackDelegate(CProcessOrder order, IProcessObject client);

        private IProcessObject m_Object = null;
        private CallbackDelegate m_Callback = null;
        private Type m_OrderType = null;
        private CProcessOrder.DoTransDelegate m_TransDelegate = null;

        /// <summary>
        /// Asynchronous client: order type and transaction delegate stay null.
        /// </summary>
        public CProcessOrderClient(IProcessObject client, CallbackDelegate callback)
        {
            m_Object = client;
            m_Callback = callback;
        }

        /// <summary>
        /// Synchronous client: the callback stays null, so IsAsynchron is false.
        /// </summary>
        public CProcessOrderClient(IProcessObject client, Type orderType, CProcessOrder.DoTransDelegate transDelegate)
        {
            m_Object = client;
            m_OrderType = orderType;
            m_TransDelegate = transDelegate;
        }

        public IProcessObject Object { get { return m_Object; } }
        public Type OrderType { get { return m_OrderType; } }
        public CProcessOrder.DoTransDelegate TransDelegate { get { return m_TransDelegate; } }
        public CallbackDelegate Callback { get { return m_Callback; } }

        public bool IsAsynchron
        {
            get { return m_Callback != null; }
        }

        public bool IsSynchron
        {
            get { return !IsAsynchron; }
        }

        /// <summary>
        /// Called from CProcessOrder.Done; does nothing for a client without a callback.
        /// </summary>
        internal void Invoke(CProcessOrder order)
        {
            if (m_Callback != null)
                m_Callback(order, m_Object);
        }
    }
    #endregion

    #region CVirtualOrder
    /// <summary>An order that holds its tags in arrays of a fixed size.</summary>
    public class CVirtualOrder : CProcessOrder
    {
        /// <summary>
        /// Parallel arrays: slot i of each belongs to one tag; the first m_Count slots are used and
        /// the capacity never grows.
        /// </summary>
        private IProcessTransId[] m_TransIds = null;
        private CProcessValue[] m_Values = null;
        private CProcessTagErrorCode[] m_ErrorCodes = null;
        private int m_Count = 0;

        public CVirtualOrder(int tagCount)
        {
            // A size below 1 is raised to 1, so every order can hold at least one tag.
            if (tagCount < 1)
                tagCount = 1;
            m_TransIds = new IProcessTransId[tagCount];
            m_Values = new CProcessValue[tagCount];
            m_ErrorCodes = new CProcessTagErrorCode[tagCount];
        }

        protected CVirtualOrder(CVirtualOrder order)
            : base(order)
        {
            // Same capacity as the source but no contents; CloneEmpty relies on this.
            m_TransIds = new IProcessTransId[order.m_TransIds.Length];
            m_Values = new CProcessValue[order.m_Values.Length];
            m_ErrorCodes = new CProcessTagErrorCode[order.m_ErrorCodes.Length];
        }

        protected override bool AddTag(CProcessTag tag)
        {
            // Takes the tag's current value as the value to carry.
            return AddTagValue(tag, tag.Value);
        }

        protected override bool AddTagValue(CProcessTag tag, CProcessValue prcValue)
        {
            // Full: e.g. capacity 2 holding 2, a third add returns false and nothing changes.
            if (m_Count == m_TransIds.Length)
                return false;
            m_TransIds[m_Count] = tag.TransId;
            // A null value is stored as Empty here, whereas SetProcessValue and WriteProcessValue
            // store null as given.
            m_Values[m_Count] = (prcValue == null) ? CProcessValue.Empty : prcValue;
            m_ErrorCodes[m_Count] = CProcessTagErrorCode.SuccessCode;
            m_Count++;
            return true;
        }

        public override void Clear()
        {
            // Only used slots are cleared, then the base resets counters and the order-level
            // error.
            for (int i = 0; i < m_Count; i++)
            {
                m_TransIds[i] = null;
                m_Values[i] = null;
                m_ErrorCodes[i] = null;
            }
            m_Count = 0;
            base.Clear();
        }

        public override int Count
        {
            get { return m_Count; }
        }

        public IProcessTransId TransId(int index)
        {
            return GetTransId(index);
        }

        public CProcessValue Value(int index)
        {
            return GetProcessValue(index);
        }

        public override IProcessTransId GetTransId(int index)
        {
            // An index out of range yields cInvalid rather than null.
            return (index >= 0 && index < m_Count) ? m_TransIds[index] : CProcessTransId.cInvalid;
        }

        public override CProcessTransIdList TransIdList
        {
            // The count goes with the array so the unused slots are left out.
            get { return new CProcessTransIdList(m_TransIds, m_Count); }
        }

        public override bool RemoveTag(CProcessTag tag)
        {
            int index = Find(tag);
            if (index == -1)
                return false;
            // Shifts later slots down one: with 3 tags, removing index 0 moves slots 1 and 2 to 0
            // and 1, the count drops to 2 and slot 2 is nulled.
            for (int i = index; i < m_Count - 1; i++)
            {
                m_TransIds[i] = m_TransIds[i + 1];
                m_Values[i] = m_Values[i + 1];
                m_ErrorCodes[i] = m_ErrorCodes[i + 1];
            }
            m_Count--;
            m_TransIds[m_Count] = null;
            m_Values[m_Count] = null;
            m_ErrorCodes[m_Count] = null;
            return true;
        }

        public override void SuspendTag(CProcessTag tag, bool exclude)
        {
            // exclude is passed on as the suspend flag; a tag not in the order is ignored.
            int index = Find(tag);
            if (index != -1)
                Suspend(index, exclude);
        }

        public override CProcessValue ReadProcessValue(CProcessTag tag)
        {
            int index = Find(tag);
            // A tag not in the order reads as Empty; a slot set to null reads as null.
            return (index == -1) ? CProcessValue.Empty : m_Values[index];
        }

        public override void WriteProcessValue(CProcessTag tag, CProcessValue prcValue)
        {
            int index = Find(tag);
            // Does not add a missing tag; AddTagValue does that.
            if (index != -1)
                m_Values[index] = prcValue;
        }

        public override CProcessValue GetProcessValue(int index)
        {
            return (index >= 0 && index < m_Count) ? m_Values[index] : CProcessValue.Empty;
        }

        public override void SetProcessValue(int index, CProcessValue prcValue)
        {
            if (index >= 0 && index < m_Count)
                m_Values[index] = prcValue;
        }

        public override CProcessOrder CloneEmpty()
        {
            return new CVirtualOrder(this);
        }

        public override CProcessTagErrorCode GetErrorCode(int index)
        {
            // Out of range or an unset slot gives UnknownError, never null.
            if (index >= 0 && index < m_Count && m_ErrorCodes[index] != null)
                return m_ErrorCodes[index];
            return CProcessTagErrorCode.UnknownError;
        }

        public override void SetErrorCode(int index, CProcessTagErrorCode error)
        {
            // An index out of range is ignored.
            if (index >= 0 && index < m_Count)
                m_ErrorCodes[index] = error;
        }
    }
    #endregion

    #region triggers
    /// <summary>
    /// Is told when the tags of its aspect have changed; the derived class does the work.
    /// </summary>
    public abstract class CProcessTrigger : IProcessObject
    {
        /// <summary>
        /// CProcessTriggerOrder.Process treats only Error as failure; Idle passes as success.
        /// </summary>
        public enum eResult
        {
            Idle = 0,
            Completed = 1,
            Error = 2
        }

        private string m_Aspect = string.Empty;

        protected CProcessTrigger(string aspect)
        {
            // A null aspect becomes the empty string, so Aspect and Name never return null.
            m_Aspect = (aspect == null) ? string.Empty : aspect;
        }

        protected CProcessTrigger(CProcessTrigger trigger)
        {
            m_Aspect = trigger.m_Aspect;
        }

        /// <summary>Processes the change of the blocks (comma separated block keys).</summary>
        protected abstract eResult Process(string blockList);

        public abstract IProcessObject Clone(ICloneProvider provider);

        /// <summary>
        /// Internal entry through which CProcessTriggerOrder.Process reaches the protected Process.
        /// </summary>
        internal eResult DoProcess(string blockList)
        {
            return Process(blockList);
        }

        public string Aspect
        {
            get { return m_Aspect; }
        }

        public string Name
        {
            get { return m_Aspect; }
        }
    }

    /// <summary>A list of triggers.</summary>
    public class CProcessTriggerList
    {
        /// <summary>
        /// Add skips null but not duplicates, so a trigger can appear more than once.
        /// </summary>
        private ArrayList m_Triggers = new ArrayList();

        public void Add(CProcessTrigger trigger)
        {
            if (trigger != null)
                m_Triggers.Add(trigger);
        }

        public bool Delete(CProcessTrigger trigger)
        {
            // IndexOf finds the first occurrence by Equals; only that one is removed.
            int index = m_Triggers.IndexOf(trigger);
            if (index == -1)
                return false;
            m_Triggers.RemoveAt(index);
            return true;
        }

        public bool Contains(CProcessTrigger trigger)
        {
            return m_Triggers.Contains(trigger);
        }

        public int Count
        {
            get { return m_Triggers.Count; }
        }

        public CProcessTrigger this[int index]
        {
            // An index out of range throws, as ArrayList's indexer does.
            get { return (CProcessTrigger)m_Triggers[index]; }
        }
    }

    /// <summary>
    /// Carries the triggers fired by an acquisition, each with the blocks that fired it,
    /// from the acquisition thread to the consumer thread.
    /// </summary>
    public class CProcessTriggerOrder
    {
        /// <summary>
        /// Marks the end of the stream: a consumer that meets it stops instead of processing.
        /// </summary>
        private class CTerminateTriggerOrder : CProcessTriggerOrder
        {
            internal override bool IsTerminate
            {
                get { return true; }
            }
        }

        /// <summary>
        /// The one shared sentinel instance handed out by Terminate.
        /// </summary>
        private static readonly CProcessTriggerOrder m_Terminate = new CTerminateTriggerOrder();

        /// <summary>
        /// Parallel lists: m_BlockLists[i] holds the block keys for m_Triggers[i].
        /// </summary>
        private ArrayList m_Triggers = new ArrayList();
        private ArrayList m_BlockLists = new ArrayList();

        public static CProcessTriggerOrder Terminate
        {
            get { return m_Terminate; }
        }

        internal virtual bool IsTerminate
        {
            get { return false; }
        }

        public void Clear()
        {
            // Both lists are cleared together to keep them aligned.
            m_Triggers.Clear();
            m_BlockLists.Clear();
        }

        /// <summary>Triggers are waiting to be processed.</summary>
        public bool IsReady
        {
            get { return m_Triggers.Count > 0; }
        }

        public int Count
        {
            get { return m_Triggers.Count; }
        }

        /// <summary>Adds the triggers of the list for the block.</summary>
        public void AddList(CProcessTriggerList list, CProcessKey blockKey)
        {
            if (list == null)
                return;
            // A null block key is recorded as the empty string.
            string key = (blockKey == null) ? string.Empty : blockKey.ToString();
            for (int i = 0; i < list.Count; i++)
            {
                CProcessTrigger trigger = list[i];
                // A trigger seen before only gains the block: lists A,B for K1 then A for K2 give
                // triggers A,B with blocks {K1,K2} and {K1}.
                int index = m_Triggers.IndexOf(trigger);
                if (index == -1)
                {
                    m_Triggers.Add(trigger);
                    CDelimitList blocks = new CDelimitList(',');
                    blocks.Add(key);
                    m_BlockLists.Add(blocks);
                    continue;
                }
                CDelimitList blockList = (CDelimitList)m_BlockLists[index];
                // A block already listed for the trigger is not added twice.
                if (blockList.Find(key) == -1)
                    blockList.Add(key);
            }
        }

        /// <summary>
        /// Processes each trigger with its blocks; the triggers that fail are added to
        /// failed. False if any failed.
        /// </summary>
        public bool Process(CProcessTriggerList failed)
        {
            bool ok = true;
            for (int i = 0; i < m_Triggers.Count; i++)
            {
                CProcessTrigger trigger = (CProcessTrigger)m_Triggers[i];
                // Starts as Error so a trigger that throws is treated as failed.
                CProcessTrigger.eResult result = CProcessTrigger.eResult.Error;
                try
                {
                    result = trigger.DoProcess(m_BlockLists[i].ToString());
                }
                catch (Exception ex)
                {
                    // The exception is logged and the loop goes on with the next trigger.
                    EventLog.CTraceLog.TraceErrorException(ex);
                }
                if (result == CProcessTrigger.eResult.Error)
                {
                    ok = false;
                    // With no list to collect into, only the return value reports failures; the
                    // order itself is not cleared here.
                    if (failed != null)
                        failed.Add(trigger);
                }
            }
            return ok;
        }
    }
    #endregion

    #region IProcessTransProvider
    /// <summary>What the mirror asks of its transaction server.</summary>
    public interface IProcessTransProvider
    {
        CProcessOrder GetReadOrder(Type type, object[] transArgs);
        CProcessOrder GetWriteOrder(Type type, bool readBack, object[] transArgs);
        CProcessOrder GetPostedOrder();
        bool PostOrder(CProcessOrder order);
        void ReleaseOrder(CProcessOrder order);
        CProcessOrder.eState CancelOrder(CProcessOrder order);
        bool ReadProcessOrder(CProcessOrder order);
        bool WriteProcessOrder(CProcessOrder order);
        bool CancelTransaction(string transId);
        bool IsNestedTransaction { get; }
        int ConnectState { get; }
        CProcessOrder CreateProcessOrder();
        bool ConfirmProcessOrder(CProcessOrder order);
        bool StartAcquisition(CProcessOrder order);
        bool StopAcquisition(CProcessOrder order);
        IProcessTransId GetTransId(string blockName, string tagAdress, TypeCode type, IProcessTransId transId, object[] serverArgs);
    }
    #endregion
}
