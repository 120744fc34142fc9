using System;

namespace RENLENIX.PrivateFunction.AsyncWizard
{
	/// <summary>
	/// Interface for defining the navigation spec. within a method.
	/// </summary>
	public interface IMethodNavigation
	{
		
		/// <summary>
		/// Go to a specific step. Generall the string in step will be displayed
		/// on GUI. For some predefined strings, GUI shall react according to
		/// the text and show GUI elements specifically.		
		/// </summary>
		/// <param name="aStep">Number of step.</param>
		bool GoStep(int aStep);		

		/// <summary>
		/// Go to the next specific step. The number of previously set
		/// step will be increased by 1.		
		/// </summary>
		bool GoStep();		
		
		/// <summary>
		/// Call a sub flow to handle the communication sequence. An arraylist 
		/// for given arguments shall be defined and initial size shall be set to 1
		/// even if the aArguments is empty. The variable inside aArguments can be
		/// accessed inside sub flow via the aArguments[aParIndex].
		/// The first item will be stored in [1].
		/// aSubFlowName shall be the same name as the flow was defined in DTP-Lib.
		/// </summary>
		/// <param name="aSubFlowName">Defined sub flow in DTP-Lib.</param>
		/// <param name="aArguments">Array containing a list of arguments.</param>
		/// <param name="aReturnStep">The next step which flow is changed is back to this method.</param>
		bool GoSubFlow(string aSubFlowName, object[] aArguments, int aReturnStep);
		
		/// <summary>
		/// Call a sub flow to handle the communication sequence. An arraylist 
		/// for given arguments shall be defined and initial size shall be set to 1
		/// even if the aArguments is empty. The variable inside aArguments can be
		/// accessed inside sub flow via the aArguments[aParIndex].
		/// The first item will be stored in [1].
		/// aSubFlowName shall be the same name as the flow was defined in DTP-Lib.
		/// </summary>
		/// <param name="aSubFlowName">Defined sub flow in DTP-Lib.</param>
		/// <param name="aArguments">Array containing a list of arguments.</param>
		bool GoSubFlow(string aSubFlowName, object[] aArguments);	
	
		/*******************************************************************************/
		// Functions to change execution precedence when one executing step must change
		// to another after it is done. It doesn't make sense for GoStep and GoSubflow
		// because EHFG means always apply the second last step+command and GUI shall 
		// show the step+command also on last step. 

		bool SetNextStep(int aStep);	
		
		bool SetNextSubFlow(string aSubFlowName, object[] aArguments, int aReturnStep);
		
		bool SetNextSubFlow(string aSubFlowName, object[] aArguments);
		/*******************************************************************************/
	};
	
}
