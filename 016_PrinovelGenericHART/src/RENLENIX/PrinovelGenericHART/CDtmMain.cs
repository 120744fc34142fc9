/*
 * Implements the COM-visible business object of a HART device DTM on top of CDtmCoreDevice. The
 * constructor installs a container wrapper whose save callback lands in SaveRequest, which writes
 * or deletes a default function ID in the current user's registry depending on bit 0 of instance
 * parameter "403". After InitNew and SetEnvironment, InitDefaultFunctionIDSettings copies the
 * registry value back into that parameter and into the default function. A guard flag keeps that
 * reload from counting as a change. DtmEvent sets function filters after load according to FDT
 * state and license, and the enumeration filter drops the FDT 1.2.1 test functions.
 */
using RENLENIX.Core;
using LANTAVIA.Libraries.Core;
using LANTAVIA.Libraries.ProcessModel;
using MIDETRA.DTM.DeviceDTM.Business;
using MIDETRA.DTM.FDT.Runtime;
using Microsoft.Win32;
using System;
using System.IO;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using System.Xml;
using LANTAVIA.Libraries.Signature;

namespace RENLENIX.PrinovelGenericHART
{
	[ComVisible(true)]
	[ClassInterface(ClassInterfaceType.None)]
	[Guid(CProjectConstants.CBusiness.ClassId)]
	[ProgId(CProjectConstants.CBusiness.ProgId)]
	public class CDtmMain : CDtmCoreDevice, IDtmMainInterface
	{
		/// <summary>
		/// m_SameDefaultFunctionID holds bit 0 of parameter 403 as last seen.
		/// m_InitDefaultFunctionIDSettings is true only while InitDefaultFunctionIDSettings runs.
		/// m_IsDefaultFunctionIDChanged records a default-function change made outside that init
		/// and is consumed at the next save.
		/// </summary>
		private bool m_SameDefaultFunctionID = false;
		private bool m_InitDefaultFunctionIDSettings = false;
		private bool m_IsDefaultFunctionIDChanged = false;

		#region Constructors & destructors

		/// <summary>
		/// The installation path comes from a static method because base-constructor arguments
		/// cannot call instance members.
		/// </summary>
		public CDtmMain() : base(new CDtmContext(), CDtmMain.GetInstallationPath())
		{
			ProhibitModel = ProhibitModels.Offline;
			RequiredRight = RequiredRights.SubmitData;
			TrialSessionEnabled = true;
			// Replaces the container with the wrapper and hooks SaveRequest, so every save from
			// the frame runs the default function ID bookkeeping first.
			RTContext.FDTContainer = new CDtmFdtContainerInterfaceMain(RTContext);
			((CDtmFdtContainerInterfaceMain)RTContext.FDTContainer)
				.SaveRequestDelegate = new CDtmFdtContainerInterfaceMain.DSaveRequest(SaveRequest);
		}

		#endregion Constructors & destructors

		protected override CDtmFunctionMan CreateFunctionMan(CRTContext aRtContext)
		{
			CDtmFunctionMan fm = base.CreateFunctionMan(aRtContext);
			// Routes enumeration through this class's override, so RemoveFDT121TestFunctions sees
			// every enumerated function.
			fm.DtmFunctions.EnumeratedFunctionFilter = EnumeratedFunctionFilter;
			return fm;
		}

		public override CRTDtmFunctions.CRTFunctionFilter EnumeratedFunctionFilter(
			CRTOperationPhase.RTDtmOperationPhase aOpPhase, string aFunctionName, XmlElement aFunctionNode)
		{
			CRTDtmFunctions.CRTFunctionFilter ff;

			// Call base class

			ff = base.EnumeratedFunctionFilter(aOpPhase, aFunctionName, aFunctionNode);
			// Runs after the base filter and can only add the remove flag, creating the filter
			// object if the base returned null.
			ff = RemoveFDT121TestFunctions(ff, aFunctionNode);
			return ff;
		}

