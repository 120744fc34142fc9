using System;
using System.Threading;

namespace LANTAVIA.Libraries.IpcNet
{
	/// <summary>
	/// An event between threads that stays set until Reset: Wait returns as soon as it is set.
	/// </summary>
	public class CSyncEvent
	{
		public CSyncEvent()
		{
		}

		private ManualResetEvent m_Event=null;

		/// <summary>Creates the event, not set; true also if it is created already.</summary>
		public bool Create()
		{
			if (m_Event==null)
				m_Event=new ManualResetEvent(false);
			return true;
		}

		public bool Set()
		{
			return (m_Event!=null) && m_Event.Set();
		}

		public bool Reset()
		{
			return (m_Event!=null) && m_Event.Reset();
		}

		/// <summary>Waits at most milliseconds (Timeout.Infinite: no limit); true if the event is set.</summary>
		public bool Wait(int milliseconds)
		{
			return (m_Event!=null) && m_Event.WaitOne(milliseconds, false);
		}
	}
}
