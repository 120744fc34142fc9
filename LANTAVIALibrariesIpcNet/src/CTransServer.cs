using System;
using System.Threading;

using LANTAVIA.Libraries.EventLog;

namespace LANTAVIA.Libraries.IpcNet
{
	/// <summary>What the consumer's wait for data ended with.</summary>
	public enum eWatchDog
	{
		/// <summary>data came from the acquisition</summary>
		Data,
		/// <summary>an event came instead of data (a wakeup)</summary>
		Events,
		/// <summary>no data came within the time</summary>
		Timeout,
		/// <summary>the wait ended without data: stop the consumer</summary>
		Terminated
	}

	/// <summary>Whether a server agrees to be stopped.</summary>
	public enum eConfirmStop
	{
		Ok,
		Failed
	}

	#region CTransServEventSink
	/// <summary>Raises the events of a transaction server.</summary>
	public class CTransServEventSink
	{
		public delegate void DataSourceChangedHandler(short state, DateTime timeStamp);

		/// <summary>The state of the server's data source changed.</summary>
		public event DataSourceChangedHandler DataSourceChanged;

		public void FireDataSourceChanged(short state, DateTime timeStamp)
		{
			DataSourceChangedHandler handler=DataSourceChanged;
			if (handler!=null)
				handler(state, timeStamp);
		}
	}
	#endregion

	/// <summary>
	/// A transaction server with two threads. The acquisition thread (ASR) fetches data every
	/// ASRTime milliseconds into an attached data buffer and signals it to the consumer thread,
	/// which waits for it, processes it and releases the buffer. StartThread initialises the
	/// acquisition (InitASR) and starts both threads, Stop ends them.
	/// </summary>
	public abstract class CTransServer
	{
		#region eState
		/// <summary>The state of the acquisition.</summary>
		public enum eState
		{
			pstStopped = 0,
			pstInitializing,
			pstInitialized,
			pstFailed,
			pstTerminating
		}
		#endregion

		protected CTransServer()
		{
			m_ASRWaitHandles=new WaitHandle[] { m_ASRWakeup, m_StopEvent };
		}

		#region private members
		// how long Stop waits for each thread beyond the acquisition's own timeout
		private const int cStopTimeout=10000;

		private readonly object m_StateLock=new object();
		private volatile eState m_ASRState=eState.pstStopped;
		private volatile bool m_IsTerminate=false;
		private volatile bool m_IsPauseASR=false;
		private bool m_IsASRFailed=false;

		private readonly ManualResetEvent m_StopEvent=new ManualResetEvent(false);
		private readonly AutoResetEvent m_ASRWakeup=new AutoResetEvent(false);
		private readonly WaitHandle[] m_ASRWaitHandles;

		private CTransASRThread m_ASRThread=null;
		private CTransASRThread m_CnsThread=null;

		/// <summary>
		/// One acquisition cycle: attaches a data buffer, reads into it and signals it to the
		/// consumer when it holds data to process. Returns whether a read is to follow at once.
		/// </summary>
		private bool AcquireASRData()
		{
			if (!IsASRDataAttached && !AttachASRData())
				return false;	// all buffers are at the consumer: skip this cycle

			long readCount=0;
			bool postRead=false;
			if (!ReadASRData(null, ref readCount, ref postRead))
			{
				if (!m_IsASRFailed)
					CTraceLog.TraceErrorCC(EventLog, "Error reading the acquisition data");
				m_IsASRFailed=true;
				return false;
			}
			m_IsASRFailed=false;

			if ((readCount>0) && ASRDataCanProcessed)
			{
				if (SignalASRData())
					DetachASRData();
			}
			return postRead;
		}

