/*
 * Bridges the process model to a host communication module. Start parses the function arguments
 * and starts the server thread. OpenCommunication then subscribes to the module's read, write and
 * error events and loads the argument values into the mirror. Each read or write order is sent as
 * one asynchronous group request and held as the single current order. The events fill in the
 * matching items, and once the order is completely done its callback runs.
 */
using System;
using LANTAVIA.Libraries.Core;
using LANTAVIA.Libraries.ProcessModel;
using LANTAVIA.Libraries.EventLog;
using MIDETRA.DTM.PrivateFunctions;

namespace RENLENIX.PrivateFunction.Mirror
{
	public class CTransServer : LANTAVIA.Libraries.ProcessModel.CVirtualTransServer
	{
        #region Communication status

        private const int cMaxRespCodeLength = 1;
        private const int m_MaxRespCodeLength = 1;
        public enum eCommState
        {
            csNotConnected = 0,
            csConnected = 1
        }
        /// <summary>
        /// csClosed means the next order must open the connection first; a successful open sets
        /// csKeepOpen.
        /// </summary>
        enum eConnectState
        {
            csClosed = 0,
            csOpen = 0,
            csKeepOpen = 1
        }
		private MIDETRA.DTM.PrivateFunctions.ICommunication m_ComModule = null;
		private eConnectState m_ConnectState = eConnectState.csClosed;     
		#endregion

		#region attributes
		private CCommunicationOrder m_CurrentOrder = null;
		private LANTAVIA.Libraries.ProcessModel.CProcessOrder.ProcessCallbackDelegate m_pCallback = null;
		private IMirrorExchange m_Exchange = null;
		private CModelContext m_Context = new CModelContext();
		#endregion

		public CTransServer(IMirrorExchange exchange)
		{
			m_Exchange = exchange;
		}

	    #region private methods

		/// <summary>
		/// Maps the mirror's ValidateTrans to the validation used when a connection is opened. Any
		/// setting other than Always or Never gives vtAddress once and switches the mirror to
		/// Never, so later openings do no validation.
		/// </summary>
		private TValidateType ValidateType
		{
			get
			{
				CMirror mirror = (CMirror)this.Mirror;
				if (mirror.ValidateTrans == CMirror.eValidateTrans.Always) 
				{
					return TValidateType.vtAddressAndTypeOfData;
				}
				if (mirror.ValidateTrans == CMirror.eValidateTrans.Never) 
				{
					return TValidateType.vtNone;
				}
				mirror.ValidateTrans = CMirror.eValidateTrans.Never;
				return TValidateType.vtAddress;
			}
		}
		/// <summary>
		/// Returns false until the current order reports itself completely done. It then closes the
		/// connection only if the state is csClosed and marks the order succeeded. The current
		/// order and callback are cleared before the callback is called, so a callback that starts
		/// a new order does not have that order wiped afterwards.
		/// </summary>
		private bool CallbackOnCompleted(string serverKey)
		{
			if (!m_CurrentOrder.IsCompletelyDone(serverKey))
			{
				return false;
			}
			if (m_ConnectState == eConnectState.csClosed) 
			{
				m_ComModule.closeConnection();
			}
            CProcessOrder order = m_CurrentOrder;
            CProcessOrder.ProcessCallbackDelegate pCallback = m_pCallback;
            order.SetProcSucceeded();

			m_CurrentOrder = null;
			m_pCallback = null;

            if (pCallback == null) return false;
            return pCallback(order);
            
		}
		/// <summary>
		/// A non-zero communication status takes precedence and becomes a transport-tier code.
		/// Otherwise the response code class is mapped to an error class, and any class not listed
		/// stays at the enum's zero value. Each element of the response code is then cast to a
		/// byte.
		/// </summary>
		private CProcessTagErrorCode CreateResponseCode(ICommunicationItemEventArgs a_arg)
		{
			if (a_arg.CommunicationStatus != 0) 
			{
				return new CProcessTagErrorCode(a_arg.CommunicationStatus, CProcessTagErrorCode.eTier.tTransport, string.Empty);
			}
			CProcessTagErrorCode.eClass code_class = 0;
						
			switch (a_arg.ResponseCodeClass) 
			{
				case TResponseCodeClass.rcCommunication: 
				{
					code_class = CProcessTagErrorCode.eClass.cInterface;
					break;
				}
				case TResponseCodeClass.rcFatalDevice: 
				{
					code_class = CProcessTagErrorCode.eClass.cFatalDevice;
					break;
				}
				case TResponseCodeClass.rcGoodValue: 
				{
					code_class = CProcessTagErrorCode.eClass.cSuccess;
					break;
				}
				case TResponseCodeClass.rcUnknownDefault: 
				{
					code_class = CProcessTagErrorCode.eClass.cSuccessWithWarning;
					break;
				}
			}

			string statustext = (a_arg.ResponseCodeText);

			byte[] codes = new byte[a_arg.ResponseCode.Length];
			for (int i = 0; i < codes.Length; ++i)
			{
				codes[i] = (byte)a_arg.ResponseCode[i];
			}
			return new CProcessTagErrorCode(codes, statustext, code_class);
		}
		private CProcessTagErrorCode CreateDeviceStatus(ICommunicationItemEventArgs a_arg)
		{
			return new CProcessTagErrorCode(a_arg.DeviceStatus, CProcessTagErrorCode.eTier.tDevice, string.Empty);
		}

