/*
 * Abstract base for a transaction server that keeps a process mirror and an alarm sequence current
 * and carries read and write orders between clients and the process. InitASR builds the model,
 * mirror, alarm sequence, post queue and pooled order queues; order requests depend on those
 * queues, so they need InitASR first. Trigger orders circulate between two queues: AttachASRData
 * takes one from m_ASRQueue, ReadASRData fills it, SignalASRData hands it to m_CnsQueue, WaitData
 * takes it out, ProcessData runs it and ReleaseData returns it. Process orders come from release
 * queues keyed by runtime type, run through DoProcessOrder with a read or write delegate, and
 * return through ReleaseProcessOrder. Sub servers are clones that see the parent mirror through a
 * filtering provider.
 */
using System;

using LANTAVIA.Libraries.Core;
using LANTAVIA.Libraries.EventLog;
using LANTAVIA.Libraries.IpcNet;

namespace LANTAVIA.Libraries.ProcessModel
{
	public abstract class CProcessTransServer : CTransServer, IProcessTransProvider, IProcessMirrorCreator
	{
		public static Guid MainServerId=Guid.Empty;		

		public CProcessTransServer()
			: base()
		{			
			// Init Queues
			m_CnsQueue.Create(gMaxTriggerOrders+1);
			m_ASRQueue.Create(gMaxTriggerOrders);
		}
		~CProcessTransServer()
		{
			m_Status=null;
			m_AlarmSequence=null;					
			m_Mirror=null;	
		}

		#region private and internal members
		// private members

		private static readonly int gMaxTriggerOrders=3;
		/// <summary>
		/// Number of pooled orders in the first release queue, and the capacity of the post queue.
		/// </summary>
		private static readonly int gMaxProcessOrders=10;

		private CProcessMirror m_Mirror=null;
		private CProcessAlarmSequence m_AlarmSequence=null;
		private CProcessStatusset m_Status=null;
		private IProcessFaceplate m_Faceplate=null;

		private CRateScaler m_MirrorRate=new CRateScaler();
		private CRateScaler m_AlarmRate=new CRateScaler();

		/// <summary>
		/// Static, so one value is shared by every server including sub servers, and each InitASR
		/// overwrites it.
		/// </summary>
		private static double m_ASRRate=1.0;

		private CProcessTriggerQueue m_ASRQueue=new CProcessTriggerQueue();
		private CProcessTriggerQueue m_CnsQueue=new CProcessTriggerQueue();

		private CProcessTriggerOrder m_ASROrder=null;
		private CProcessTriggerOrder m_CnsOrder=null;

		private CProcessMultiOrderQueue m_ReleaseQueues=null;
		private CProcessOrderQueue m_PostQueue=null;

		private CProcessSyncQueue m_SyncQueue=null;
		private CProcessSubServProvider m_SubServProvider=null;