		private void ASRLoop()
		{
			try
			{
				while (!m_IsTerminate)
				{
					if (m_IsPauseASR || !IsSynced)
					{
						WaitHandle.WaitAny(m_ASRWaitHandles, ASRTime, false);
						continue;
					}

					bool postRead=AcquireASRData();
					if (!postRead && !m_IsTerminate)
						WaitBlockedASR();
				}
			}
			catch (Exception ex)
			{
				CTraceLog.TraceErrorExceptionCC(EventLog, ex);
			}
			finally
			{
				try
				{
					if (IsASRDataAttached)
					{
						CancelASRData();
						DetachASRData();
					}
				}
				catch (Exception ex)
				{
					CTraceLog.TraceErrorExceptionCC(EventLog, ex);
				}
			}
		}

		private void CnsLoop()
		{
			while (true)
			{
				eWatchDog watchDog;
				try
				{
					watchDog=WaitData(ASRTimeout);
				}
				catch (Exception ex)
				{
					CTraceLog.TraceErrorExceptionCC(EventLog, ex);
					return;
				}

				if (watchDog==eWatchDog.Data)
				{
					try
					{
						if (!ProcessData())
							CTraceLog.TraceWarningCC(EventLog, "The acquisition data could not be processed");
					}
					catch (Exception ex)
					{
						CTraceLog.TraceErrorExceptionCC(EventLog, ex);
					}
					try
					{
						ReleaseData();
					}
					catch (Exception ex)
					{
						CTraceLog.TraceErrorExceptionCC(EventLog, ex);
					}
					continue;
				}

				if ((watchDog==eWatchDog.Terminated) || m_IsTerminate)
					return;

				if ((watchDog==eWatchDog.Timeout) && !m_ASRThread.IsAlive)
				{
					CTraceLog.TraceErrorCC(EventLog, "The acquisition thread has ended, the consumer ends too");
					return;
				}
			}
		}
		#endregion

		#region protected members
		protected readonly CTransServEventSink m_EventSink=new CTransServEventSink();

		/// <summary>The log of the server; none by default.</summary>
		protected virtual IEventLog EventLog
		{
			get { return null; }
		}

		/// <summary>The state of the acquisition.</summary>
		protected eState ASRState
		{
			get { return m_ASRState; }
		}

		/// <summary>The acquisition rate in Hz.</summary>
		protected virtual double ASRRate
		{
			get { return 1.0; }
		}

		/// <summary>The acquisition cycle in milliseconds, from ASRRate.</summary>
		protected int ASRTime
		{
			get
			{
				double rate=ASRRate;
				if (!(rate>0))
					return 1000;
				return Math.Max(1, (int)Math.Round(1000.0/rate));
			}
		}

		/// <summary>How long the consumer waits for data before its watchdog looks at the acquisition.</summary>
		protected virtual int ASRTimeout
		{
			get { return ASRTime*10; }
		}

		/// <summary>While set, the acquisition reads nothing.</summary>
		protected bool PauseASR
		{
			get { return m_IsPauseASR; }
			set
			{
				m_IsPauseASR=value;
				if (!value)
					m_ASRWakeup.Set();
			}
		}

		/// <summary>Whether the data are synchronised with the source, so that the acquisition may read.</summary>
		protected virtual bool IsSynced
		{
			get { return true; }
		}

		protected virtual ITransServFaceplate Faceplate
		{
			get { return null; }
		}

		/// <summary>Shows the acquisition's state on the faceplate, if there is one.</summary>
		protected void UpdateFaceplate()
		{
			ITransServFaceplate faceplate=Faceplate;
			if (faceplate!=null)
				faceplate.UpdateState(m_ASRState, m_IsPauseASR);
		}

		/// <summary>Asked by Stop first: Failed keeps the server running.</summary>
		protected virtual eConfirmStop ConfirmStop()
		{
			return eConfirmStop.Ok;
		}

		/// <summary>Initialises the acquisition before the threads start; false: the server does not start.</summary>
		protected abstract bool InitASR();

		/// <summary>Ends the acquisition after the threads have ended.</summary>
		protected virtual bool StopASR()
		{
			return true;
		}

