using System;
using System.Collections;
using System.Reflection;

namespace RENLENIX.PrivateFunction.AsyncWizard
{	/// <summary>
	/// <p>Summary description for CHCFDDMethodData.</p>
	/// </summary>
	public class CHCFDDMethodData
	{		
		IUserMethod m_UserMethObj = null;
		MethodInfo m_MethInfo = null;
		int m_nNumberOfRetries = 0;

		ArrayList m_collFlowStack = null;

		ArrayList m_arrResponseCodeAbortMask = null;
		ArrayList m_arrResponseCodeRetryMask = null;

		ArrayList m_arrCmd48ResponseCodeAbortMask = null;
		ArrayList m_arrCmd48ResponseCodeRetryMask = null;

		#region statics for the masks
		public static byte C_ALL_BITS_SET =							255;
		public static byte C_NO_BITS_SET =							0;

		public byte CommStatusAbortMask = 0;
		public byte CommStatusRetryMask = 0;

		public byte CommErrorAbortMask = 0;
		public byte CommErrorRetryMask = 0;
		public static byte C_COMM_ERROR =							255;
		public static byte C_IGNORE_COMM_ERROR =						0;

		public byte DeviceStatusAbortMask = 0;
		public byte DeviceStatusRetryMask = 0;
		public static byte C_RESPCODE_ACCESS_RESTRICTED =				0x10;
		public static byte C_RESPCODE_CMD_NOT_IMPLEMENTED =				0x40;
		public static byte C_DEVSTATUS_DEVICE_MALFUNCTION =				0x80;

		public byte NoDeviceAbortMask = 0;
		public byte NoDeviceRetryMask = 0;
		public static byte C_NO_DEVICE =								255;
		public static byte C_IGNORE_NO_DEVICE =							0;

		public byte Cmd48CommStatusAbortMask = 0;
		public byte Cmd48CommStatusRetryMask = 0;

		private byte[] m_Cmd48DataAbortMask = null;
		private byte[] m_Cmd48DataRetryMask = null;

		public byte Cmd48CommErrorAbortMask = 0;
		public byte Cmd48CommErrorRetryMask = 0;

		public byte Cmd48DeviceStatusAbortMask = 0;
		public byte Cmd48DeviceStatusRetryMask = 0;

		public byte Cmd48NoDeviceAbortMask = 0;
		public byte Cmd48NoDeviceRetryMask = 0;
		#endregion

		#region Construction
		public CHCFDDMethodData(IUserMethod aUserMethObj, MethodInfo aMethInfo)
		{
			m_UserMethObj = aUserMethObj;
			m_MethInfo = aMethInfo;
			m_nNumberOfRetries = 0;

			m_collFlowStack = new ArrayList();

			// DDB specification - 14.5.7 Function execution, p. 88-89
			m_arrResponseCodeAbortMask = new ArrayList();
			m_arrResponseCodeAbortMask.Add(C_RESPCODE_ACCESS_RESTRICTED);
			m_arrResponseCodeAbortMask.Add(C_RESPCODE_CMD_NOT_IMPLEMENTED);
			m_arrResponseCodeRetryMask = new ArrayList();
			CommStatusAbortMask = C_NO_BITS_SET;
			CommStatusRetryMask = C_ALL_BITS_SET;
			CommErrorAbortMask = C_ALL_BITS_SET;
			CommErrorRetryMask = C_NO_BITS_SET;
			DeviceStatusAbortMask = C_DEVSTATUS_DEVICE_MALFUNCTION;
			DeviceStatusRetryMask = C_NO_BITS_SET;
			NoDeviceAbortMask = C_ALL_BITS_SET;
			NoDeviceRetryMask = C_NO_BITS_SET;

			// DDB specification - 14.3.4.9 CMD48 acknowledgement
			m_arrCmd48ResponseCodeAbortMask = new ArrayList();
			m_arrCmd48ResponseCodeAbortMask.Add(C_RESPCODE_ACCESS_RESTRICTED);
			m_arrCmd48ResponseCodeAbortMask.Add(C_RESPCODE_CMD_NOT_IMPLEMENTED);
			m_arrCmd48ResponseCodeRetryMask = new ArrayList();
			Cmd48CommStatusAbortMask = C_NO_BITS_SET;
			Cmd48CommStatusRetryMask = C_ALL_BITS_SET;
			// We use the fact that CMD48 data is not more than 25 bytes (DDB specification - 14.3.4.9)			
			FillCmd48DataMask(ref m_Cmd48DataAbortMask, false);
			FillCmd48DataMask(ref m_Cmd48DataRetryMask, false);
			Cmd48CommErrorAbortMask = C_ALL_BITS_SET;
			Cmd48CommErrorRetryMask = C_NO_BITS_SET;
			Cmd48DeviceStatusAbortMask = C_DEVSTATUS_DEVICE_MALFUNCTION;
			Cmd48DeviceStatusRetryMask = C_NO_BITS_SET;
			Cmd48NoDeviceAbortMask = C_ALL_BITS_SET;
			Cmd48NoDeviceRetryMask = C_NO_BITS_SET;
		}
		#endregion