		/// <summary>
		/// Unlike the read and write handlers, an error always overwrites the order's overall error
		/// code and sets no value or device status.
		/// </summary>
		private void m_ComModule_ErrorAsyncEvent(ICommunicationItemEventArgs a_arg)
		{
			if (m_CurrentOrder == null) 
			{
				return;
			}
			CCommunicationOrder order = m_CurrentOrder;
			int pos = order.Find(a_arg.Item);
			if (pos == -1) 
			{
				return;
			}
			CProcessTagErrorCode errCode = CreateResponseCode(a_arg);
			
			order.SetErrorCode(pos, errCode);
			order.ErrorCode = errCode;
			CallbackOnCompleted(a_arg.Item);
		}
		private void m_ComModule_ReadAsyncEvent(IReadItemEventArgs a_arg)
		{
			if (m_CurrentOrder == null) 
			{
				return;
			}
			CCommunicationOrder order = m_CurrentOrder;
			int pos = order.Find(a_arg.Item);
			if (pos == -1) 
			{
				return;
			}
			CProcessTagErrorCode errCode = CreateResponseCode(a_arg);
			
			order.SetProcessValue(pos, new CProcessValue((object)a_arg.Value));
			order.SetErrorCode(pos, errCode);
			// The order keeps its first failing code: it is replaced only while it still reports
			// success. The write handler follows the same rule.
			if (order.ErrorCode.IsSucceeded) 
			{
				order.ErrorCode = errCode;
			}
			order.DeviceStatus = CreateDeviceStatus(a_arg);
			CallbackOnCompleted(a_arg.Item);
		}
		private void m_ComModule_WriteAsyncEvent(ICommunicationItemEventArgs a_arg)
		{
			if (m_CurrentOrder == null) 
			{
				return;
			}
			CCommunicationOrder order = m_CurrentOrder;
			int pos = order.Find(a_arg.Item);
			if (pos == -1) 
			{
				return;
			}
			CProcessTagErrorCode errCode = CreateResponseCode(a_arg);
			
			order.SetErrorCode(pos, errCode);
			if (order.ErrorCode.IsSucceeded) 
			{
				order.ErrorCode = errCode;
			}
			order.DeviceStatus = CreateDeviceStatus(a_arg);
			CallbackOnCompleted(a_arg.Item);
		}
        #endregion

        #region virtual methods

