/*
 * Checks the signatures of a DTM's XML data according to a requested signing source. Files checks
 * signed files under the application path against a public-key file, Resources reads the signed
 * satellite data for the DTM type, and Both requires both checks to pass. None passes without
 * checking.
 */
using System;

using LANTAVIA.Libraries.Core;
using LANTAVIA.Libraries.Signature;

using MIDETRA.DTM.Model.DataModel;
using MIDETRA.DTM.DeviceDTM.Business;
using MIDETRA.DTM.FDT.Runtime;
using MIDETRA.DTM.Remoting;
using MIDETRA.DTM.Model.DataServer;

namespace RENLENIX.Core {
    class CSignedDataModelProvider {
        private const string cSignedFiles = "SignedFiles.xml";
        private const string cPublicKey = "PublicKey.xml";
        private const string cNamespace = "XmlData";

        public enum eSignSource { None, Files, Resources, Both };

        public CSignedDataModelProvider() {
        }

        public bool Verify(Type dtmType, string appPath, string xmlPath, eSignSource right, string assemblyVersion) {
            if (right == eSignSource.None) {
                return true;
            }

            // The file check signs against the caller's assembly version; the resource check below
            // uses its own fixed version string and namespace.
            if (right == eSignSource.Both || right == eSignSource.Files) {
                CSateliteInfo fileInfo = new CSateliteInfo(dtmType, string.Empty, assemblyVersion);
                CXmlSignedFileProvider fileProvider = new CXmlSignedFileProvider();

                if (!fileProvider.Verify(appPath, cSignedFiles, fileInfo, cPublicKey)) {
                    return false;
                }
            }

            if (right == eSignSource.Both || right == eSignSource.Resources) {
                CSateliteInfo xmlInfo = new CSateliteInfo(dtmType, cNamespace, "0.9.0.11");
                CXmlSignedFileSatelite xmlReader = new CXmlSignedFileSatelite();

                // A failed read of the signed resource data counts as a failed verification.
                if (!xmlReader.Read(xmlInfo, xmlPath)) {
                    return false;
                }
            }

            return true;
        }

        /// <summary>
        /// Parses right without regard to case, so "files" selects Files. An unknown, empty or null
        /// value throws inside the try, the exception is swallowed and the method returns false.
        /// </summary>
        public bool Verify(Type dtmType, string appPath, string xmlPath, string right, string assemblyVersion) {
            try {
                eSignSource theRight = (eSignSource)Enum.Parse(typeof(eSignSource), right, true);
                return Verify(dtmType, appPath, xmlPath, theRight, assemblyVersion);

            } catch (Exception) {
            }

            return false;
        }
    }
}
