using System;

namespace LANTAVIA.Libraries.IpcNet
{
	/// <summary>
	/// A client of a transaction server, handed back with each order the server has done.
	/// </summary>
	public class CTransClient
	{
		/// <summary>
		/// Hands a done order to its client, on the thread that the client dispatches to;
		/// false if the client could not take it.
		/// </summary>
		public delegate bool DispatchDelegate(CTransClient client, object order);
	}
}
