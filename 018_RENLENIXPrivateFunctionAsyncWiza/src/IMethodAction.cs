using System;

namespace RENLENIX.PrivateFunction.AsyncWizard
{
	/// <summary>
	/// Provides methods to perform various tasks of a method that
	/// require the environment (GUI) to perform additional tasks
	/// (e. g. aborting a userdefined method) and/or interaction
	/// between the step processing function and the environment.
	/// </summary>
	[CLSCompliant(true)]
	public interface IMethodAction
	{
		Int32 CurrentFunctionId { get; }
		Int32 NumberOfRetries { get; set; }
		Boolean IsAborting { get; }

		/// <summary>
		/// Calling this function starts the abort sequence.
		/// </summary>
		/// <description>
		/// When a user method returns e. g. an error status then abort
		/// is initiated and all abort methods are called one after 
		/// another. The optional abort methods are called directly 
		/// afterwards. If the user method was created with a communication
		/// parameter list outstanding commands, e. g. for reading and/or
		/// writing device variables, are aborted. The abort sequence  
		/// is terminated after calling the required abort methods.
		/// Afterwards the user method that has called this function is
		/// not processed any longer.
		/// </description>
		Boolean Abort();

		/// <summary>
		/// Adds a abort method to the stack of abort methods.
		/// </summary>
		/// <description>
		/// This function adds an abort method to the stack
		/// of abort methods. In case of an abort these methods
		/// are called one after another in reversed order. The
		/// method that has been added at first will be called
		/// at last.
		/// </description>
		/// <returns>
		/// <para>
		/// If adding the abort method has been successfull TRUE
		/// is returned otherwise FALSE.
		/// </para>
		/// </returns>
		/// <param name="aMethodName"/>
		Boolean AddAbortMethod(String aMethodName);

		Boolean RemoveAbortMethod(String aMethodName);
		/// <summary>
		/// Adds a parameter for reading to the list of parameters
		/// that are to be read from the device.
		/// </summary>
		/// <returns>
		/// <para>
		/// If adding the parameter name has been successfull TRUE
		/// is returned otherwise FALSE.
		/// </para>
		/// </returns>
		/// <param name="aParName"/>
		Boolean AddReadParameter(String aParName);

		/// <summary>
		/// Adds a parameter for writing to the
		/// list of parameters.
		/// </summary>
		/// <returns>
		/// If adding the parameter name has been successfull TRUE
		/// is returned otherwise FALSE.
		/// </returns>
		/// <param name="aParName"/>
		Boolean AddWriteParameter(String aParName);

		/// <summary>
		/// Sets the time in seconds after which the 
		/// timer event is fired.
		/// </summary>
		/// <description>
		/// After the time has elapsed a timer event
		/// is raised.
		/// </description>
		/// <param name="aSeconds"/>
		Boolean SetTimer(UInt32 aSeconds);

		/// <summary>
		/// Causes the method to call the interaction function
		/// that lets the user interact with the method.
		/// </summary>
		/// <description>
		/// This function instructs the interaction function
		/// of the method to handle user input. The interaction
		/// function is called in the awake step of the next
		/// cycle.
		/// </description>
		/// <returns>
		/// If the interaction function has been called TRUE is
		/// returned otherwise FALSE.
		/// </returns>
		Boolean InteractUser();

		/// <summary>
		/// Calling this function causes the method
		/// to complete execution.
		/// </summary>
		/// <description>
		/// Use this function to complete a method. If this function
		/// is called the method will never return the state Done or
		/// Abort anymore and further calls of step processing functions
		/// of the user method becomes impossible.
		/// This means that all visited steps are processed up to a
		/// return of the processing function in each successive cycle.
		/// </description>
		Boolean CompleteFlow();
	}
}