        protected override int GetMaxVariables
        {
            get { return m_Context.ArgCount; }
        }
        protected override CProcessModelBase CreateModelBase()
        {
            return new CModelBase(m_Context);
        }
        protected override CProcessMirror CreateMirror()
		{
			return new CMirror(this, m_Exchange);
		}
		protected override CProcessTransServer CloneSubServer()
		{
			return null;
		}
		protected override CProcessOrder.eState ReadProcessOrder(CProcessOrder order, CProcessOrder.ProcessCallbackDelegate pCallback)
		{
			// Synchronous orders, and any order while no module is attached, go to the base
			// implementation.
			if (order.IsSyncRegistered || m_ComModule == null) 
			{
				return base.ReadProcessOrder (order, pCallback);
			}
			// Resets the overall code to success, so the event handlers can record the first
			// failure.
			order.ErrorCode = CProcessTagErrorCode.SuccessCode;
			CCommunicationOrder aorder = (CCommunicationOrder)order;

			string[] startAddresses = aorder.ServerKeys;
			string[] readTypes = aorder.ValuesToString;
			if (startAddresses.Length == 0) 
			{
				return CProcessOrder.eState.Error;
			}
			m_CurrentOrder = aorder;
			m_pCallback = pCallback;
			aorder.StartTransaction();

			// Opens the connection lazily. If opening fails, the state stays csClosed and the
			// request is still sent.
			if (m_ConnectState == eConnectState.csClosed)
            {
                    if (m_ComModule.openConnection(ValidateType))
                    {
                        m_ConnectState = eConnectState.csKeepOpen;
                    }
			}
			// waiting before the request: an answer that comes at once completes the order
			order.SetWaitProcessed();
			if (readTypes == null)
			{
				m_ComModule.readAsyncGroup(startAddresses);
			}
			else
			{
				m_ComModule.readAsyncGroup(startAddresses, readTypes, null);
			}
			return CProcessOrder.eState.ProcWaiting;
		}
		protected override CProcessOrder.eState WriteProcessOrder(CProcessOrder order, CProcessOrder.ProcessCallbackDelegate pCallback)
		{
			if (order.IsSyncRegistered || m_ComModule == null) 
			{
				return base.WriteProcessOrder (order, pCallback);
			}
			order.ErrorCode = CProcessTagErrorCode.SuccessCode;
			CCommunicationOrder aorder = (CCommunicationOrder)order;

			string[] startAddresses = aorder.ServerKeys;
			string[] values = aorder.ValuesToString;
			
			if (startAddresses.Length == 0) 
			{
				return CProcessOrder.eState.Error;
			}
			m_CurrentOrder = aorder;
			m_pCallback = pCallback;
			aorder.StartTransaction();

			if (m_ConnectState == eConnectState.csClosed)
            {
                    if (m_ComModule.openConnection(ValidateType))
                    {
                        m_ConnectState = eConnectState.csKeepOpen;
                    }
            }
            order.SetWaitProcessed();
            m_ComModule.writeAsyncGroup(startAddresses, values);
			return CProcessOrder.eState.ProcWaiting;
		}
		/// <summary>
		/// Always returns true; pending requests are aborted only when a module and a current order
		/// both exist.
		/// </summary>
		protected override bool CancelTransaction(string transId)
		{
			if (m_ComModule == null) 
			{
				return true;
			}

			if (m_CurrentOrder == null) 
			{
				return true;
			}
			m_ComModule.abortAllAsync();
			return true;
		}
        #endregion

        #region public methods
        /// <summary>
        /// Attaches an event log when one can be created, parses the arguments into a fresh context
        /// and starts the thread. The context is released afterwards, and the log is detached again
        /// if the thread did not start.
        /// </summary>
        public bool Start(MIDETRA.DTM.PrivateFunctions.IFunctionArgument[] args)
		{
			CNtEventLog eventLog = new CNtEventLog();

			if (eventLog.Create("DeviceDTM"))
			{
				CTraceLog.AttachLog(eventLog);
			}
			
			m_Context = new CModelContext();
			if (!m_Context.ParseArguments(args)) 
			{
				return false;
			}
			bool res = this.StartThread();
			
			m_Context.Release();
			if (!res) 
			{
				CTraceLog.DetachLog();
			}
			return res;
		}

