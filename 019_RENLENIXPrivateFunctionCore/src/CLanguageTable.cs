/*
 * Looks up translated texts by reference key in a per-language table of the model database and
 * applies them to Windows Forms controls. SetLanguage must run before any lookup, since it opens
 * the table that GetDictionaryText reads. GetDictText bundles that whole sequence for a single
 * key.
 */
using System;

using IXRIRIO.TurboDataSet;
using MIDETRA.DTM.PrivateFunctions;
using MIDETRA.DTM.Model.DataModel;

using LANTAVIA.Libraries.EventLog;
using LANTAVIA.Libraries.VirtDatabase;

namespace RENLENIX.PrivateFunction.Core
{
    /// <summary>
    /// Summary description for CLanguageTable.
    /// </summary>
    public class CLanguageTable : CZenvitecLanguageTable
    {
        private CZenvitecDatabase m_Database = null;
        private string m_FileName = string.Empty;

        public CLanguageTable(CDatabase aTrendDatabase, string aStrTableFileName)
        {
            m_Database = aTrendDatabase.Database;
            m_FileName = aStrTableFileName;
        }

        #region DataBase Access functions

        public string GetDictionaryText(string refString)
        {
            return GetRefName(refString);
        }

        public void CloseDB()
        {
            if (IsOpen)
                Close();
        }

        /// <summary>
        /// Any open table is closed first, and the database is opened only for as long as it takes
        /// to open the new table.
        /// </summary>
        public void SetLanguage(String aId)
        {
            if (IsOpen)
                Close();

            m_Database.Open();

            if (m_Database.IsOpen)
            {
                // The table name is the prefix plus the id, so "DTMDataModel_" and "en" give
                // "DTMDataModel_en".
                string strTableName = m_FileName + aId;

                Open(m_Database, strTableName, aId);
            }

            m_Database.Close();
        }
        public void TranslateControls(System.Windows.Forms.Control.ControlCollection aCtrls)
        {
            foreach (System.Windows.Forms.Control ctrl in aCtrls)
            {
                if (ctrl is System.Windows.Forms.Label
                    || ctrl is System.Windows.Forms.Button
                    || ctrl is System.Windows.Forms.GroupBox
                    || ctrl is System.Windows.Forms.RadioButton)
                {
                    String strRefString = ctrl.Name;

                    String strText = GetDictionaryText(strRefString);

                    // A result equal to "?" followed by the control name is treated as a miss and
                    // leaves the control's text unchanged.
                    if (strText != "?" + strRefString)
                    {
                        ctrl.Text = strText;
                    }
                }

                // Children are visited for every control, translated or not, so labels inside
                // panels or group boxes are reached.
                TranslateControls(ctrl.Controls);
            }
        }



        public static string GetDictText
            (
            string aDictionaryKey,
            string aAppPath,
            string aLanguageId
            )
        {
            string strRet = "";

            string dataModel = "DTMDataModel.xml";
            string strTableFileName = "DTMDataModel_";

            string strDictText = string.Empty;

            // With a null environment CDatabase uses no in-memory pool, so the data model file is
            // read from disk; the version is an empty string.
            CDatabase trendDatabase = new CDatabase(  dataModel,
                                                      strRet,
                                                      aAppPath,
                                                      null );
            trendDatabase.OpenDatabase();

            CDataTable languageDataTable = new CDataTable(trendDatabase);

            CLanguageTable langHelper = new CLanguageTable(trendDatabase, strTableFileName);

            langHelper.SetLanguage(aLanguageId);
            strDictText = langHelper.GetDictionaryText(aDictionaryKey);

            trendDatabase.CloseDatabase();
            return strDictText;
        }

        #endregion Database Access functions
    }

}
