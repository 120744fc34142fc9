using System;
using System.ComponentModel;
using System.Windows.Forms;

using LANTAVIA.Libraries.EventLog;

namespace LANTAVIA.Libraries.IpcNet
{
	/// <summary>
	/// Runs calls of a transaction server's threads on the thread of its owner (a control):
	/// SyncInvoke waits until the owner's thread has run the delegate and returns its result.
	/// </summary>
	public class CTransServSynchronizeThread
	{
		public CTransServSynchronizeThread(ISynchronizeInvoke owner)
		{
			m_Owner=owner;
		}

		private readonly ISynchronizeInvoke m_Owner;
		private bool m_LastInvoked=false;

		/// <summary>
		/// Runs method with args on the owner's thread and returns its result; returns
		/// defaultValue if the owner is gone (closed, disposed) or the call failed.
		/// </summary>
		public object SyncInvoke(Delegate method, object[] args, object defaultValue)
		{
			m_LastInvoked=false;
			if ((m_Owner==null) || (method==null))
				return defaultValue;

			Control control=m_Owner as Control;
			if ((control!=null) && (control.IsDisposed || control.Disposing))
				return defaultValue;

			try
			{
				object result;
				if (m_Owner.InvokeRequired)
					result=m_Owner.Invoke(method, args);
				else
					result=method.DynamicInvoke(args);
				m_LastInvoked=true;
				return result;
			}
			catch (Exception ex)
			{
				CTraceLog.TraceErrorException(ex);
			}
			return defaultValue;
		}

		/// <summary>Whether the last SyncInvoke ran its delegate.</summary>
		public bool LastInvoked
		{
			get { return m_LastInvoked; }
		}
	}
}