		#region Properties
		public string Name { get { return (m_MethInfo != null) ? ((MemberInfo)m_MethInfo).Name : string.Empty;}}
		public MethodInfo MethInfo {get { return m_MethInfo; }}
		public IUserMethod UserMethObj {get { return m_UserMethObj; }}
		public int NumberOfRetries {get { return m_nNumberOfRetries; }set { m_nNumberOfRetries = value; }}

		public bool IsSubFlowActive { get { return m_collFlowStack.Count > 0; } }

        public string ActiveSubFlowName { get { return (ActiveSubFlow != null) ? ((MemberInfo)ActiveSubFlow.MethInfo).Name : string.Empty; } }
        public CSubFlowData ActiveSubFlow { get { return (m_collFlowStack.Count > 0) ? (CSubFlowData)m_collFlowStack[m_collFlowStack.Count-1] :  null; } }
		#endregion

		#region Implementation
		/// <summary>
		/// <p>Returns flag indicating if the given object is on the sub-flow stack.</p>
		/// </summary>
		/// <param name="aSubFlowName"></param>
		public bool IsSubFlowStacked(string aSubFlowName)
		{
			foreach (CSubFlowData aSubFlow in m_collFlowStack)
				if (aSubFlow.Name == aSubFlowName)
					return true;
			return false;
		}

		/// <summary>
		/// <p>Pushes the sub-flow on the sub-flow stack.</p>
		/// </summary>
		/// <param name="aSubFlow"></param>
		public bool PushSubFlow(CSubFlowData aSubFlow)
		{
			m_collFlowStack.Add(aSubFlow);
			return true;
		}

		/// <summary>
		/// <p>Pops the last called sub-flow from the sub-flow stack.</p>
		/// </summary>
		public bool PopSubFlow()
		{
			if (m_collFlowStack.Count < 1) return false;

			m_collFlowStack.RemoveAt(m_collFlowStack.Count-1);
			return true;
		}
		

		#region Response code aborts
		/// <summary>
		/// <p>Adds response code to the response code abort mask.</p>
		/// </summary>
		public void AddResponseCodeAbortValue(byte aResponseCode)
		{
            AddResponseCodeValue(aResponseCode, ref m_arrResponseCodeAbortMask);
		}

		/// <summary>
		/// <p>Removes response code from the response code abort mask.</p>
		/// <p>Note: Some response codes are always terminating - DDB specification - 14.5.7 Function execution, p. 88-89</p>
		/// </summary>
		public void RemoveResponseCodeAbortValue(byte aResponseCode)
		{
            RemoveResponseCodeValue(aResponseCode, ref m_arrResponseCodeAbortMask);
        }

		/// <summary>
		/// <p>Sets all response codes in the response code abort mask.</p>
		/// <p>Note: Some response codes are always terminating - DDB specification - 14.5.7 Function execution, p. 88-89</p>
		/// </summary>
		public void SetAllResponseCodeAbortValues()
		{
            SetAllResponseCodeValues(ref m_arrResponseCodeAbortMask);
		}

		/// <summary>
		/// <p>Clears all response codes in the response code abort mask.</p>
		/// <p>Note: Some response codes are always terminating - DDB specification - 14.5.7 Function execution, p. 88-89</p>
		/// </summary>
		public void ClearResponseCodeAbortValues()
		{
            ClearResponseCodeValues(ref m_arrResponseCodeAbortMask);
		}
		
