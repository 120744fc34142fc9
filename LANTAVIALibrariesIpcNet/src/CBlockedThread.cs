using System;
using System.Threading;

using LANTAVIA.Libraries.EventLog;

namespace LANTAVIA.Libraries.IpcNet
{
	/// <summary>
	/// A worker thread that does its work, then blocks until it is woken to work again.
	/// StartWaitThread starts the thread, or wakes it when it is running already.
	/// DoWork returns true to work again after WaitBlocked; WaitBlocked returns false to end
	/// the thread. By default WaitBlocked blocks until Wakeup is called.
	/// </summary>
	public abstract class CBlockedThread
	{
		protected CBlockedThread()
		{
		}

		#region private members
		private readonly object m_Sync=new object();
		private readonly AutoResetEvent m_WakeupEvent=new AutoResetEvent(false);
		private bool m_IsRunning=false;
		private bool m_IsWakeupPending=false;

		private bool TryDoWork()
		{
			try
			{
				return DoWork();
			}
			catch (Exception ex)
			{
				CTraceLog.TraceErrorException(ex);
				return false;
			}
		}

		private void Run()
		{
			while (true)
			{
				bool isWorkAgain=TryDoWork();
				while (isWorkAgain && WaitBlocked())
				{
					lock (m_Sync)
					{
						m_IsWakeupPending=false;
					}
					isWorkAgain=TryDoWork();
				}

				// a wakeup that came while the work ended starts it once more
				lock (m_Sync)
				{
					if (!m_IsWakeupPending)
					{
						m_IsRunning=false;
						return;
					}
					m_IsWakeupPending=false;
					m_WakeupEvent.Reset();
				}
			}
		}
		#endregion

		#region protected members
		/// <summary>The work of the thread; true to block in WaitBlocked and work again.</summary>
		protected abstract bool DoWork();

		/// <summary>Blocks until Wakeup; false ends the thread.</summary>
		protected virtual bool WaitBlocked()
		{
			m_WakeupEvent.WaitOne();
			return true;
		}

		/// <summary>Releases the thread blocked in WaitBlocked.</summary>
		protected virtual void Wakeup()
		{
			m_WakeupEvent.Set();
		}

		/// <summary>
		/// Starts the thread to do the work; if it runs already, wakes it. False if no thread
		/// could be started.
		/// </summary>
		protected bool StartWaitThread()
		{
			lock (m_Sync)
			{
				if (m_IsRunning)
				{
					m_IsWakeupPending=true;
					Wakeup();
					return true;
				}

				Thread thread=new Thread(new ThreadStart(Run));
				thread.IsBackground=true;
				thread.Name=GetType().Name;
				try
				{
					thread.Start();
				}
				catch (Exception ex)
				{
					CTraceLog.TraceErrorException(ex);
					return false;
				}
				m_IsRunning=true;
			}
			return true;
		}
		#endregion
	}
}
