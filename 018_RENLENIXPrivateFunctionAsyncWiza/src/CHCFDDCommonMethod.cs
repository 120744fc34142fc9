/*
 * Provides step-driven sub-flows for asynchronous device methods: each static sub-flow takes a
 * step number and performs one action for that step. The abort sub-flow shows a dictionary message
 * at step 1 and aborts at step 2. The parameter sub-flow reads or writes one parameter, then reads
 * the CMD48 parameter only when bit 0x10 of that parameter's device status is set. CSubFlowData
 * holds what a stacked sub-flow needs for invocation.
 */
using System;
using System.Reflection;
using System.Windows.Forms;

namespace RENLENIX.PrivateFunction.AsyncWizard
{
	/// <summary>
	/// Summary description for CHCFDDCommonMethod.
	/// </summary>
	public class CHCFDDCommonMethod : IUserMethod
	{
		public CHCFDDCommonMethod()
		{
		}

		#region Helper Methods

		public string GetFunctionTitle(int aFunctionId, MethodEnvironment aMethodEnv)
		{
			// Every id, including 1, yields an empty string.
			switch (aFunctionId)
			{
				case 1 :
					return string.Empty;
				default :
					return string.Empty;
			}
		}

		public string GetMethodName(int aFunctionId)
		{
			switch (aFunctionId)
			{
				case 1 :
					return string.Empty;
				default :
					return string.Empty;
			}
		}

		#endregion

		#region Sub-Flows
		public static void SubFlow_Acknowledge_Abort(int aStep, MethodEnvironment aMethodEnv)
		{
			String strMessageText = string.Empty;
			switch (aStep)
			{
				case 1 :
					aMethodEnv.HCFDDBuiltin.get_dictionary_string("MessageText_AbortLastError", ref strMessageText, 60);
					aMethodEnv.HCFDDBuiltin.ACKNOWLEDGE_async(strMessageText);
					break;
				case 2 :
					aMethodEnv.HCFDDBuiltin.process_abort_async();
					break;
			}
		}
		#endregion

		#region Common utility functions

		public static void SubFlow_Auto_Send_Cmd48(int aStep, MethodEnvironment aMethodEnv, string aParName, bool bWrite)
		{
			switch (aStep)
			{
				case 1 :
					if (bWrite)
						aMethodEnv.MethodAction.AddWriteParameter(aParName);
					else
						aMethodEnv.MethodAction.AddReadParameter(aParName);
					break;
				case 2 :						
					// If the bit is clear, GoStep moves on without queuing a CMD48 read.
					if ((aMethodEnv.MethodDataModel.GetParameterStatus(aParName).DeviceStatus & 0x10) != 0)
						aMethodEnv.MethodAction.AddReadParameter(aMethodEnv.MethodDataModel.GetCmd48Name());
					else
						aMethodEnv.MethodNavigation.GoStep();
					break;
				case 3 :
					aMethodEnv.MethodAction.CompleteFlow();
					break;
			}
		}
		#endregion

	}

	public class DDBuiltinConstants
	{
		#region status response codes
		/// <summary>
		/// STATUS_SIZE is the element count; the other three are indices 0 to 2 within such an
		/// array.
		/// </summary>
		public const int STATUS_SIZE =						3;
		public const int STATUS_RESPONSE_CODE =				0;
		public const int STATUS_COMM_STATUS =					1;
		public const int STATUS_DEVICE_STATUS	= 2;
		#endregion
	}

	public class CSubFlowData
	{
		public IUserMethod UserMethObj = null;
		public MethodInfo MethInfo = null;
		public object[] Arguments = null;
		public int ReturnStep = 0;

		/// <summary>
		/// Empty when no method is set.
		/// </summary>
		public string Name { get { return (MethInfo != null) ? ((MemberInfo)MethInfo).Name : string.Empty;}}
	}
}