		#region private and internal methods
		// private and internal methods
		private bool DoProcessOrder(CProcessOrder order, CProcessOrder.DoTransDelegate pDelegate)
		{			
			// Runs one order through the read or write delegate, with ProcessOrderDone as the
			// callback. A synchronous order creates the sync queue on first use, sized like the
			// post queue, which only exists after InitASR. Returns false when the delegate reports
			// failure, cancellation or missing async support.
			CProcessOrder.eState state=CProcessOrder.eState.osFailed;
			
			bool isSync=order.IsSynchron;

			if (isSync && (m_SyncQueue==null))
			{
				m_SyncQueue=new CProcessSyncQueue();
				m_SyncQueue.Create(m_PostQueue.Size);
			}

			state=pDelegate(order, new CProcessOrder.ProcessCallbackDelegate(this.ProcessOrderDone));
			
			if ((state==CProcessOrder.eState.osAsyncNotSupported) || 
				(state==CProcessOrder.eState.osFailed) ||
				(state==CProcessOrder.eState.osCanceled))
			{
				if (state==CProcessOrder.eState.osAsyncNotSupported)
					CTraceLog.TraceErrorCC(EventLog, "The process does not support any asynchronous communication");				
				else if (state==CProcessOrder.eState.osFailed)
					CTraceLog.TraceErrorCC(EventLog, "Unknown error at DoProcessOrder");								
				// an order reported done before it was refused is not waited for
				if (isSync)
					m_SyncQueue.TryWaitObject();
				return false;	
			}

			if (isSync)
			{
				// Example: osJustProcessed and osProcFailed both block in WaitOrder, because
				// ProcessOrderDone queues a synchronous order whatever its outcome. Any other
				// accepted state returns true without waiting.
				bool isWaitProc=(state==CProcessOrder.eState.osWaitProcessed) ||
					(state==CProcessOrder.eState.osJustProcessed);
				bool isErrorProc=(state==CProcessOrder.eState.osProcCanceled) ||
					(state==CProcessOrder.eState.osProcFailed);
				if (isWaitProc || isErrorProc)
					m_SyncQueue.WaitOrder();
			}
			else
			{
				// An asynchronous order that has already succeeded when the delegate returns was
				// finished inline, and this is only logged.
				if (order.IsSucceeded)
					CTraceLog.TraceWarningCC(EventLog, "An asynchronous order was processed synchronously");				
			}
		
			return true;
		}
		/// <summary>
		/// Synchronous orders go to the sync queue where DoProcessOrder waits for them.
		/// Asynchronous orders run their own Invoke.
		/// </summary>
		private bool ProcessOrderDone(CProcessOrder order)
		{
			if (order.State==CProcessOrder.eState.osProcFailed)
				CTraceLog.TraceErrorCC(EventLog, "Error reading process data");
			
			// a failed or canceled order ends the wait too
			if (order.IsSynchron)
				m_SyncQueue.AddOrder(order);
			else
			{
				order.Invoke();				
			}

			return true;
		}
		/// <summary>
		/// The clone gets a CProcessSubMirrorProvider that wraps this mirror with the conditions;
		/// the clone's InitASR later turns that wrapper into a sub model.
		/// </summary>
		protected CProcessTransServer CreateSubServer(CSelectConditionSet conditions)
		{
			CProcessTransServer subServ=CloneSubServer();
			if (subServ==null)
				return null;
			
			subServ.m_Mirror=new CProcessSubMirrorProvider(m_Mirror, conditions);

			return subServ;
		}
		protected bool IsSubserver
		{
			get
			{
				return ((m_SubServProvider!=null)&&(m_SubServProvider.IsSubserver));
			}
		}

		protected abstract bool ProcessStateChanged(ref short state, ref DateTime timeStamp);

		protected virtual CProcessSubModelBase CreateSubModelBase(CProcessMirror mirror, CSelectConditionSet conditions)
		{
			return new CProcessSubModelBase(mirror, conditions, ASRRate);
		}
		protected abstract CProcessModelBase CreateModelBase();
		protected abstract CProcessMirror CreateMirror();
		protected abstract CProcessTransServer CloneSubServer();
		protected abstract CProcessStatusset CreateStatusset();
		protected abstract CProcessAlarmSequence CreateAlarmSequence();
		protected abstract CProcessBlockOperation CreateOperation(CProcessKey blockKey, string fieldId);
		protected abstract bool IsASRTransaction { get; }
		protected abstract CProcessOrder.eState ReadProcessOrder(CProcessOrder order, CProcessOrder.ProcessCallbackDelegate pCallback);
		protected abstract CProcessOrder.eState WriteProcessOrder(CProcessOrder order, CProcessOrder.ProcessCallbackDelegate pCallback);
		protected abstract bool CancelTransaction(string transId);

