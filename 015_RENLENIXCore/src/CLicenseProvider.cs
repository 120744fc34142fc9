/*
 * Builds license modules from XML license data and checks a device's license against a product, a
 * licensor or vendor, and usage counts. CreateModule, GetRights and GetLimits choose device-type
 * or XML-signature definitions depending on whether the reader is the general module, and only a
 * provider built as licensor declares limits. Each Verify overload first runs VerifyProductAndDate
 * and then its own checks, logging one dictionary message per failure, so every failure is
 * reported rather than only the first. VerifyEditorLicense separately checks an editor footprint
 * stored in the server's tables.
 */
using System;
using System.Collections;
using System.IO;
using System.Security.Cryptography;
using System.Runtime.InteropServices;
using LANTAVIA.Libraries.Signature;
using MIDETRA.DTM.Model.DataServer;

namespace RENLENIX.Core
{
    [ComVisible(false)]
    internal class CLicenseProvider : CXmlLicenseSatelite
    {
        //Result keys
        protected const string LicInvalidDevice = "Lic.InvalidDevice";
        protected const string LicInvalidVendorName = "Lic.InvalidVendorName"; 
        protected const string LicInvalidLicensor = "Lic.InvalidLicensor";
        protected const string LicTheNumberOfParametersWasExceeded = "Lic.TheNumberOfParametersWasExceeded"; 
        protected const string LicTheNumberOfFunctionsWasExceeded = "Lic.TheNumberOfFunctionsWasExceeded";
        protected const string LicTheNumberOfVariantsWasExceeded = "Lic.TheNumberOfVariantsWasExceeded"; 
        protected const string LicLicenseExpired = "Lic.LicenseExpired";

        /// <summary>
        /// Set once in the constructor. A licensor provider gets device-type limits from GetLimits
        /// and, in VerifyProductAndDate, is not let through by an Unlicensed grant.
        /// </summary>
        bool m_IsLicensor = false;
        public CLicenseProvider(bool isLicensor)
        {
            m_IsLicensor = isLicensor;
        }
        protected override CLicenseModule CreateModule(IModuleReader reader)
        {
            // The general module becomes a CDeviceTypeModule, and the Verify methods rely on this
            // when they cast the module fetched by the key General.
            if (reader.IsGeneral)
                return (new CDeviceTypeModule(reader));
            else
                return (new CXmlSignatureModule(reader));

        }
        
        protected override string[] GetRights
        {
            get
            {
                // IsGeneral comes from this provider's own IModuleReader implementation, so the
                // same provider returns different right sets depending on that flag.
                if (((IModuleReader)this).IsGeneral)
                    return (CDeviceTypeModule.cRights);
                else
                    return (CXmlSignatureModule.cRights);
            }
        }
        protected override string[] GetLimits
        {
            get
            {
                if (((IModuleReader)this).IsGeneral && m_IsLicensor)
                    return (CDeviceTypeModule.cLimits);
                else
                {
                    // An empty array, not null, means no limits are declared.
                    string[] limits = new string[] { };
                    return (limits);
                }
            }
        }
        bool VerifyProductAndDate(CTransServer server, CAppEnvironment environment, string device)
        {
            // An empty device name fails at once without logging any message.
            if (device.Length == 0)
                return false;
            bool ret = true;
            CDeviceTypeModule module = (CDeviceTypeModule)GetModule("General");
            // Check expiration date
            if (module.IsExpired)
            {
                string msg = server.GetAllDictonaryText(CLicenseProvider.LicLicenseExpired);
                environment.LogErrorMessage(String.Format(msg, module.Expire));
                ret = false;
            }

            // Check if facility matches license
            if (!m_IsLicensor && module.IsGranted(CDeviceTypeModule.cUnlicensed))
                // Not a license problem
                return (true);

            // Check if device matches license
            if (device != m_Product)
            {
                // The message is formatted with the requested device first and the licensed
                // product second.
                string msg = server.GetAllDictonaryText(CLicenseProvider.LicInvalidDevice);
                environment.LogErrorMessage(String.Format(msg, device, m_Product));
                ret = false;
            }

            return (ret);
        }