		/// <summary>
		/// <p>Checks for response code match to abort masks.</p>
		/// </summary>
		public bool IsMatchToAbortMasks(CMethodContext.HARTCommandStatus aCmdStatus)
		{
			if ((CommStatusAbortMask & aCmdStatus.CommStatus) != 0)
				return true;
			if ((CommErrorAbortMask & aCmdStatus.CommStatus) != 0)
				return true;
			if ((DeviceStatusAbortMask & aCmdStatus.DeviceStatus) != 0)
				return true;
			if ((NoDeviceAbortMask & aCmdStatus.CommStatus) != 0)
				return true;
			if (m_arrResponseCodeAbortMask.Contains(aCmdStatus.ResponseCode))
				return true;
			return false;
		}
		#endregion

		#region Response code retries
		/// <summary>
		/// <p>Adds response code to the response code retry mask.</p>
		/// </summary>
		public void AddResponseCodeRetryValue(byte aResponseCode)
		{
            AddResponseCodeValue(aResponseCode, ref m_arrResponseCodeRetryMask);
		}

		/// <summary>
		/// <p>Removes response code from the response code retry mask.</p>
		/// <p>Note: Some response codes are always terminating - DDB specification - 14.5.7 Function execution, p. 88-89</p>
		/// </summary>
		public void RemoveResponseCodeRetryValue(byte aResponseCode)
		{
            RemoveResponseCodeValue(aResponseCode, ref m_arrResponseCodeRetryMask);
		}

		/// <summary>
		/// <p>Sets all response codes in the response code retry mask.</p>
		/// <p>Note: Some response codes are always terminating - DDB specification - 14.5.7 Function execution, p. 88-89</p>
		/// </summary>
		public void SetAllResponseCodeRetryValues()
		{
            SetAllResponseCodeValues(ref m_arrResponseCodeRetryMask);
        }

		/// <summary>
		/// <p>Clears all response codes in the response code retry mask.</p>
		/// <p>Note: Some response codes are always terminating - DDB specification - 14.5.7 Function execution, p. 88-89</p>
		/// </summary>
		public void ClearResponseCodeRetryValues()
		{
            ClearResponseCodeValues(ref m_arrResponseCodeRetryMask);
        }

		/// <summary>
		/// <p>Checks for response code match to retry masks.</p>
		/// </summary>
		public bool IsMatchToRetryMasks(CMethodContext.HARTCommandStatus aCmdStatus)
		{
			if ((CommStatusRetryMask & aCmdStatus.CommStatus) != 0)
				return true;
			if ((CommErrorRetryMask & aCmdStatus.CommStatus) != 0)
				return true;
			if ((DeviceStatusRetryMask & aCmdStatus.DeviceStatus) != 0)
				return true;
			if ((NoDeviceRetryMask & aCmdStatus.CommStatus) != 0)
				return true;
			if (m_arrResponseCodeRetryMask.Contains(aCmdStatus.ResponseCode))
				return true;
			return false;
		}
		#endregion

		#region CMD48 aborts
		/// <summary>
		/// <p>Adds response code to the response code abort mask.</p>
		/// </summary>
		public void Cmd48AddResponseCodeAbortValue(byte aResponseCode)
		{
            AddResponseCodeValue(aResponseCode, ref m_arrCmd48ResponseCodeAbortMask);
        }

		/// <summary>
		/// <p>Removes response code from the response code abort mask.</p>
		/// <p>Note: Some response codes are always terminating - DDB specification - 14.3.4.9 CMD48 acknowledgement</p>
		/// </summary>
		public void Cmd48RemoveResponseCodeAbortValue(byte aResponseCode)
		{
            RemoveResponseCodeValue(aResponseCode, ref m_arrCmd48ResponseCodeAbortMask);
        }

		/// <summary>
		/// <p>Sets all response codes in the response code abort mask.</p>
		/// <p>Note: Some response codes are always terminating - DDB specification - 14.3.4.9 CMD48 acknowledgement</p>
		/// </summary>
		public void Cmd48SetAllResponseCodeAbortValues()
		{
            SetAllResponseCodeValues(ref m_arrCmd48ResponseCodeAbortMask);
        }

