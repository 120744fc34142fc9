/*
 * CMirror puts a license check in front of mirror initialization when the model's data source is
 * the Zenvitec database, and passes every other source straight to the base class. ConfirmInit
 * reads the version table and the installed DTM's name and vendor, counts rows, and then runs
 * three license checks in a fixed order: licensor, licensee and editor. The first check that fails
 * logs the same dictionary text and stops initialization. The licensor and licensee come from the
 * CTransServer the mirror was built with, through ILicenseProvider. The class also maps logging
 * modes, supplies the project's dependency parser and clones itself for a new server.
 */
using System;
using System.Collections;

using LANTAVIA.Libraries.Core;
using LANTAVIA.Libraries.ProcessModel;
using LANTAVIA.Libraries.VirtDatabase;

using MIDETRA.DTM.DeviceDTM.Business;
using MIDETRA.DTM.FDT.Runtime;
using MIDETRA.DTM.Model.DataModel;

namespace RENLENIX.Core {
    public sealed class CMirror : CDtmMirror {

        #region construction and initialization

        public CMirror(CTransServer server)
            : base(server) {
        }

        /// <summary>
        /// Copy constructor used by Clone, which pairs the copied mirror state with the server that
        /// was passed in.
        /// </summary>
        public CMirror(CMirror mirror, CTransServer server, ICloneProvider cloneProvider)
            : base(mirror, server, cloneProvider) {
        }

        #endregion

        /// <summary>
        /// Adds up the row counts of every distinct table named in column colName of versionTable,
        /// opening each table once. For example, column values A, B, A, where A has 3 rows and B
        /// has 5, give 8. An empty version table gives 0, and the method returns -1 as soon as any
        /// named table fails to open.
        /// </summary>
        private int GetLimitCount(CZenvitecDatabase database, CZenvitecTable versionTable, string colName) {
            ArrayList tables = new ArrayList();
            int rowCount = 0;

            for (int nRow = 0; nRow < versionTable.RowCount; ++nRow) {
                string aTableName = versionTable.GetItemString(nRow, colName);
                // The list of names already seen keeps a table that is named in several rows from
                // being counted more than once.
                if (!tables.Contains(aTableName)) {
                    tables.Add(aTableName);
                    CZenvitecTable aTable = new CZenvitecTable();
                    if (!aTable.Open(database, aTableName)) {
                        return -1;
                    }
                    rowCount += aTable.RowCount;
                }
            }

            return rowCount;
        }

        protected override bool ConfirmInit(CProcessModelBase modelBase) {
            // Only the Zenvitec database source is license-checked; every other source skips all
            // the checks below.
            if (modelBase.DataSource != "Zenvitec Database") {
                return base.ConfirmInit(modelBase);
            }

            // Check license
            ILicenseProvider licenseProvider = null;
            try {
                // If m_Provider is not a CTransServer, this cast throws, and the exception message
                // is logged before initialization fails.
                licenseProvider = (CTransServer)m_Provider;

            } catch (Exception except) {
                m_DtmServerContext.LogErrorMessage(except.Message);
                return false;
            }

            // get the database
            CZenvitecDatabase database = GetZenvitecDatabase(modelBase);

            // get the version table
            CZenvitecVersionTable versionTable = new CZenvitecVersionTable();
            // A version table that cannot be opened, or DTM information that cannot be loaded,
            // fails initialization without logging a message.
            if (!versionTable.Open(database)) {
                return false;
            }

            // get the installed device dtm name
            CRTDtmInformation oDtmInstance = new CRTDtmInformation();
            if (!oDtmInstance.LoadDtmInformation(m_DtmServerContext.RTContext)) {
                return false;
            }

            // modify for license check
            string theDtmName = oDtmInstance.DtmName;
            string theLANTAVIA = "LANTAVIA GmbH";
            // When the installed DTM reports no vendor, the vendor falls back to the fixed string
            // above.
            string theDtmVendor = theLANTAVIA;
            if (oDtmInstance.DtmVendor != null) {
                theDtmVendor = oDtmInstance.DtmVendor;
            }

            // parameterCount is the number of version-table rows. The other two counts come from
            // GetLimitCount, so a -1 from it reaches the licensor check unchanged.
            int parameterCount = versionTable.RowCount;
            int functionCount = GetLimitCount(database, versionTable, "_PARAMETER");
            int taskCount = GetLimitCount(database, versionTable, "_FUNCTION");

            CTransServer aInterface = ((CTransServer)m_Provider);
            CAppEnvironment aEnvironment = (CAppEnvironment)Environment;

            CLicenseProvider licensor = licenseProvider.Licensor;
            // The licensor check uses the fixed vendor string rather than theDtmVendor, together
            // with the three counts.
            if (!licensor.Verify(aInterface, aEnvironment,
                                 theLANTAVIA, theDtmName, functionCount, taskCount, parameterCount))
            {
                m_DtmServerContext.LogErrorMessage(aInterface.GetAllDictonaryText("LicenseNotFoundDTMFailed"));
                return false;
            }

            CLicenseProvider licensee = licenseProvider.Licensee;
            // The licensee check is made against the vendor the installed DTM actually reports.
            if (!licensee.Verify(aInterface, aEnvironment,
                                 theDtmVendor, theDtmName)) {
                m_DtmServerContext.LogErrorMessage(aInterface.GetAllDictonaryText("LicenseNotFoundDTMFailed"));
                return false;

            }

            // The editor license is checked last, and only after both provider checks have passed.
            if (!CLicenseProvider.VerifyEditorLicense(aInterface, aEnvironment,
                                                      theDtmName, theDtmVendor)) {
                m_DtmServerContext.LogErrorMessage(aInterface.GetAllDictonaryText("LicenseNotFoundDTMFailed"));
                return false;
            }

            return base.ConfirmInit(modelBase);
        }

        /// <summary>
        /// eDoNotLog maps to lemOff and eLogErrors to lemLogErroneousAccess; any other value,
        /// including eLogAll, maps to lemLogAll.
        /// </summary>
        protected override CRTFdtContainerInterface.RTLogErrorsMode LogModeToRTLogErrorsMode(int nLoggingMode) {
            switch (nLoggingMode) {
                case (int)CZenvitecWatchDogProject.LoggingModes.eDoNotLog:
                    return CRTFdtContainerInterface.RTLogErrorsMode.lemOff;

                case (int)CZenvitecWatchDogProject.LoggingModes.eLogErrors:
                    return CRTFdtContainerInterface.RTLogErrorsMode.lemLogErroneousAccess;

                default:
                    // eLogAll or any remote verison
                    return CRTFdtContainerInterface.RTLogErrorsMode.lemLogAll;
            }
        }

        protected override CZenvitecDependParser CreateDependParser(CZenvitecModelDatabase aModelDatabase) {
            return new CDependParser(aModelDatabase, m_DependParseProvider, EventLog);
        }

        #region clone operation

        /// <summary>
        /// transProvider must be a CTransServer, or the cast throws InvalidCastException.
        /// </summary>
        public override CProcessMirror Clone(IProcessTransProvider transProvider, ICloneProvider cloneProvider) {
            return new CMirror(this, ((CTransServer)transProvider), cloneProvider);
        }

        #endregion
    }
}
