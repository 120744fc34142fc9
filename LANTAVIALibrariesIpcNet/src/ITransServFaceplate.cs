using System;

namespace LANTAVIA.Libraries.IpcNet
{
	/// <summary>
	/// The faceplate of a transaction server: a view that shows the state of its acquisition.
	/// </summary>
	public interface ITransServFaceplate
	{
		/// <summary>Shows the acquisition's state and whether it is paused.</summary>
		void UpdateState(CTransServer.eState asrState, bool isPaused);
	}
}