		/// <summary>
		/// <p>Clears all response codes in the response code abort mask.</p>
		/// <p>Note: Some response codes are always terminating - DDB specification - 14.3.4.9 CMD48 acknowledgement</p>
		/// </summary>
		public void Cmd48ClearResponseCodeAbortValues()
		{
            ClearResponseCodeValues(ref m_arrCmd48ResponseCodeAbortMask);
        }

		/// <summary>
		/// <p>Adds data to the CMD48 data abort mask.</p>
		/// </summary>
		public void Cmd48AddDataAbortValues(byte[] aData)
		{
			AdjustCmd48DataMask(ref m_Cmd48DataAbortMask, aData, true);
		}

		/// <summary>
		/// <p>Removes data from the CMD48 data abort mask.</p>
		/// </summary>
		public void Cmd48RemoveDataAbortValues(byte[] aData)
		{
			AdjustCmd48DataMask(ref m_Cmd48DataAbortMask, aData, false);
		}

		/// <summary>
		/// <p>Checks for CMD48 status and data match to abort masks.</p>
		/// </summary>
		public bool IsMatchToCmd48AbortMasks(CMethodContext.HARTCommandStatus aCmdStatus, byte[] aData)
		{
			if ((Cmd48CommStatusAbortMask & aCmdStatus.CommStatus) != 0)
				return true;
			if (IsMatchCmd48DataMask(m_Cmd48DataAbortMask, aData))
				return true;
			if ((Cmd48CommErrorAbortMask & aCmdStatus.CommStatus) != 0)
				return true;
			if ((Cmd48DeviceStatusAbortMask & aCmdStatus.DeviceStatus) != 0)
				return true;
			if ((Cmd48NoDeviceAbortMask & aCmdStatus.CommStatus) != 0)
				return true;
			if (m_arrCmd48ResponseCodeAbortMask.Contains(aCmdStatus.ResponseCode))
				return true;
			return false;
		}
		#endregion

		#region CMD48 retries
		/// <summary>
		/// <p>Adds response code to the response code retry mask.</p>
		/// </summary>
		public void Cmd48AddResponseCodeRetryValue(byte aResponseCode)
		{
            AddResponseCodeValue(aResponseCode, ref m_arrCmd48ResponseCodeRetryMask);
        }

		/// <summary>
		/// <p>Removes response code from the response code retry mask.</p>
		/// <p>Note: Some response codes are always terminating - DDB specification - 14.3.4.9 CMD48 acknowledgement</p>
		/// </summary>
		public void Cmd48RemoveResponseCodeRetryValue(byte aResponseCode)
		{
            RemoveResponseCodeValue(aResponseCode, ref m_arrCmd48ResponseCodeRetryMask);
        }

		/// <summary>
		/// <p>Sets all response codes in the response code retry mask.</p>
		/// <p>Note: Some response codes are always terminating - DDB specification - 14.3.4.9 CMD48 acknowledgement</p>
		/// </summary>
		public void Cmd48SetAllResponseCodeRetryValues()
		{
            SetAllResponseCodeValues(ref m_arrCmd48ResponseCodeRetryMask);
        }

		/// <summary>
		/// <p>Clears all response codes in the response code retry mask.</p>
		/// <p>Note: Some response codes are always terminating - DDB specification - 14.3.4.9 CMD48 acknowledgement</p>
		/// </summary>
		public void Cmd48ClearResponseCodeRetryValues()
		{
            ClearResponseCodeValues(ref m_arrCmd48ResponseCodeRetryMask);
        }

		/// <summary>
		/// <p>Adds data to the CMD48 data retry mask.</p>
		/// </summary>
		public void Cmd48AddDataRetryValues(byte[] aData)
		{
			AdjustCmd48DataMask(ref m_Cmd48DataRetryMask, aData, true);
		}

		/// <summary>
		/// <p>Removes data from the CMD48 data retry mask.</p>
		/// </summary>
		public void Cmd48RemoveDataRetryValues(byte[] aData)
		{
			AdjustCmd48DataMask(ref m_Cmd48DataRetryMask, aData, false);
		}