		/// <summary>
		/// With no sub server provider the stop is confirmed at once; otherwise it fails when the
		/// provider's Stop returns false.
		/// </summary>
		protected override eConfirmStop ConfirmStop()
		{ 
			if (m_SubServProvider==null)
				return eConfirmStop.Ok;
			if (!m_SubServProvider.Stop(this))
				return eConfirmStop.Failed;	
			return eConfirmStop.Ok; 
		}

		protected override int ASRTimeout
		{
			get
			{
				// Ten times ASRTime; for example, 100 gives 1000.
				return ASRTime*10;
			}
		}
		protected override bool InitASR()
		{						
			// determine the real mirrorprovider
			CProcessModelBase model=null;

			// In a sub server, m_Mirror still holds the wrapper set by CreateSubServer. It becomes
			// a sub model over the parent mirror and is cleared, so the real mirror can be created
			// below.
			IProcessSubMirrorProvider subMirror=m_Mirror as IProcessSubMirrorProvider;
			if (subMirror!=null)
			{
				model=CreateSubModelBase(subMirror.Mirror, subMirror.Conditions);
				m_Mirror=null;
			}
			if (model==null)
			{
				model=CreateModelBase();
			}
			if (!model.Open())
			{
				CTraceLog.TraceErrorCC(EventLog, "Error opening model database {0}", model.Name); 
				return false;
			}					
			
			// Init ASR Rate
			m_ASRRate=model.ASRRate;
			// A model rate of 0 falls back to 1.
			if (m_ASRRate==0)
				m_ASRRate=1;
			m_MirrorRate.Rate=model.MirrorRate;
			m_AlarmRate.Rate=model.AlarmRate;
						
			// Fills m_ASRQueue with the trigger orders that AttachASRData takes from it.
			for (int i=0; i<gMaxTriggerOrders; i++ )
			{
				m_ASRQueue.AddOrder(new CProcessTriggerOrder());				
			}

			CStopWatch watch=new CStopWatch();
			watch.Start();	
	
			// Create/Open and Init Mirror	
			CTraceLog.TraceCC(EventLog, "Start creating processmirror");
			// The model chooses the mirror creator and gets this server, whose
			// IProcessMirrorCreator implementation calls CreateMirror.
			IProcessMirrorCreator creator=model.GetMirrorCreator(this);
			m_Mirror=creator.CreateMirror(this);
			bool isMirrorCreated=false;
			if ((m_Mirror!=null) && m_Mirror.Create(model))
			{
				CTraceLog.TraceDebug("time creating mirror: {0}", watch.LapTimeSpan.ToString()); 
				if (m_Faceplate!=null)
					m_Faceplate.Mirror=m_Mirror;
				isMirrorCreated=m_Mirror.Init(model);

				CTraceLog.TraceDebug("time initialising mirror: {0}", watch.LapTimeSpan.ToString()); 

				watch.Stop();
				
				if (isMirrorCreated)
				{					
					// The post queue and first release queue are built only once the mirror has
					// been initialised.
					m_PostQueue=new CProcessOrderQueue();
					m_PostQueue.Create(gMaxProcessOrders);

					CProcessOrderQueue releaseQueue=new CProcessOrderQueue();
					releaseQueue.Create(gMaxProcessOrders);
					CProcessOrder order=null;
					for (int i=0; i<gMaxProcessOrders; i++ )
					{
						order=CreateProcessOrder();
						order.Init();
						releaseQueue.AddOrder(order);
					}
					// The first release queue is keyed by the runtime type of the last order
					// built, so CreateProcessOrder is expected to return one type each time.
					m_ReleaseQueues=new CProcessMultiOrderQueue(order.GetType(), releaseQueue);

					isMirrorCreated=m_Mirror.Synchronize(model.IsWriteStartValues, false);
				}
			}

			if (!isMirrorCreated)
			{
				CTraceLog.TraceCC(EventLog, "Error creating processmirror");
				model.Close();
				return false;
			}
						
			// Create/Open and Init AlarmSequence
			m_AlarmSequence=CreateAlarmSequence();
			// Starts as true, because the mirror exists at this point. A missing alarm sequence,
			// or one whose Create fails, still counts as success; only a failed Init gives false.
			bool isAlarmSequenceCreated=isMirrorCreated;
			if ((m_AlarmSequence!=null) && m_AlarmSequence.Create(model))
			{
				isAlarmSequenceCreated=m_AlarmSequence.Init(model);			
				m_AlarmSequence.AttachFAMaster(m_Mirror);			
			}

			if (!isAlarmSequenceCreated)
			{
				CTraceLog.TraceCC(EventLog, "Error creating alarm sequence");
			}

			// create mirror status
			m_Status=CreateStatusset();

			string strAlarmRate=string.Empty;
			if (m_AlarmSequence!=null)
				strAlarmRate=string.Format("AlarmSequence: {0} Hz", m_AlarmRate.ToString(m_ASRRate));
			CTraceLog.TraceCC(EventLog, "Actual Rates: ASR {0} Hz Mirror {1} Hz {2}", 
				m_ASRRate.ToString("#,##0.00;(#,##0.00);-"), 
				m_MirrorRate.ToString(m_ASRRate), strAlarmRate);	
			 
			// The model is closed once setup ends, on the failure path above as well as here.
			model.Close();
			return isAlarmSequenceCreated;
		}

