
namespace RENLENIX.PrivateFunction.AsyncWizard
{
	/// <summary>
	/// Interface for access to data model content.
	/// </summary>
	public interface IMethodDataModel
	{
		object GetParameterValue(string aParName);

		bool SetParameterValue(string aParName, object aParValue);

		/**
		 * Query if a parameter exist.
		 * @param aParName ParName of the requested parameter.
		 * @retval true if exist, false on error.
		 */
		bool IsParameterExist(string aParName);
		
		/**
		 * Get a cmd 48 reply requested by a read command.
		 * @retval CMD48 ReadCommand data, empty array if no data.
		 */
		byte[] GetCmd48Data();
		
		/**
		 * Get the name belonging to a cmd 48 reply requested by a read command.
		 */
		string GetCmd48Name();  
		
		string GetParameterLabel(string aParName); 

		CMethodContext.HARTCommandStatus GetParameterStatus(string aParName);	
		
		// get the status string of command10+ response
		string GetHARTCommStatusString(byte aHARTCommStatus);	
		
		// get the status string of command9+ response
		string GetHARTDeviceStatusString(byte aHARTDeviceStatus);
		
		// get the status string of command#n+ response
		string GetHARTCmdResponseCodeText(byte aCommandNumber, byte aHARTResponseCode);
		
		// get the corresponded text of a bit-coded parameter value
		string GetBitCodedParameterValueString(string aParName, long aParValue);
		
		// get the corresponded text of a dictionary reference
		string GetDictionaryText(string aDictRef);
		
	};
	
}
