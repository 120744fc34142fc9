/*
 * Runs process operations on a worker thread and routes their tag reads and writes through a
 * provider. Execute stores the arguments and starts the thread, whose DoWork calls the subclass's
 * Execute; a CProcessOperationException raised there ends the work as a cancel. The block variant
 * sits between an operation and a global provider. It installs itself as the base class's
 * provider, maps operation tags to the block's tags and forwards each call. It turns a canceled
 * result into that exception, so a cancel during any transfer stops the operation.
 */
using System;

using LANTAVIA.Libraries.Core;
using LANTAVIA.Libraries.IpcNet;

namespace LANTAVIA.Libraries.ProcessModel
{
    #region CProcessOperation Implementation

    public abstract class CProcessOperation : CBlockedThread
    {
        /// <summary>
        /// Finishing is an alias of poReady (both are 0), not a separate state.
        /// </summary>
        protected enum eState
        {
            poReady  = 0,
            poRun    = 1,
            poCancel = 2,
            poRetry  = 3,
            Finishing = poReady
        }
      // public   Members
        public    CProcessOperation(IProcessOperationProvider provider) { m_Provider = provider; }

        public  virtual  bool IsExecutable
        { 
            get { return m_Provider != null; }
        }

        /// <summary>
        /// Returns false without starting a thread when no provider is set. Otherwise the result is
        /// whatever StartWaitThread reports.
        /// </summary>
        public   virtual bool Execute(IOperationArgument[] args)
        {
            if (!IsExecutable)
                return false;

            // The arguments are stored before the thread starts so that GetArgValue sees them
            // inside Execute.
            m_Arguments = args;

            return StartWaitThread();
        }

        public   virtual bool Cancel()
        {
            // Only forwards to the provider and leaves m_State alone. Wakeup is what marks the
            // operation as canceled.
            return m_Provider.CancelTransaction();
        }

      // protected Members
        protected abstract  eState       Execute();

      // internal Members
        internal   IProcessOperationProvider 
                   Provider     
        { 
            get { return m_Provider; }
            set { m_Provider = value; }
        }

      // private   Members
        private    CProcessOperation() {}

        private IProcessOperationProvider m_Provider  = null;
        /// <summary>
        /// Starts as poReady, and Wakeup is the only place that changes it, always to poCancel.
        /// Nothing in this class sets it back.
        /// </summary>
        private eState                    m_State     = eState.poReady;
        protected IOperationArgument[]    m_Arguments = null;
    
        /// <summary>
        /// A linear search by identifier in which the first match wins. With no arguments or no
        /// match, the result is CVariantValue.Empty.
        /// </summary>
        protected   CVariantValue 
                    GetArgValue(string identifier)
                    {
                        if (m_Arguments != null) {
                            for (int i = 0; i < m_Arguments.Length; i ++) {
		                        string sId = m_Arguments[i].Identifier;
                                if (sId == identifier)
                                    return m_Arguments[i].Value;
                            }
                        }
                        return CVariantValue.Empty;
                    }

        protected  override bool WaitBlocked()
        {
            // True until Wakeup has marked the operation as canceled.
            return m_State != eState.poCancel;
        }

        protected  override void Wakeup()
        {
            m_State = eState.poCancel;
        }

        protected  override bool DoWork()
        {
            eState state   = eState.poRun;

            try {
                state = Execute();
            } 
            catch (Exception e) {
                // The exception type is compared exactly, so a derived exception takes the other
                // branch. Both branches end with DoWork returning false.
                if (typeof(CProcessOperationException) == e.GetType())
                    state = eState.poCancel;
                else
                    return false;
            }

            // True only when Execute asked for a retry. poReady, poRun and poCancel all give
            // false.
            return state == eState.poRetry;
        }

        public static CVariantValue.eConvertValue 
                    ConvertValue(IProcessOperationTag tag, TypeCode dataType, ref CProcessValue prcValue)
                    {
                        // prcValue is always replaced by a new value of the requested type. On
                        // cvEmpty the caller therefore gets an empty value of that type rather
                        // than its previous contents.
                        prcValue  = new CProcessValue(dataType);

                        if (tag.Value.IsEmpty)
                            return CVariantValue.eConvertValue.cvEmpty;

                        return prcValue.SetConvertValue(tag.Value);
                    }

        public static CVariantValue.eConvertValue 
                    ConvertValue(CProcessTag tag, TypeCode dataType, ref CProcessValue prcValue)
                    {
                        prcValue  = new CProcessValue(dataType);

                        if (tag.Value.IsEmpty)
                            return CVariantValue.eConvertValue.cvEmpty;

                        return prcValue.SetConvertValue(tag.Value);
                    }
    }

    #endregion

    #region CProcessBlockOperation Implementation
    public abstract class CProcessBlockOperation : CProcessOperation, IProcessOperationProvider
    {
      // public   Members
        public  CProcessBlockOperation(IProcessOperationProvider provider, CProcessBlock block)
                : base(provider) 
                { 
                    m_Provider = provider; 
                    m_Block    = block;
                    // From here on the base provider is this object, which forwards to the global
                    // provider kept in m_Provider. Since the base provider is then non-null,
                    // IsExecutable below depends on m_Block.
                    Provider   = this;
                }

