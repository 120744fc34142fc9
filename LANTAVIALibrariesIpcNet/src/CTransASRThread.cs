using System;
using System.Threading;

namespace LANTAVIA.Libraries.IpcNet
{
	/// <summary>
	/// A thread of a transaction server: it runs one of the server's loops, the acquisition
	/// (ASR) or the consumer loop, in the background.
	/// </summary>
	public class CTransASRThread
	{
		protected internal CTransASRThread()
		{
		}

		private Thread m_Thread=null;

		/// <summary>Starts the loop on a new background thread.</summary>
		internal bool Start(ThreadStart loop, string name)
		{
			if (IsAlive)
				return false;
			Thread thread=new Thread(loop);
			thread.IsBackground=true;
			thread.Name=name;
			thread.Start();
			m_Thread=thread;
			return true;
		}

		internal bool IsAlive
		{
			get { return (m_Thread!=null) && m_Thread.IsAlive; }
		}

		/// <summary>Whether the calling thread is this thread.</summary>
		internal bool IsCurrent
		{
			get { return (m_Thread!=null) && (m_Thread==Thread.CurrentThread); }
		}

		/// <summary>Waits at most milliseconds for the loop to end; true if it ended.</summary>
		internal bool Join(int milliseconds)
		{
			if ((m_Thread==null) || IsCurrent)
				return !IsAlive;
			return m_Thread.Join(milliseconds);
		}
	}
}