		/// <summary>
		/// Does nothing and returns false when the mirror refuses to cancel its transaction.
		/// Otherwise it closes communication, detaches the log and stops the base server, in that
		/// order.
		/// </summary>
		public new bool Stop()
		{
            if (!((IProcessOperationProvider)Mirror).CancelTransaction()) return false;
			
			CloseCommunication();
			CTraceLog.DetachLog();
			base.Stop();
			return true;

		}
		public bool OpenCommunication(MIDETRA.DTM.PrivateFunctions.ICommunication comModule, MIDETRA.DTM.PrivateFunctions.IFunctionArgument[] args)
		{
			if (m_ComModule != null || comModule == null) 
			{
				return false;
			}
			m_ComModule = comModule;
			m_ComModule.ErrorAsyncEvent += new MIDETRA.DTM.PrivateFunctions.CommunicationResultEventHandler(m_ComModule_ErrorAsyncEvent);
			m_ComModule.ReadAsyncEvent += new MIDETRA.DTM.PrivateFunctions.ReadResultEventHandler(m_ComModule_ReadAsyncEvent);
			m_ComModule.WriteAsyncEvent += new MIDETRA.DTM.PrivateFunctions.CommunicationResultEventHandler(m_ComModule_WriteAsyncEvent);

            // Loads the argument values into the mirror (with fromBase false) before the mirror is
            // told that communication is open.
            Exchange(args, false);

			CMirror mirror = (CMirror)this.Mirror;
			mirror.OpenCommunication();

			m_ConnectState = eConnectState.csClosed;
			return true;
		}
		public void CloseCommunication()
		{
			if (m_ComModule == null) 
			{
				return;
			}
			m_ComModule.ErrorAsyncEvent -= new MIDETRA.DTM.PrivateFunctions.CommunicationResultEventHandler(m_ComModule_ErrorAsyncEvent);
			m_ComModule.ReadAsyncEvent -= new MIDETRA.DTM.PrivateFunctions.ReadResultEventHandler(m_ComModule_ReadAsyncEvent);
			m_ComModule.WriteAsyncEvent -= new MIDETRA.DTM.PrivateFunctions.CommunicationResultEventHandler(m_ComModule_WriteAsyncEvent);

			m_ComModule = null;

			CMirror mirror = (CMirror)this.Mirror;
			mirror.CloseCommunication();
			m_ConnectState = eConnectState.csClosed;
		}
		/// <summary>
		/// Returns 1 after attaching a module and -1 when OpenCommunication refuses it; when
		/// comModule is null it detaches and returns 0.
		/// </summary>
		public int SetCommunication(MIDETRA.DTM.PrivateFunctions.ICommunication comModule, MIDETRA.DTM.PrivateFunctions.IFunctionArgument[] args)
		{
			if (comModule != null) 
			{
				if (!OpenCommunication(comModule, args)) 
				{
					return -1;
				}
				return (int)eCommState.csConnected;
			}
			CloseCommunication();
			return (int)eCommState.csNotConnected;
		}
		public void SetLanguage(string language)
		{
			m_Context.SetLanguage = language;
		}

		/// <summary>
		/// Attaches the arguments to the context with the inverse of fromBase, lets the mirror
		/// exchange with a model base built over them, then releases the context.
		/// </summary>
		public void Exchange(MIDETRA.DTM.PrivateFunctions.IFunctionArgument[] arguments, bool fromBase)
		{
			m_Context.AttachArguments(arguments, (!fromBase));
			CModelBase modelBase = new CModelBase(m_Context);

			CMirror mirror = (CMirror)this.Mirror;
				
			mirror.Exchange(modelBase);

			m_Context.Release();
		}
		/// <summary>
		/// Closes an open connection so the next order reopens it; without a module, or when
		/// already closed, nothing happens.
		/// </summary>
		public void OnUserOperation()
		{
			if (m_ComModule == null || m_ConnectState == eConnectState.csClosed) 
			{
				return;
			}
			m_ComModule.closeConnection();
			m_ConnectState = eConnectState.csClosed;
		}
        public override int ConnectState
        {
            get { return m_ComModule != null ? (int) eCommState.csConnected : (int) eCommState.csNotConnected; }
        }

        /// <summary>
        /// An undefined id is replaced by a CComItemTransId built around the base result. A defined
        /// id takes the communication item of the argument at tagAdress as its server key, or stays
        /// unchanged when there is no such argument.
        /// </summary>
        public override IProcessTransId GetTransId(string blockName, string tagAdress, TypeCode type, IProcessTransId transId, object[] serverArgs)
        {
            if (!transId.IsDefined)
            {
                transId = new CComItemTransId(base.GetTransId (blockName, tagAdress, type, transId, serverArgs));
                return transId;
            }
            IFunctionArgument argument = m_Context.GetArgument(tagAdress);
            if (argument != null)
            {
                transId.ServerKey = argument.CommunicationItem;
            }
            return transId;
        }
        public override CProcessOrder CreateProcessOrder()
        {
            return new CCommunicationOrder(this.Mirror.MaxTransId.MirrorId);
        }
        #endregion
    }
}
