using System;
using System.Collections;

using LANTAVIA.Libraries.Core;

namespace LANTAVIA.Libraries.ProcessModel
{
    /// <summary>
    /// The source of the transactions of a server (the mirror): works on each acquisition cycle.
    /// </summary>
    public abstract class CProcessTransSource
    {
        protected IProcessTransProvider m_Provider = null;

        /// <summary>The tags by mirror id, where a source keeps such a list.</summary>
        protected CProcessTagList m_TransTagList = null;

        protected CProcessTransSource(IProcessTransProvider provider)
        {
            m_Provider = provider;
        }

        /// <summary>Does the work of one acquisition cycle; false ends the acquisition.</summary>
        public abstract bool DoWork(CProcessTriggerOrder triggerOrder);

        /// <summary>Analyses the events of the process.</summary>
        protected virtual bool ProcessFaultAnalysis()
        {
            return false;
        }
    }

    /// <summary>
    /// Stands in the place of a sub server's mirror until the sub server starts: it names
    /// the mirror to take the sub mirror from and the conditions to select by.
    /// </summary>
    public class CProcessSubMirrorProvider : CProcessMirror, IProcessSubMirrorProvider
    {
        private CProcessMirror m_Mirror = null;
        private CSelectConditionSet m_Conditions = null;

        public CProcessSubMirrorProvider(CProcessMirror mirror, CSelectConditionSet conditions)
            : base((IProcessTransProvider)null)
        {
            m_Mirror = mirror;
            m_Conditions = conditions;
        }

        public CProcessMirror Mirror
        {
            get { return m_Mirror; }
        }

        public CSelectConditionSet Conditions
        {
            get { return m_Conditions; }
        }

        protected override CProcessBlock CreateBlock()
        {
            return null;
        }

        protected override CProcessGroup CreateGroup()
        {
            return null;
        }

        public override CProcessMirror Clone(IProcessTransProvider transProvider, ICloneProvider cloneProvider)
        {
            return new CProcessSubMirrorProvider(m_Mirror, m_Conditions);
        }

        public override bool DoWork(CProcessTriggerOrder triggerOrder)
        {
            return false;
        }
    }

    /// <summary>
    /// The sub servers of a transaction server: the main server's provider holds them by key,
    /// a sub server's provider knows its main server.
    /// </summary>
    public class CProcessSubServProvider
    {
        private Hashtable m_Servers = null;
        private Guid m_Key = Guid.Empty;
        private CProcessTransServer m_MainServer = null;

        private CProcessSubServProvider()
        {
        }

        /// <summary>The provider of a sub server started by the main server.</summary>
        public static CProcessSubServProvider Create(Guid key, CProcessTransServer mainServer)
        {
            CProcessSubServProvider provider = new CProcessSubServProvider();
            provider.m_Key = key;
            provider.m_MainServer = mainServer;
            return provider;
        }

        /// <summary>The provider of the main server (the given one if it is one already).</summary>
        public static CProcessSubServProvider CreateMain(CProcessSubServProvider provider)
        {
            if ((provider != null) && !provider.IsSubserver)
                return provider;
            CProcessSubServProvider main = new CProcessSubServProvider();
            main.m_Servers = new Hashtable();
            return main;
        }

        public bool IsSubserver
        {
            get { return m_Servers == null; }
        }

        public Guid Key
        {
            get { return m_Key; }
        }

        public CProcessTransServer MainServer
        {
            get { return m_MainServer; }
        }

        public bool AddServer(Guid key, CProcessTransServer server)
        {
            if (IsSubserver || m_Servers.Contains(key))
                return false;
            m_Servers.Add(key, server);
            return true;
        }

        public bool RemoveServer(Guid key)
        {
            if (IsSubserver || !m_Servers.Contains(key))
                return false;
            m_Servers.Remove(key);
            return true;
        }

        public bool Contains(Guid key)
        {
            return !IsSubserver && m_Servers.Contains(key);
        }