		/// <summary>
		/// Reads all requested values of the process mirror and the alarm sequence.
		/// </summary>
		/// <param name="data">not used here.</param>
		/// <param name="readCount">number of read jobs started.</param>
		/// <returns>false if the mirror could not do its work.</returns>
		protected override bool ReadASRData(object data, ref long readCount, ref bool postRead)
		{				
			// readCount ends at 0, 1 or 2: one job for the mirror and one for the alarm sequence,
			// each only when its rate scaler releases this cycle.
			readCount=0;
			
			short state=0;
			DateTime timeStamp=DateTime.Now;
			if (ProcessStateChanged(ref state, ref timeStamp))
				m_EventSink.FireDataSourceChanged(state, timeStamp);
			
			// The attached trigger order is cleared before either source adds work to it.
			m_ASROrder.Clear();
			if (m_MirrorRate.Release)
			{
				if ((m_Mirror==null) || !m_Mirror.DoWork(m_ASROrder))
					return false;
				readCount++;
			}
			
			// Unlike the mirror, an alarm sequence whose DoWork fails does not end the cycle; it
			// is just not counted.
			if (m_AlarmRate.Release && (m_AlarmSequence!=null) && m_AlarmSequence.DoWork(m_ASROrder))				
				readCount++;
			
			return true;
		}
		protected override bool ASRDataCanProcessed
		{
			get
			{			
				return m_ASROrder.IsReady;				
			}
		}		
		protected override bool IsSynced
		{
			get
			{
				return true;
			}
		}
		protected override bool IsASRDataAttached
		{
			get
			{
				return (m_ASROrder!=null);
			}
		}
		protected override bool AttachASRData()
		{
			// Takes from m_ASRQueue without blocking and returns false when no trigger order is
			// free.
			return ((m_ASROrder=m_ASRQueue.TryWaitOrder())!=null);
		}
		protected override bool SignalASRData()
		{
			// Hands the filled order to the consumer side; m_ASROrder keeps referring to it until
			// DetachASRData.
			return m_CnsQueue.AddOrder(m_ASROrder);			
		}
		protected override bool DetachASRData()
		{
			m_ASROrder=null;
			return true;
		}
		protected override bool CancelASRData()
		{
			// Puts the unused order back into m_ASRQueue.
			return m_ASRQueue.AddOrder(m_ASROrder);
		}
		protected override double ASRRate
		{
			get
			{
				return m_ASRRate;
			}
		}
		protected override ITransServFaceplate Faceplate
		{
			get
			{
				return m_Faceplate;
			}
		}

