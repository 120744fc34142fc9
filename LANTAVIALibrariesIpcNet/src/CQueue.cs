using System;
using System.Collections.Generic;
using System.Threading;

namespace LANTAVIA.Libraries.IpcNet
{
	/// <summary>
	/// A bounded first-in first-out queue shared by threads: one thread adds objects,
	/// another waits for them. Create fixes the number of objects it can hold.
	/// </summary>
	public class CQueue
	{
		#region eState
		public enum eState
		{
			/// <summary>the object was added</summary>
			Ok = 0,
			/// <summary>an object is there (and was taken by WaitObject)</summary>
			riseup,
			/// <summary>no object came within the time</summary>
			timeout,
			/// <summary>the waiting thread was interrupted</summary>
			terminated,
			/// <summary>the queue is full, the object was not added</summary>
			overflow,
			/// <summary>the queue is not created or the object is null</summary>
			invalid
		}
		#endregion

		public CQueue()
		{
		}

		#region private members
		private readonly object m_Lock=new object();
		private Queue<object> m_Items=null;
		private int m_Size=0;

		/// <summary>
		/// Waits (holding m_Lock) until an object is there, the time is over or the thread
		/// is interrupted.
		/// </summary>
		private eState WaitLocked(int milliseconds)
		{
			if (m_Items==null)
				return eState.invalid;

			int start=Environment.TickCount;
			try
			{
				while (m_Items.Count==0)
				{
					int rest=Timeout.Infinite;
					if (milliseconds!=Timeout.Infinite)
					{
						rest=milliseconds-unchecked(Environment.TickCount-start);
						if (rest<=0)
							return eState.timeout;
					}
					Monitor.Wait(m_Lock, rest);
				}
			}
			catch (ThreadInterruptedException)
			{
				return eState.terminated;
			}
			return eState.riseup;
		}
		#endregion

		#region public members
		/// <summary>Creates the queue for at most size objects; a created queue is emptied.</summary>
		public bool Create(int size)
		{
			if (size<=0)
				return false;
			lock (m_Lock)
			{
				m_Size=size;
				m_Items=new Queue<object>(size);
			}
			return true;
		}

		/// <summary>The number of objects the queue can hold.</summary>
		public int Size
		{
			get { return m_Size; }
		}

		/// <summary>Adds an object at the end and wakes the waiting threads.</summary>
		public eState Add(object obj)
		{
			if (obj==null)
				return eState.invalid;
			lock (m_Lock)
			{
				if (m_Items==null)
					return eState.invalid;
				if (m_Items.Count>=m_Size)
					return eState.overflow;
				m_Items.Enqueue(obj);
				Monitor.PulseAll(m_Lock);
			}
			return eState.Ok;
		}

		/// <summary>Whether a state returned by Add or a wait tells of a failure.</summary>
		public static bool IsFailed(eState state)
		{
			return (state==eState.overflow) || (state==eState.invalid) || (state==eState.terminated);
		}

		/// <summary>
		/// Waits until an object is there without taking it: riseup, timeout or terminated.
		/// </summary>
		public eState Wait(int milliseconds)
		{
			lock (m_Lock)
			{
				return WaitLocked(milliseconds);
			}
		}

		/// <summary>
		/// Waits until an object is there and takes it from the front; null if none came
		/// (state tells why).
		/// </summary>
		public object WaitObject(int milliseconds, ref eState state)
		{
			lock (m_Lock)
			{
				state=WaitLocked(milliseconds);
				if (state!=eState.riseup)
					return null;
				return m_Items.Dequeue();
			}
		}

		/// <summary>Takes the front object if there is one, without waiting.</summary>
		public object TryWaitObject()
		{
			eState state=eState.Ok;
			return WaitObject(0, ref state);
		}
		#endregion
	}
}