        public CProcessTransServer this[Guid key]
        {
            get { return IsSubserver ? null : (CProcessTransServer)m_Servers[key]; }
        }

        public CProcessTransServer[] GetServers()
        {
            if (IsSubserver)
                return new CProcessTransServer[0];
            CProcessTransServer[] servers = new CProcessTransServer[m_Servers.Count];
            m_Servers.Values.CopyTo(servers, 0);
            return servers;
        }

        /// <summary>
        /// The server stops: the main server stops its sub servers first.
        /// </summary>
        public bool Stop(CProcessTransServer server)
        {
            if (IsSubserver)
                return true;
            bool stopped = true;
            CProcessTransServer[] servers = GetServers();
            for (int i = 0; i < servers.Length; i++)
            {
                if (servers[i] == server)
                    continue;
                stopped &= servers[i].Stop();
            }
            m_Servers.Clear();
            return stopped;
        }
    }

    /// <summary>
    /// A transaction server whose process is the mirror itself: read orders take the values
    /// of the mirror's tags, write orders succeed; derived servers reach real processes.
    /// </summary>
    public abstract class CVirtualTransServer : CProcessTransServer
    {
        private bool m_IsSubServer = false;

        protected CVirtualTransServer()
        {
        }

        /// <summary>A server made from another one (a sub server).</summary>
        protected CVirtualTransServer(CVirtualTransServer server, bool isSubServer)
        {
            m_IsSubServer = isSubServer;
        }

        protected bool IsVirtualSubServer
        {
            get { return m_IsSubServer; }
        }

        /// <summary>The number of variables (tags) an order carries.</summary>
        protected virtual int GetMaxVariables
        {
            get
            {
                CProcessMirror mirror = Mirror;
                return (mirror == null) ? 1 : mirror.MaxTransId.MirrorId + 1;
            }
        }

        protected override bool ProcessStateChanged(ref short state, ref DateTime timeStamp)
        {
            return false;
        }

        protected override CProcessStatusset CreateStatusset()
        {
            return new CProcessStatusset();
        }

        protected override CProcessAlarmSequence CreateAlarmSequence()
        {
            return null;
        }

        protected override CProcessBlockOperation CreateOperation(CProcessKey blockKey, string fieldId)
        {
            return null;
        }

        protected override bool IsASRTransaction
        {
            get { return false; }
        }

        protected override CProcessOrder.eState ReadProcessOrder(CProcessOrder order, CProcessOrder.ProcessCallbackDelegate pCallback)
        {
            CProcessMirror mirror = Mirror;
            if (mirror != null)
                mirror.GetValuesWait(order);
            return Processed(order, pCallback);
        }

        protected override CProcessOrder.eState WriteProcessOrder(CProcessOrder order, CProcessOrder.ProcessCallbackDelegate pCallback)
        {
            return Processed(order, pCallback);
        }

        private CProcessOrder.eState Processed(CProcessOrder order, CProcessOrder.ProcessCallbackDelegate pCallback)
        {
            order.SetJustProcessed();
            for (int i = 0; i < order.Count; i++)
                order.SetErrorCode(i, CProcessTagErrorCode.SuccessCode);
            order.SetProcSucceeded();
            if (pCallback != null)
                pCallback(order);
            return CProcessOrder.eState.osJustProcessed;
        }

        protected override bool CancelTransaction(string transId)
        {
            return true;
        }

        public override IProcessTransId GetTransId(string blockName, string tagAdress, TypeCode type, IProcessTransId transid, object[] serverArgs)
        {
            if ((transid != null) && transid.IsDefined)
                return transid;
            return CProcessTransId.Create();
        }

        public override CProcessOrder CreateProcessOrder()
        {
            return new CVirtualOrder(GetMaxVariables);
        }

        public override bool ReadAlarmList(CProcessRecordset recordset)
        {
            return false;
        }

        public override bool QuitAlarmList(CProcessRecordset recordset)
        {
            return false;
        }

        public override DateTime CurrentTime
        {
            get { return DateTime.Now; }
        }
    }
}