		/// <summary>
		/// <p>Checks for CMD48 status and data match to retry masks.</p>
		/// </summary>
		public bool IsMatchToCmd48RetryMasks(CMethodContext.HARTCommandStatus aCmdStatus, byte[] aData)
		{
			if ((Cmd48CommStatusRetryMask & aCmdStatus.CommStatus) != 0)
				return true;
			if (IsMatchCmd48DataMask(m_Cmd48DataRetryMask, aData))
				return true;
			if ((Cmd48CommErrorRetryMask & aCmdStatus.CommStatus) != 0)
				return true;
			if ((Cmd48DeviceStatusRetryMask & aCmdStatus.DeviceStatus) != 0)
				return true;
			if ((Cmd48NoDeviceRetryMask & aCmdStatus.CommStatus) != 0)
				return true;
			if (m_arrCmd48ResponseCodeRetryMask.Contains(aCmdStatus.ResponseCode))
				return true;
			return false;
		}
		#endregion
		#endregion

		#region Internal helper methods
		/// <summary>
		/// <p>Adds response code value to given response code mask.</p>
		/// </summary>
		private void AddResponseCodeValue(byte aResponseCode, ref ArrayList aResponseCodeMask)
		{
			if (!aResponseCodeMask.Contains(aResponseCode))
				aResponseCodeMask.Add(aResponseCode);
		}

		/// <summary>
		/// <p>Removes response code value from given response code mask.</p>
		/// </summary>
		private void RemoveResponseCodeValue(byte aResponseCode, ref ArrayList aResponseCodeMask)
		{
			if (aResponseCodeMask.Contains(aResponseCode))
				aResponseCodeMask.Remove(aResponseCode);
		}

		/// <summary>
		/// <p>Sets all response codes in the given response code mask.</p>
		/// </summary>
		private void SetAllResponseCodeValues(ref ArrayList aResponseCodeMask)
		{
			for (int i = 1; i <= 255; i++)
			{
				if (!aResponseCodeMask.Contains((byte)i))
					aResponseCodeMask.Add((byte)i);
			}
		}

		/// <summary>
		/// <p>Clears all response codes in the given response code mask.</p>
		/// <p>Note: Some response codes are always terminating - DDB specification - 14.5.7 Function execution, p. 88-89</p>
		/// </summary>
		private void ClearResponseCodeValues(ref ArrayList aResponseCodeMask)
		{
			aResponseCodeMask = new ArrayList();
		}

		/// <summary>
		/// <p>Checks for data match to CMD48 data mask.</p>
		/// </summary>
		private bool IsMatchCmd48DataMask(byte[] aCmd48DataMask, byte[] aCmd48Data)
		{
			if (aCmd48DataMask==null || aCmd48Data==null)
				return false;

			int Len = aCmd48DataMask.Length > aCmd48Data.Length ? aCmd48Data.Length : aCmd48DataMask.Length;
			for (int i =0; i< Len; i++)
				if ((aCmd48DataMask[i] & aCmd48Data[i]) != 0)
					return true;
			return false;
		}

		/// <summary>
		/// <p>Fills CMD48 data mask with given value.</p>
		/// </summary>
		/// <param name="aCmd48DataMask"></param>
		/// <param name="bBitSetVal"></param>
		private void FillCmd48DataMask(ref byte[] aCmd48DataMask, bool bBitSetVal)
		{
			aCmd48DataMask = new byte[25];
			for (int i =0; i< 25; i++)
				aCmd48DataMask[i] = bBitSetVal ? C_ALL_BITS_SET : C_NO_BITS_SET;
		}

		/// <summary>
		/// <p>Adds or removes data from CMD48 data mask.</p>
		/// </summary>
		private void AdjustCmd48DataMask(ref byte[] aCmd48DataMask, byte[] aCmd48Data, bool bInclude)
		{
			if (aCmd48DataMask==null || aCmd48Data==null)
				return;

			int Len = aCmd48DataMask.Length > aCmd48Data.Length ? aCmd48Data.Length : aCmd48DataMask.Length;
			for (int i =0; i< Len; i++)
			{
				if (bInclude)
					aCmd48DataMask[i] = (byte)(aCmd48DataMask[i] | aCmd48Data[i]);
				else
					aCmd48DataMask[i] = (byte)(aCmd48DataMask[i] & (C_ALL_BITS_SET - aCmd48Data[i]));
			}
		}
		#endregion
	}
}