		// the acquisition's data buffer
		protected abstract bool IsASRDataAttached { get; }
		protected abstract bool AttachASRData();
		protected abstract bool DetachASRData();
		/// <summary>Hands the attached buffer to the consumer.</summary>
		protected abstract bool SignalASRData();
		/// <summary>Gives the attached buffer back unused.</summary>
		protected abstract bool CancelASRData();
		/// <summary>Whether the attached buffer holds data for the consumer.</summary>
		protected abstract bool ASRDataCanProcessed { get; }
		/// <summary>Reads into the attached buffer; readCount: reads done, postRead: read again at once.</summary>
		protected abstract bool ReadASRData(object data, ref long readCount, ref bool postRead);

		// the consumer
		protected abstract eWatchDog WaitData(int milliseconds);
		protected abstract bool ProcessData();
		protected abstract bool ReleaseData();
		#endregion

		#region public members
		/// <summary>Wakes the acquisition waiting in WaitBlockedASR.</summary>
		public virtual bool WakeupASR()
		{
			return m_ASRWakeup.Set();
		}

		/// <summary>Wakes the consumer waiting in WaitData.</summary>
		public abstract void WakeupCns();

		/// <summary>The acquisition's wait between two cycles; true if it was woken.</summary>
		public virtual bool WaitBlockedASR()
		{
			return WaitHandle.WaitAny(m_ASRWaitHandles, ASRTime, false)!=WaitHandle.WaitTimeout;
		}

		/// <summary>
		/// Initialises the acquisition and starts the acquisition and the consumer thread;
		/// false if it runs already or InitASR failed.
		/// </summary>
		public bool StartThread()
		{
			lock (m_StateLock)
			{
				if ((m_ASRState==eState.pstInitializing) || (m_ASRState==eState.pstInitialized) ||
					(m_ASRState==eState.pstTerminating))
					return false;
				m_ASRState=eState.pstInitializing;
			}

			bool isInit=false;
			try
			{
				isInit=InitASR();
			}
			catch (Exception ex)
			{
				CTraceLog.TraceErrorExceptionCC(EventLog, ex);
			}
			if (!isInit)
			{
				m_ASRState=eState.pstFailed;
				UpdateFaceplate();
				return false;
			}

			m_IsTerminate=false;
			m_IsASRFailed=false;
			m_StopEvent.Reset();
			m_ASRWakeup.Reset();
			m_ASRThread=new CTransASRThread();
			m_CnsThread=new CTransASRThread();
			m_ASRState=eState.pstInitialized;
			m_CnsThread.Start(new ThreadStart(CnsLoop), GetType().Name+" Cns");
			m_ASRThread.Start(new ThreadStart(ASRLoop), GetType().Name+" ASR");
			UpdateFaceplate();
			return true;
		}

		/// <summary>
		/// Stops the acquisition, then the consumer (after it has processed the data signalled
		/// before), then calls StopASR. False if ConfirmStop refused or a thread did not end in time.
		/// </summary>
		public bool Stop()
		{
			if (m_ASRState!=eState.pstInitialized)
				return m_ASRState!=eState.pstTerminating;
			if (ConfirmStop()==eConfirmStop.Failed)
				return false;
			lock (m_StateLock)
			{
				// ConfirmStop or another thread may have stopped this server already
				if (m_ASRState!=eState.pstInitialized)
					return m_ASRState!=eState.pstTerminating;
				m_ASRState=eState.pstTerminating;
			}
			UpdateFaceplate();

			m_IsTerminate=true;
			m_StopEvent.Set();
			WakeupASR();
			int timeout=Math.Max(ASRTimeout, ASRTime)+cStopTimeout;
			bool isStopped=m_ASRThread.Join(timeout);
			WakeupCns();
			isStopped=m_CnsThread.Join(timeout) && isStopped;
			if (!isStopped)
			{
				CTraceLog.TraceErrorCC(EventLog, "The server threads did not end in time");
				return false;
			}

			bool isASRStopped=false;
			try
			{
				isASRStopped=StopASR();
			}
			catch (Exception ex)
			{
				CTraceLog.TraceErrorExceptionCC(EventLog, ex);
			}
			m_ASRState=eState.pstStopped;
			UpdateFaceplate();
			return isASRStopped;
		}
		#endregion
	}
}