		public override void DtmEvent(CRTDtmInterface.RTDtmEventType aEvent, object aEventParameter)
		{
			this.Tracer.EnterMethod(MethodBase.GetCurrentMethod(), new object[] { aEvent, aEventParameter });
			try
			{
				// After load in configuration or online mode, every listed function gets Demo.
				// Online, Secured is added. DeviceCalibration and the test and trim functions get
				// Secured as well only when there is no license module or "Standard" is not
				// granted.
				if (aEvent == CRTDtmInterface.RTDtmEventType.FDTEventRequestAfterLoad)
				{
					if (FdtState == CRTDtmInterface.RTDtmFdtState.DeviceConfigurationMode ||
					    FdtState == CRTDtmInterface.RTDtmFdtState.DeviceOnlineMode)
					{
						CRTDtmFunctions.RTFunctionStatusFlags aFilterOn = CRTDtmFunctions.RTFunctionStatusFlags.Demo;
						CRTDtmFunctions.RTFunctionStatusFlags aFilterOff = aFilterOn;

						// Example: online with "Standard" granted gives aFilterOn = Demo|Secured
						// and aFilterOff = Demo. Without the grant, both are Demo|Secured. In
						// configuration mode, both are just Demo.
						if (FdtState >= CRTDtmInterface.RTDtmFdtState.DeviceOnlineMode)
						{
							// If function is in online state, enable the Secured flag
							aFilterOn |= CRTDtmFunctions.RTFunctionStatusFlags.Secured;

							// If license is not granted (or there is none), the calibration functions are secured as well
							var licenseModule = GetLicenseModule();
							if (licenseModule == null || !licenseModule.IsGranted("Standard"))
								aFilterOff = aFilterOn;
						}

						RTContext.FunctionMan.DtmFunctions.SetFunctionFilter("OnlineParameter", aFilterOn, false);
						RTContext.FunctionMan.DtmFunctions.SetFunctionFilter("Archive", aFilterOn, false);
						RTContext.FunctionMan.DtmFunctions.SetFunctionFilter("Measure", aFilterOn, false);
						RTContext.FunctionMan.DtmFunctions.SetFunctionFilter("MainOperation", aFilterOn, false);
						RTContext.FunctionMan.DtmFunctions.SetFunctionFilter("Diagnosis", aFilterOn, false);
						RTContext.FunctionMan.DtmFunctions.SetFunctionFilter("DeviceCalibration", aFilterOff, false);

						// The test and trim functions always carry Hide on top of the calibration
						// flags.
						var aFilterTest = aFilterOff | CRTDtmFunctions.RTFunctionStatusFlags.Hide;

						RTContext.FunctionMan.DtmFunctions.SetFunctionFilter("LoopTest", aFilterTest, false);
						RTContext.FunctionMan.DtmFunctions.SetFunctionFilter("SensorTrim", aFilterTest, false);
						RTContext.FunctionMan.DtmFunctions.SetFunctionFilter("ZeroTrim", aFilterTest, false);
						RTContext.FunctionMan.DtmFunctions.SetFunctionFilter("DACTrim", aFilterTest, false);
						RTContext.FunctionMan.DtmFunctions.SetFunctionFilter("ScaledDACTrim", aFilterTest, false);
					}
				}

				// The base handles the event only after the filters are set. The validation switch
				// below is applied for every event type while online with a protocol object
				// present.
				base.DtmEvent(aEvent, aEventParameter);
				// In online mode the device is not validated
				if (FdtState == CRTDtmInterface.RTDtmFdtState.DeviceOnlineMode &&
				    RTContext.Communicator.CommProtocolObject != null)
				{
					RTContext.Communicator.CommProtocolObject.ValidateDevice = false;
				}
			}
			catch (Exception ex)
			{
				this.Tracer.ReportException(ex);
			}
			finally
			{
				this.Tracer.LeaveMethod();
			}
		}

		/// <summary>
		/// Only changes made outside InitDefaultFunctionIDSettings are recorded, so setting the
		/// default function from the registry during init is not treated as a change to report at
		/// save.
		/// </summary>
		protected override void OnDefaultFunctionIDChanged()
		{
			base.OnDefaultFunctionIDChanged();
			if (!m_InitDefaultFunctionIDSettings)
				m_IsDefaultFunctionIDChanged = true;
		}