		protected override eWatchDog WaitData(int milliseconds)
		{
			CQueue.eState queueState=CQueue.eState.terminated;
			m_CnsOrder=m_CnsQueue.WaitOrder(milliseconds, ref queueState);
			// Any queue state other than riseup or timeout means termination.
			if ((queueState!=CQueue.eState.riseup) && (queueState!=CQueue.eState.timeout))
				return eWatchDog.Terminated;
			
			if (queueState==CQueue.eState.timeout)
				return eWatchDog.Timeout;

			// A null order, or the Terminate order from WakeupCns, counts as an event rather than
			// data.
			if ((m_CnsOrder==null) || m_CnsOrder.IsTerminate)
				return eWatchDog.Events;
			
			return eWatchDog.Data;
		}
		protected override bool ReleaseData()
		{
			// Returns the consumed order to m_ASRQueue, closing the circle.
			return m_ASRQueue.AddOrder(m_CnsOrder);
		}
		protected override bool ProcessData()
		{
			CProcessTriggerList triggerList=new CProcessTriggerList();
			bool isProcessed=m_CnsOrder.Process(triggerList);
			// When processing fails with triggers collected, the mirror deregisters those
			// triggers. The order is cleared either way before it goes back.
			if (!isProcessed && (triggerList.Count>0))
				m_Mirror.PanicDeregister(triggerList);
			
			m_CnsOrder.Clear();
			return isProcessed;
		}
		#endregion private and internal methods

		#region internal methods called by mirrors
		internal void ReleaseProcessOrder(CProcessOrder order)
		{
			if (order==null)
				return;
			// Release is called on the order before it returns to the pool queue for its type.
			order.Release();
			m_ReleaseQueues.AddOrder(order);
		}
		internal int CancelPostedOrders(bool isCallback)
		{
			CProcessOrder order=null;
			int count=0;
			do
			{
				// Drains the post queue without blocking. With isCallback each order is canceled
				// through CancelProcessOrder; otherwise it is marked canceled and Done. Every
				// drained order goes back to its pool, and the number drained is returned.
				order=m_PostQueue.TryWaitOrder();
				if (order!=null)
				{
					count++;
					if (isCallback)
					{
						CancelProcessOrder(order, null);			
					}
					else
					{
						order.SetCanceled();
						order.Done();
					}
					ReleaseProcessOrder(order);
				}
			} while (order!=null);
			return count;
		}
		#endregion

		#endregion


		#region public members

		public abstract int ConnectState { get; }
		public abstract IProcessTransId GetTransId(string blockName, string tagAdress, TypeCode type, IProcessTransId transid, object[] serverArgs);
		public abstract CProcessOrder CreateProcessOrder();
		public abstract bool ReadAlarmList(CProcessRecordset recordset);
		public abstract bool QuitAlarmList(CProcessRecordset recordset);
		public abstract DateTime CurrentTime { get; }

		public CProcessTransServer[] GetSubServers()
		{
			if (m_SubServProvider==null)
				return new CProcessTransServer[0];
			
			return m_SubServProvider.GetServers();
		}
		public bool PostProcessOrder(CProcessOrder order)
		{
			// Only asynchronous orders are queued; a synchronous one returns false.
			return (order.IsAsynchron && m_PostQueue.AddOrder(order));
		}
		public CProcessOrder.eState CancelProcessOrder(CProcessOrder order, CProcessOrder.ProcessCallbackDelegate pCallback)
		{
			// An order still in osSubmitted is marked canceled, and any other order is marked
			// proc-canceled. Asynchronous orders run their own Invoke, synchronous ones reach the
			// callback if given, and the result is always osCanceled.
			if (order.State==CProcessOrder.eState.osSubmitted)
			{
				order.SetCanceled();
			}
			else
			{
				order.SetProcCanceled();
			}
			if (order.IsAsynchron)
			{
				order.Invoke();						
			}
			else if (pCallback!=null)
			{
				pCallback(order);
			}
			return CProcessOrder.eState.osCanceled;
		}
		public CProcessTransServer GetSubServer(Guid svrGuid)
		{
			return GetSubServer(svrGuid, true);
		}

