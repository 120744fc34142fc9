/*
 * Wraps the FDT container interface so that a save request from the frame runs in a fixed order.
 * First it raises a before-save event on the DTM, then it calls an optional callback with the
 * system tag, and only then it runs the base save. CDtmMain sets the callback right after
 * constructing this object. If any step throws, the exception is traced, later steps are skipped
 * and the result stays false.
 */
using System;
using System.Reflection;
using RENLENIX.Core;
using MIDETRA.DTM.DeviceDTM.Business;
using MIDETRA.DTM.FDT.Runtime;

namespace RENLENIX.PrinovelGenericHART
{
	public class CDtmFdtContainerInterfaceMain : CDtmFdtContainerInterface
	{
		public delegate void DSaveRequest(string systemTag);

		private CRTContext m_RTContext;

		private DSaveRequest m_SaveRequestDelegate;

		public DSaveRequest SaveRequestDelegate
		{
			get { return m_SaveRequestDelegate; }
			set { m_SaveRequestDelegate = value; }
		}

		#region Constructors / Destructors and common operations

		public CDtmFdtContainerInterfaceMain(CRTContext aRTContext) : base(aRTContext)
		{
			m_RTContext = aRTContext;
			m_SaveRequestDelegate = null;
		}

		#endregion

		#region IDtm Members

		public override bool SaveRequest(string systemTag)
		{
			bool result = false;

			this.Tracer.EnterMethod(MethodBase.GetCurrentMethod(), new object[] { systemTag });
			try
			{
				// Inform the DTM about a Save request
				m_RTContext.DtmInterface.DtmEvent(CRTDtmInterface.RTDtmEventType.FDTEventRequestBeforeSave, null);
				// With no callback assigned, the save goes straight from the event to the base
				// class.
				m_SaveRequestDelegate?.Invoke(systemTag);
				result = base.SaveRequest(systemTag);
			}
			catch (Exception ex)
			{
				this.Tracer.ReportException(ex);
			}
			finally
			{
				this.Tracer.LeaveMethod(result);
			}

			return result;
		}

		#endregion
	}
}