		protected override bool IDtm_InitNew(string deviceType)
		{
			bool result = false;

			this.Tracer.EnterMethod(MethodBase.GetCurrentMethod(), new object[] { deviceType });
			try
			{
				result = base.IDtm_InitNew(deviceType);

				// Runs even when the base returned false. An exception from either call is traced
				// and yields false.
				InitDefaultFunctionIDSettings();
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

		protected override bool SetEnvironment(string systemTag, Jigfdt.Fdt100.IFdtContainer container, string frameInfo)
		{
			bool result = false;

			this.Tracer.EnterMethod(MethodBase.GetCurrentMethod(), new object[] { systemTag, container, frameInfo });
			try
			{
				result = base.SetEnvironment(systemTag, container, frameInfo);

				// Same sequence as IDtm_InitNew: the registry setting is reapplied after each
				// environment change.
				InitDefaultFunctionIDSettings();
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

		#region Registry helper functions

		/// <summary>
		/// Opens the key writable under HKEY_CURRENT_USER and creates it when missing, so a write
		/// does not depend on an existing key.
		/// </summary>
		private RegistryKey OpenSoftwareCompanyProductRegKey(string aCompany, string aProduct)
		{
			string regkey = @"SOFTWARE\\" + aCompany + @"\\" + aProduct;
			var key = Registry.CurrentUser.OpenSubKey(regkey, true);
			if (key == null)
			{
				key = Registry.CurrentUser.CreateSubKey(regkey);
			}
			return key;
		}

		/// <summary>
		/// Never creates the key and returns null when it is absent, so reads and deletes on a
		/// missing key do nothing.
		/// </summary>
		private RegistryKey GetSoftwareCompanyProductRegKey(string aCompany, string aProduct)
		{
			string regkey = @"SOFTWARE\\" + aCompany + @"\\" + aProduct;
			var key = Registry.CurrentUser.OpenSubKey(regkey, true);
			return key;
		}

		private void WriteRegistryValue(string aCompany, string aProduct, string aRegKey, Object aRegValue)
		{
			using (RegistryKey key = OpenSoftwareCompanyProductRegKey(aCompany, aProduct))
			{
				if (key != null)
					key.SetValue(aRegKey, aRegValue);
			}
		}

		/// <summary>
		/// Returns null when the key or the value is missing; InitDefaultFunctionIDSettings takes
		/// null as meaning no stored default.
		/// </summary>
		private Object ReadRegistryValue(string aCompany, string aProduct, string aRegKey)
		{
			using (RegistryKey key = GetSoftwareCompanyProductRegKey(aCompany, aProduct))
			{
				if (key != null)
					return key.GetValue(aRegKey);
			}
			return null;
		}

		private void DeleteRegistryValue(string aCompany, string aProduct, string aRegKey)
		{
			using (RegistryKey key = GetSoftwareCompanyProductRegKey(aCompany, aProduct))
			{
				// Passing false makes deleting an absent value a no-op instead of an exception.
				if (key != null)
					key.DeleteValue(aRegKey, false);
			}
		}
		#endregion

		// If bit 0 of the DTM parameter is set, the default function ID is written to the
		// registry, otherwise the registry value is deleted.
		private bool UpdateDefaultFunctionIDSettings(bool defaultFunctionIDChanged)
		{
			// Returns true when the registry was touched and either the flag is set or it just
			// flipped. Examples: bit 0 goes 0→1, the value is written and the result is true. Bit
			// stays 1 and the ID changed, the value is rewritten and the result is true. Bit stays
			// 0 and the ID changed, the value is deleted and the result is false. Bit goes 1→0,
			// the value is deleted and the result is true.
			bool result = false;

			try
			{
				// Get the DTM parameter instance where the information is stored, if
				// configured. If not available return
				var dtmPrm = GetInstanceParameter("403");
				// Without parameter 403 the result stays false, which also clears the pending
				// change flag in SaveRequest.
				if (dtmPrm == null)
					return result;

				int iDtmParam = 0;
				((CVariantValue)((CProcessTag)dtmPrm).Value).GetConvertValue(ref iDtmParam);

				// Only bit 0 counts: values 1 and 3 mean same ID, 0 and 2 do not.
				bool sameDefaultFunctionID = (iDtmParam & 1) == 1;

				bool sameFlagChanged = false;

				if (m_SameDefaultFunctionID != sameDefaultFunctionID)
				{
					m_SameDefaultFunctionID = sameDefaultFunctionID;
					sameFlagChanged = true;
				}

				if (sameFlagChanged || defaultFunctionIDChanged)
				{
					// Store the default function ID in the registry or remove it
					var assembly = this.GetType().Assembly;
					if (m_SameDefaultFunctionID)
					{
						WriteRegistryValue(Company(assembly), Title(assembly), "DefaultFunctionID",
							RTContext.FunctionMan.DtmFunctions.DefaultFunctionID);
					}
					else
					{
						DeleteRegistryValue(Company(assembly), Title(assembly), "DefaultFunctionID");
					}
					if (m_SameDefaultFunctionID || sameFlagChanged)
						result = true;
				}
			}
			catch (Exception ex)
			{
				this.Tracer.ReportException(ex);
			}
			return result;
		}

		private void InitDefaultFunctionIDSettings()
		{
			// Check registry entries for Default function ID and set the related parameter in the DTM instance...
			var dtmPrm = GetInstanceParameter("403");
			if (dtmPrm != null)
			{
				try
				{
					// Set before SetDefaultFunction so OnDefaultFunctionIDChanged ignores these
					// changes. The finally resets it even when an exception propagates to the
					// caller's catch.
					m_InitDefaultFunctionIDSettings = true;

					int iDtmParam = 0;
					((CVariantValue)((CProcessTag)dtmPrm).Value).GetConvertValue(ref iDtmParam);

					// Read from registry. Evaluate only default function ID
					var assembly = this.GetType().Assembly;
					var defFunctionID = ReadRegistryValue(Company(assembly), Title(assembly), "DefaultFunctionID");
					if (defFunctionID != null)
					{
						// set the same function ID flag and update the device type parameter instance,
						// also set the DTM default function
						iDtmParam |= 1;
						m_SameDefaultFunctionID = true;
						dtmPrm.ValueFromString(iDtmParam.ToString());
						SetDefaultFunction(defFunctionID.ToString());
					}
					else
					{
						// clear the same function ID flag and update the device type parameter instance,
						// also unset the DTM default function
						iDtmParam &= ~1;
						m_SameDefaultFunctionID = false;
						dtmPrm.ValueFromString(iDtmParam.ToString());
						SetDefaultFunction(string.Empty);
					}
				}
				finally
				{
					m_InitDefaultFunctionIDSettings = false;
				}
			}
		}

		/// <summary>
		/// Converts the assembly's CodeBase URI to a local path and returns the containing
		/// directory.
		/// </summary>
		private static string GetInstallationPath()
		{
			Uri uri = new Uri(MethodBase.GetCurrentMethod().DeclaringType.Assembly.CodeBase);
			return Path.GetDirectoryName(uri.LocalPath);
		}

		private CRTDtmFunctions.CRTFunctionFilter RemoveFDT121TestFunctions(
			CRTDtmFunctions.CRTFunctionFilter ff, XmlElement aFunctionNode)
		{
			// Only functions whose parent node has fdt:name equal to the test-functions name are
			// affected; every other function keeps its filter unchanged.
			if (aFunctionNode == null || aFunctionNode.ParentNode == null)
				return ff;

			// parent node of operation node may be a MenuEntry if multiple functions are defined with the same name.
			XmlNode opNode = aFunctionNode.ParentNode;
			XmlNode nameAttribute = opNode.Attributes.GetNamedItem("fdt:name");
			if (nameAttribute == null)
				return ff;

			if (nameAttribute.Value != "FDT1.2.1_test_functions")
				return ff;

			// Any child marks the function for removal. When it is the only child, the parent node
			// is also detached from its own parent, so the empty entry disappears from the
			// document.
			XmlNode menuEntryNode = opNode;
			if (menuEntryNode.HasChildNodes)
			{
				if (menuEntryNode.ChildNodes.Count >= 1)
				{
					if (ff == null)
						ff = new CRTDtmFunctions.CRTFunctionFilter();

					ff.bRemove = true;
				}

				if (menuEntryNode.ChildNodes.Count == 1)
				{
					if (menuEntryNode.ParentNode != null)
						menuEntryNode.ParentNode.RemoveChild(menuEntryNode);
				}
			}
			return ff;
		}

		public override void AboutDialog()
		{
			string strAboutMsg = "MIDETRA DTM Version: ";

			// Without RTContext the dialog shows just the prefix with no version.
			if (RTContext != null)
			{
				Version version = System.Reflection.Assembly.GetAssembly(GetType()).GetName().Version;

				if (version != null)
				{
					string versionText = string.Format("{0}.{1}.{2}.{3}", version.Major, version.Minor, version.Build, version.Revision);
					strAboutMsg += versionText;
				}
				else
				{
					strAboutMsg += "not yet accessible";
				}
			}

			MessageBox.Show(strAboutMsg, "About MIDETRA DTM");
		}

		/// <summary>
		/// Called through the container wrapper before the base save. The information message
		/// appears only when UpdateDefaultFunctionIDSettings returns true, and the pending flag
		/// ends up false either way.
		/// </summary>
		private void SaveRequest(string systemTag)
		{
			// Update the parameter that is used for the default type identification
			m_IsDefaultFunctionIDChanged = UpdateDefaultFunctionIDSettings(m_IsDefaultFunctionIDChanged);

			if (m_IsDefaultFunctionIDChanged)
			{
				string msg = GetAllDictionaryText("MSG_Info_SameDefaultIDChanged");
				RTContext.DisplayMessage(msg, RTContext.GetAppropriateGuiLabel(), MessageBoxButtons.OK, MessageBoxIcon.Information,
					MessageBoxDefaultButton.Button1, string.Empty, string.Empty);
				m_IsDefaultFunctionIDChanged = false;
			}
		}

		/// <summary>
		/// Runs during COM registration. It registers the HART communication services and a trial
		/// period keyed by the same company and title pair used for the default function ID
		/// registry key.
		/// </summary>
		[ComRegisterFunction]
		public static void RegisterFunction(Type t)
		{
			// Register the services which are used for the different stacks
			CRTRegisterServices.Register(t, CRTRegisterServices.RTCommProtocolId.Hart);

			// Register for trial period
			CTrialDays.Register(Company(t.Assembly), Title(t.Assembly));
		}

		/// <summary>
		/// Undoes only the service registration.
		/// </summary>
		[ComUnregisterFunction]
		public static void UnregisterFunction(Type t)
		{
			CRTRegisterServices.Unregister(t);
		}
	}
}
