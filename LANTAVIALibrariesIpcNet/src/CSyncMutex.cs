using System;
using System.Threading;

namespace LANTAVIA.Libraries.IpcNet
{
	/// <summary>
	/// A mutex between the threads of one process. SignalWait waits until the calling thread
	/// owns it (the owner may take it again), Release gives it up once.
	/// </summary>
	public class CSyncMutex
	{
		public CSyncMutex()
		{
		}

		private object m_Lock=null;

		/// <summary>Creates the mutex; true also if it is created already.</summary>
		public bool Create()
		{
			Interlocked.CompareExchange(ref m_Lock, new object(), null);
			return true;
		}

		/// <summary>Waits until the calling thread owns the mutex; false if it is not created.</summary>
		public bool SignalWait()
		{
			object syncLock=m_Lock;
			if (syncLock==null)
				return false;
			try
			{
				Monitor.Enter(syncLock);
			}
			catch (ThreadInterruptedException)
			{
				return false;
			}
			return true;
		}

		/// <summary>Gives the mutex up; false if the calling thread does not own it.</summary>
		public bool Release()
		{
			object syncLock=m_Lock;
			if ((syncLock==null) || !Monitor.IsEntered(syncLock))
				return false;
			Monitor.Exit(syncLock);
			return true;
		}
	}
}
