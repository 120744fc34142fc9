/*
 * CTransServer is the DTM server that loads and checks licenses before the base initialization
 * runs. InitASR first reads two license providers: a licensor keyed by a name built from
 * namespaces, and a licensee read from the DTM interface's satellite. It then verifies the signed
 * data model when the licensor's Signature module asks for it. A failure at either step logs a
 * dictionary message and stops initialization. Copies made for sub-servers carry the license
 * providers over, and CMirror reaches them through ILicenseProvider.
 */
using System;
using System.ComponentModel.Design;
using System.Windows.Forms;
using System.Reflection;

using LANTAVIA.Libraries.Core;
using LANTAVIA.Libraries.Signature;
using LANTAVIA.Libraries.ProcessModel;

using MIDETRA.DTM.DeviceDTM.Business;
using MIDETRA.DTM.FDT.Runtime;
using MIDETRA.DTM.Model.DataModel;
using MIDETRA.DTM.Model.DataServer;
using System.Runtime.InteropServices;

namespace RENLENIX.Core {
    /// <summary>
    /// Exposes the license steps and their results to CMirror without making them public members of
    /// the server.
    /// </summary>
    [ComVisible(false)]
    internal interface ILicenseProvider {
        bool ReadLicense(CRTContext rtContext);
        bool VerifyModel(CRTContext rtContext);

        CLicenseProvider Licensor {
            get;
        }

        CLicenseProvider Licensee {
            get;
        }
    }

    public enum RequiredRights {
        Standard,
        Professional,
        Site,
        /// <summary>Submitting data needs the least paid right, Standard.</summary>
        SubmitData = Standard
    }

    public sealed class CTransServer : CDtmServer, ILicenseProvider {
        /// <summary>
        /// Appended to the name built from namespaces to form the licensor's step-one license name.
        /// </summary>
        private const string LICENSE_STEP1_POSTFIX = "_1_";

        #region member

        private CLicenseProvider m_Licensor = null;

        private CLicenseProvider m_Licensee = null;

        static CTransServer() {
        }

        #endregion

        #region construction and initialization

        public CTransServer(CRTContext rtContext)
            : base(rtContext, new CAppEnvironment(rtContext)) {
        }

        /// <summary>
        /// Carries over the source server's licensor and licensee, so a cloned sub-server has the
        /// same license state.
        /// </summary>
        public CTransServer(CTransServer server)
            : base(server) {

            // license data
            m_Licensor = server.m_Licensor;
            m_Licensee = server.m_Licensee;
        }

        #endregion

        /// <summary>
        /// Verification runs only after a successful read, because VerifyModel uses the licensor
        /// that ReadLicense stores. Each step logs its own dictionary message.
        /// </summary>
        protected override bool InitASR() {
            ILicenseProvider licenseProvider = this;
            if (!licenseProvider.ReadLicense(RtContext)) {
                RtContext.LogErrorMessage(GetAllDictonaryText("LicenseNotFoundDTMFailed"));
                return false;
            }

            if (!licenseProvider.VerifyModel(RtContext)) {
                RtContext.LogErrorMessage(GetAllDictonaryText("Lic.SignaturInvalidDTMFailed"));
                return false;
            }

            return base.InitASR();
        }

        protected override CProcessMirror CreateMirror() {
            return new CMirror(this);
        }

        protected override CProcessTransServer CloneSubServer() {
            return new CTransServer(this);
        }

        /// <summary>
        /// Returns null until ReadLicense has stored a licensee.
        /// </summary>
        internal CLicenseModule GetLicenseModule(string name) {
            if (m_Licensee == null) {
                return null;
            }

            return m_Licensee.GetModule(name);
        }

        #region ILicenseProvider members

        bool ILicenseProvider.ReadLicense(CRTContext rtContext) {
            // 1. read the license given to the dtm here this is belonging to the dtm class
            Type dtmType = this.GetType();
            CSateliteInfo satelite = new CLicenseSateliteInfo(dtmType, "0.9.0.11");

            // create the license step1 name from the dtm interface namespace
            Type dtmInterfaceType = rtContext.DtmInterface.GetType();

            string theLicensor = String.Empty;
            // The licensor name keeps, in their original case, the interface namespace segments
            // that do not appear in the DTM's namespace, compared case-insensitively. For example,
            // interface namespace A.B.Core and DTM namespace a.core give B_1_.
            string[] interfaceNamespaces = dtmInterfaceType.Namespace.Split(new char[] { '.' });
            string[] dtmNamespaces = dtmType.Namespace.ToLower().Split(new char[] { '.' });
            for (int index = 0; index < interfaceNamespaces.Length; ++index) {
                string name = interfaceNamespaces[index];
                if (Array.IndexOf(dtmNamespaces, name.ToLower()) < 0) {
                    theLicensor += name;
                }
            }
            theLicensor += LICENSE_STEP1_POSTFIX;
            CLicenseProvider licensor = new CLicenseProvider(true);
            // Both providers are stored even when a read fails, and with &= the second read still
            // happens. The result is false if either read fails.
            bool result = licensor.Read(satelite, theLicensor);
            m_Licensor = licensor;

            // 2. now a new satelite is created with "dtminterface" based info (the license carrier)
            satelite = new CLicenseSateliteInfo(dtmInterfaceType, "0.9.0.11");
            CLicenseProvider niceGuy = new CLicenseProvider(false);
            result &= niceGuy.Read(satelite);
            m_Licensee = niceGuy;

            return result;
        }

        bool ILicenseProvider.VerifyModel(CRTContext rtContext) {
            CLicenseModule signModule = m_Licensor.GetModule("Signature");
            // No Signature module, or a module granting None, means the signature check is not
            // needed.
            if ((signModule == null) || signModule.IsGranted("None")) {
                return true;
            }

            // now we know, that we have to check the xml signature
            // so we continue.
            Type dtmInterface = rtContext.DtmInterface.GetType();
            CSignedDataModelProvider xmlSignedFiles = new CSignedDataModelProvider();

            // The module's Right text picks the signing source through the string overload, and
            // the interface assembly's version is passed on for the file check.
            return xmlSignedFiles.Verify(dtmInterface, rtContext.XmlHelpers.AppPath,
                                         rtContext.XmlHelpers.XMLFormPath,
                                         signModule.Right, dtmInterface.Assembly.GetName().Version.ToString());
        }

        CLicenseProvider ILicenseProvider.Licensor {
            get {
                return m_Licensor;
            }
        }
        CLicenseProvider ILicenseProvider.Licensee {
            get {
                return m_Licensee;
            }
        }

        #endregion
    }
}