        public  override bool IsExecutable
        { 
            get { return base.IsExecutable && m_Block != null; }
        }

        public  abstract 
                CVariantValue 
                CallFunction(
                    IOperationArgument     functionId, 
                    IOperationArgument[]   functionArgs,
                    IProcessOperationTag[] setTags,  
                    IProcessOperationTag[] getTags
                    );

      // protected Members
        protected    CProcessTag    GetTag(int index)                { return (index >= 0 && index < m_Block.Tags.Count) ? m_Block.Tags[index] : null; }
        protected    CProcessTag    GetTag(string name)              { return m_Block.GetTag(name); }
        /// <summary>
        /// The two transaction-id lookups differ only in the comparison mode they pass to the
        /// block.
        /// </summary>
        protected    CProcessTag    GetTag(IProcessTransId transId)  { return m_Block.GetTag(transId, CProcessTagList.eCompare.cmpEqual); }
        protected    CProcessTag    GetTagByMirrorId(IProcessTransId transId){ return m_Block.GetTag(transId, CProcessTagList.eCompare.cmpMirrorId); }

        protected    CProcessValue  GetValue(string paramName)
                     {
                         CProcessTag tag = GetTag(paramName);
                         // A missing tag reads as CProcessValue.Empty, not null.
                         return (tag != null) ? tag.Value : CProcessValue.Empty;
                     }

        protected    bool           SetValue(string tagName, CProcessValue prcValue)
                     {
                         CProcessTag tag = GetTag(tagName);
                         if (tag == null)
                             return false;

                         tag.Value = prcValue;
                         return true;
                     }

        protected    CProcessTag    GetTag(IProcessOperationTag operationTag) { return m_Block.GetTag(operationTag); }
        protected    CProcessTagList 
                     GetTagListFromOperationTags(IProcessOperationTag[] tags)
                     { 
                         return m_Block.GetTagListFromOperationTags(tags);
                     }
        protected    IProcessOperationProvider 
                     GlobalOperationProvider { get { return m_Provider; } }

      // private   Members
        private         IProcessOperationProvider   m_Provider = null;
        /// <summary>
        /// All tag lookups below go through this block, so it must be set for any of them to work.
        /// </summary>
        protected       CProcessBlock               m_Block    = null;

        //
        //  IProcessOperationProvider interface
        //  -----------------------------------

        eOperationResult 
        IProcessOperationProvider.ReadTagDirect(IProcessOperationTag readTag)
        {
            // A tag the block does not know fails before the global provider is called. A tag that
            // is found is attached to the operation tag, which is then handed to the global
            // provider.
            CProcessTag tag = GetTag(readTag);
            if (tag == null)
                return eOperationResult.orFailed;

            readTag.Tag = tag;
            eOperationResult result = m_Provider.ReadTagDirect(readTag);

            // A cancel from the global provider becomes an exception, so DoWork ends the operation
            // as canceled instead of returning the result to Execute.
            if (result == eOperationResult.orCanceled)
                throw new CProcessOperationException(eDialogAction.daBreak);

            return result;
        }

        eOperationResult 
        IProcessOperationProvider.ReadTags(IProcessOperationTag[] readTags, object[] transArgs)
        {
            // Every operation tag must resolve to a block tag. If even one does not, nothing is
            // read.
            if (m_Block.ResolveOperationTags(readTags) != readTags.Length)
                return eOperationResult.orFailed;

            eOperationResult result = m_Provider.ReadTags(readTags, transArgs); 
            if (result == eOperationResult.orCanceled)
                throw new CProcessOperationException(eDialogAction.daBreak);

            return result;
        }

        eOperationResult 
        IProcessOperationProvider.WriteTagDirect(IProcessOperationTag writeTag)
        {
            CProcessTag tag = GetTag(writeTag);
            if (tag == null)
                return eOperationResult.orFailed;

            writeTag.Tag = tag;
            eOperationResult result = m_Provider.WriteTagDirect(writeTag);

            if (result == eOperationResult.orCanceled)
                throw new CProcessOperationException(eDialogAction.daBreak);

            return result;
        }

        eOperationResult 
        IProcessOperationProvider.WriteTags(IProcessOperationTag[] writeTags)
        {
            // As with reads, if any tag fails to resolve, the whole write fails before anything is
            // sent.
            if (m_Block.ResolveOperationTags(writeTags) != writeTags.Length)
                return eOperationResult.orFailed;

            eOperationResult result = m_Provider.WriteTags(writeTags); 
            if (result == eOperationResult.orCanceled)
                throw new CProcessOperationException(eDialogAction.daBreak);

            return result;
        }

        /// <summary>
        /// Status queries pass straight through to the global provider.
        /// </summary>
        CProcessTagErrorCode IProcessOperationProvider.LastErrorCode { get { return m_Provider.LastErrorCode; } }
        CProcessTagErrorCode IProcessOperationProvider.DeviceStatus  { get { return m_Provider.DeviceStatus;  } }
        bool                 IProcessOperationProvider.IsConnected   { get { return m_Provider.IsConnected;   } }

        bool 
        IProcessOperationProvider.CancelTransaction()
        { 
            return m_Provider.CancelTransaction(); 
        }
    }
    #endregion
}