		public bool CreateProcessOrderQueue(int count, Type orderType, int size)
		{	
			// Refuses a type that already has a queue. Otherwise it builds count orders of
			// orderType through CDynamicConstructor, passing size on.
			if (m_ReleaseQueues.Contains(orderType))
				return false;

			CProcessOrder[] orders=(CProcessOrder[])CDynamicConstructor.CreateArray(count,orderType, size);			
			return AddProcessOrderQueue(orders);
		}
		public bool AddProcessOrderQueue(CProcessOrder[] orders)
		{
			if ((orders == null) || (orders.Length==0))
				return false;
			// All orders must share the runtime type of the first. On a mismatch it returns false,
			// and the orders before it were already Init'ed into a queue that is never registered.
			Type orderType=orders[0].GetType();
			if (m_ReleaseQueues.Contains(orderType))
				return false;

			CProcessOrderQueue releaseQueue=new CProcessOrderQueue();
			releaseQueue.Create(orders.Length);

			for (int i=0;i<orders.Length;i++ )
			{
				CProcessOrder order=orders[i];
				if (orderType != order.GetType())
					return false;
				order.Init();
				releaseQueue.AddOrder(order);
			}
			return m_ReleaseQueues.AddQueue(orderType, releaseQueue);			
		}
		#endregion

		public virtual CProcessMirror Mirror
		{
			get { return m_Mirror; }
		}
		public virtual CProcessStatusset ProcessStatusset
		{
			get { return m_Status; }
		}

		public virtual CProcessAlarmSequence GetAlarmSequence(bool clone)
		{			
			// Without clone the shared instance is returned. A clone is returned only if it opens,
			// otherwise null.
			if (!clone)
				return m_AlarmSequence;			
			
			if (m_AlarmSequence==null)
				return null;
			CProcessAlarmSequence alarmSequence=m_AlarmSequence.Clone();		
			if (!alarmSequence.Open())
			{
				alarmSequence=null;
				return null;
			}
			return alarmSequence;
		}
		public CProcessAlarmSequence GetAlarmSequence()
		{
			return GetAlarmSequence(false);
		}
		public virtual bool StopAcquisition(CProcessOrder order)
		{
			PauseASR=true;
			UpdateFaceplate();			
			return true;
		}
		public virtual bool StartAcquisition(CProcessOrder order)
		{
			PauseASR=false;
			UpdateFaceplate();			
			return true;
		}
		public virtual bool ConfirmProcessOrder(CProcessOrder order)
		{			
			return true;
		}		
		public virtual Guid StartSubServer(CSelectConditionSet conditions)
		{
			CProcessTransServer subServ=CreateSubServer(conditions);
			// The sub server thread starts before it is registered, and on failure Guid.Empty is
			// returned. The main provider is created on first use, and each sub server gets its
			// own provider built from its key and this server.
			if ((subServ==null) || !subServ.StartThread())
				return Guid.Empty;

			Guid key=Guid.NewGuid();
			if (m_SubServProvider==null)
				m_SubServProvider=CProcessSubServProvider.CreateMain(m_SubServProvider);

			subServ.m_SubServProvider=CProcessSubServProvider.Create(key, this);

			m_SubServProvider.AddServer(key, subServ);
			return key;
		}
		public virtual void StopSubServer(Guid svrGuid)
		{
			CProcessTransServer subServ=GetSubServer(svrGuid, false);
			if (subServ==null)
				return;

			// Clearing the provider first makes the sub server's ConfirmStop return Ok during
			// Stop.
			subServ.m_SubServProvider=null;
			subServ.Stop();
			m_SubServProvider.RemoveServer(svrGuid);
		}
		public virtual CProcessTransServer GetSubServer(Guid svrGuid, bool thisIfFailed)
		{
			// An unknown guid gives this server or null, depending on thisIfFailed.
			if ((m_SubServProvider==null)||!m_SubServProvider.Contains(svrGuid))
			{
				if (!thisIfFailed)
					return null;

				return this;
			}
			return m_SubServProvider[svrGuid];
		}

		
		public override bool WakeupASR()
		{			
			// Before InitASR has created the post queue the base behaviour is used; afterwards a
			// Terminate order is posted.
			if (m_PostQueue==null)
				return base.WakeupASR ();

			return m_PostQueue.AddOrder(CProcessTerminateOrder.Terminate); 
		}
		public override void WakeupCns()
		{
			m_CnsQueue.AddOrder(CProcessTriggerOrder.Terminate);
		}
		public override bool WaitBlockedASR()
		{
			if (m_PostQueue==null)
				return base.WaitBlockedASR ();
			
			// Waits on the post queue for ASRTime once it exists.
			return m_PostQueue.Wait(ASRTime);
		}

