using System;

namespace RENLENIX.PrivateFunction.AsyncWizard
{
	/// <summary>
	/// Defines methods that are implemented in the internal 
	/// method wizard controller.
	/// <description>
	/// This interface defines methods that are implemented in the internal 
	/// method wizard controller and are called by the GUI component(s)
	/// </description>
	/// </summary>
	[CLSCompliant(true)]
	public interface IMethodContextInt
	{
		/// <summary>
		/// Start a function with the specified indentifier.
		/// </summary>
		/// <param name="aFunctionId">
		/// The function that is to be started (e. g. Cal_AnalogOutputLoopTest) 
		/// </param>
		/// <param name="aUserMethClassType">
		/// The userdefined assembly type that is to be instantiated.
		/// </param>
		/// <param name="aWizard">
		/// Reference to the method environment 
		/// </param>
		/// <param name="aMethodGUI">
		/// Reference to the method environment 
		/// </param>
		/// <param name="aMethodDataModel">
		/// Reference to the method environment 
		/// </param>
		/// <returns>
		/// Returns TRUE if the DLL is accessed successfully, and false if the DLL is not found or accessed
		/// </returns>
		Boolean StartFunction(Int32 aFunctionId, Type aUserMethClassType, IMethodWizardInt aWizard, IMethodGUI aMethodGUI, IMethodDataModel aMethodDataModel);

		/// <summary>
		/// This method is to be called after a communication with a device has
		/// taken place.
		/// </summary>
		/// <param name="aCommParList">
		/// List of communication parameters that are to be read.
		/// </param>
		/// <param name="aCommWriteList">
		/// List of communication parameters that are to be written.
		/// </param>
		void CommunicationResponse(System.Collections.ArrayList aCommParList, System.Collections.ArrayList aCommWriteList);

		void TimerExpired();

		void ButtonClicked(enumMethodWizardButtons aButton);
	}
}