        /// <summary>
        /// Every check runs, and ret only moves from true to false. Example: a matching product and
        /// licensor with paramCount above the parameter limit logs one message and returns false.
        /// </summary>
        public bool Verify(CTransServer server, CAppEnvironment environment, string licensor, string device,
                            int paramCount, int funcCount, int versionCount)
        {
            // This may already be false, but the licensor and count checks below still run and
            // log.
            bool ret = VerifyProductAndDate(server, environment, device);
            CDeviceTypeModule module = (CDeviceTypeModule)GetModule("General");

            // Check if licensor matches license
            if (Licensor != licensor)
            {
                string msg = server.GetAllDictonaryText(CLicenseProvider.LicInvalidLicensor);
                environment.LogErrorMessage(String.Format(msg, licensor, Licensor));
                ret = false;
            }
            // Check parameters count
            if (module.IsParamExceeded(paramCount))
            {
                string msg = server.GetAllDictonaryText(CLicenseProvider.LicTheNumberOfParametersWasExceeded);
                environment.LogErrorMessage(String.Format(msg, paramCount, module.GetParamLimit));
                ret = false;
            }
            // Check functions count
            if (module.IsFuncExceeded(funcCount))
            {
                string msg = server.GetAllDictonaryText(CLicenseProvider.LicTheNumberOfFunctionsWasExceeded);
                environment.LogErrorMessage(String.Format(msg, funcCount, module.GetFuncLimit));
                ret = false;
            }
            // Check versions count
            if (module.IsVersionExceeded(versionCount))
            {
                string msg = server.GetAllDictonaryText(CLicenseProvider.LicTheNumberOfVariantsWasExceeded);
                environment.LogErrorMessage(String.Format(msg, versionCount, module.GetVersionLimit));
                ret = false;
            }

            return (ret);
        }
        /// <summary>
        /// Follows the same flow as the counting overload, but compares the vendor name with
        /// m_Licensor and checks no limits.
        /// </summary>
        public bool Verify(CTransServer server, CAppEnvironment environment, string vendor, string device)
        {
            bool ret = VerifyProductAndDate(server, environment, device);
            CDeviceTypeModule module = (CDeviceTypeModule)GetModule("General");

            // Check if licensor matches license
            if (vendor != m_Licensor)
            {
                string msg = server.GetAllDictonaryText(CLicenseProvider.LicInvalidVendorName);
                environment.LogErrorMessage(String.Format(msg, vendor, m_Licensor));
                ret = false;
            }

            return (ret);
        }

        /// <summary>
        /// Reads _EditorVersion and _FootPrint from the _DtmMasterEditor table. If neither entry is
        /// found, the table is taken to impose no editor restriction and the method returns true.
        /// </summary>
        static public bool VerifyEditorLicense(CTransServer server, CAppEnvironment environment, string dtmName, string vendor)
        {
            bool ret = true;

            Hashtable table = server.GetTableEntriesByKeys("_DtmMasterEditor", new string[]{"_EditorVersion","_FootPrint"},
                                                            "Entry");

            if (table != null && table.Count > 0)
            {
                // Both entries must be present; finding only one fails the check.
                ret = table.Count == 2;

                if (ret)
                {
                    try
                    {
                        string editorVersion = table["_EditorVersion"].ToString ();
                        string footPrint = table["_FootPrint"].ToString ();
                        // When both values are empty, the hash comparison is skipped and the check
                        // passes.
                        if (editorVersion.Length > 0 || footPrint.Length > 0)
                        {
                            using (MemoryStream stream = new MemoryStream())
                            {
                                using (StreamWriter writer = new StreamWriter(stream))
                                {
                                    // The first hash covers the version followed by two empty
                                    // lines, each ended by the writer's newline and encoded in the
                                    // StreamWriter's default UTF-8.
                                    writer.WriteLine(editorVersion);
                                    writer.WriteLine(string.Empty);
                                    writer.WriteLine(string.Empty);
                                    writer.Flush();
                                    stream.Position = 0;
                                    
                                    using (SHA1Managed sha1 = new SHA1Managed())
                                    {
                                        // ComputeHash reads the stream to its end, so afterwards
                                        // Position marks where the first block stops.
                                        byte[] hash = sha1.ComputeHash(stream);
                                        string resultHash = Convert.ToBase64String(hash);
                                        if (resultHash != footPrint)
                                        {
                                            // The second block is appended after the first, and
                                            // Position is moved back to where the second block
                                            // starts, so the second hash covers only the version,
                                            // DTM name and vendor lines.
                                            long pos = stream.Position;

                                            writer.WriteLine(editorVersion);
                                            writer.WriteLine(dtmName);
                                            writer.WriteLine(vendor);
                                            writer.Flush();
                                            stream.Position = pos;

                                            hash = sha1.ComputeHash(stream);
                                            resultHash = Convert.ToBase64String(hash);
                                            // The check passes if the footprint matches either
                                            // hash form; it fails only when neither matches.
                                            if (resultHash != footPrint)
                                                ret = false;
                                        }
                                    }

                                }
                            }                            
                        }
                    }
                    catch (Exception e)
                    {
                        // Any exception is logged and fails the check. For example, a null entry
                        // value makes ToString throw.
                        environment.LogErrorMessage(e.Message);
                        ret = false;
                    }
                }
            }

            return (ret);
        }
    }
}