		#region IProcessTransProvider Members
		CProcessOrder IProcessTransProvider.GetReadOrder(Type type, object[] transArgs)
		{
			// Takes a pooled order of the type without blocking and sets it up for reading only;
			// returns null when none is free.
			CProcessOrder order=m_ReleaseQueues.TryWaitOrder(type);
			if (order!=null)
			{
				order.Read=true;
				order.Write=false;
				order.TransArguments=transArgs;
			}
			return order;
		}
		CProcessOrder IProcessTransProvider.GetWriteOrder(Type type, bool readBack, object[] transArgs)
		{
			CProcessOrder order=m_ReleaseQueues.TryWaitOrder(type);
			if (order!=null)
			{
				order.Write=true;
				// readBack decides whether Read is set alongside Write.
				order.Read=readBack;
				order.TransArguments=transArgs;
			}
			return order;
		}

		void IProcessTransProvider.ReleaseOrder(CProcessOrder order)
		{
			ReleaseProcessOrder(order);
		}

		bool IProcessTransProvider.ReadProcessOrder(CProcessOrder order)
		{
			// An order's own TransDelegate takes precedence over the server's abstract
			// ReadProcessOrder.
			CProcessOrder.DoTransDelegate transDelegate=order.TransDelegate;
			if (transDelegate==null)
				transDelegate=new CProcessOrder.DoTransDelegate(this.ReadProcessOrder);

			return DoProcessOrder(order, transDelegate);
		}		
		bool IProcessTransProvider.WriteProcessOrder(CProcessOrder order)
		{
			// As for reads, an order's own TransDelegate takes precedence over WriteProcessOrder.
			CProcessOrder.DoTransDelegate transDelegate=order.TransDelegate;
			if (transDelegate==null)
				transDelegate=new CProcessOrder.DoTransDelegate(this.WriteProcessOrder);

			return DoProcessOrder(order, transDelegate);
		}
		bool IProcessTransProvider.PostOrder(CProcessOrder order)
		{
			return PostProcessOrder(order);
		}
		bool IProcessTransProvider.IsNestedTransaction 
		{
			get
			{
				return IsASRTransaction;
			}
		}
		CProcessOrder IProcessTransProvider.GetPostedOrder()
		{
			return m_PostQueue.TryWaitOrder();
		}
		CProcessOrder.eState IProcessTransProvider.CancelOrder(CProcessOrder order)
		{
			return CancelProcessOrder(order, null);
		}
		bool IProcessTransProvider.CancelTransaction(string transId)
		{
			return CancelTransaction(transId);
		}
		#endregion	
		#region IProcessMirrorCreator Members

		CProcessMirror IProcessMirrorCreator.CreateMirror(IProcessTransProvider transProvider)
		{
			// Hands mirror creation to the subclass's CreateMirror.
			return CreateMirror();
		}

		#endregion
	}
}
