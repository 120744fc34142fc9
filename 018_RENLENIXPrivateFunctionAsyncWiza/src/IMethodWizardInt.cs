using System;
using System.Collections;

namespace RENLENIX.PrivateFunction.AsyncWizard
{
	/// <summary>
	/// Interface for implementation in DTM to control GUI part, start communication
	/// and operate the timer. Actually, the control of GUI part is done by UIInterface.dll,
	/// which implemented this interface. DTM itself doesn't need extra GUI components for
	/// this control.
	/// </summary>
	public interface IMethodWizardInt
	{
		/// <summary>
		/// Create GUI components for communication control. A list of ParName must be given.
		/// Now only BRP is supported to be shown. Automatically BRP layouts are feeded.
		/// </summary> 
		bool CommunicationRequest(ArrayList aCommParList, ArrayList aCommWriteList);
		
		/// <summary>
		/// Cancel a running synchronous communication. Currently in case of async called. 
		/// </summary>
		bool CancelCommunication();

		/// <summary>
		/// Start a timer with given seconds.
		/// </summary>
		bool StartTimer(UInt32 aSeconds);
		
		/// <summary>
		/// Stop current timer.
		/// </summary>
		bool StopTimer();

		/// <summary>
		/// Enable/Disable button on UI. This method is for prevention against double click.
		/// </summary>
		bool EnableButton(enumMethodWizardButtons aButton, bool bEnable);
		
		/// <summary>
		/// Clean up and close UI window and release executer from DPDataModel
		/// </summary>
		void CloseFunction();
	}
	
	public enum enumMethodWizardButtons
	{
		mwbtStart, 
		mwbtNext, 
		mwbtCancel, 
		mwbtRetry, 
		mwbtFinish
	};
}
