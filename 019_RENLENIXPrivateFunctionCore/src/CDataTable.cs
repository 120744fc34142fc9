/*
 * Reads and writes rows of one named table in the database object held by a CDatabase, matching
 * rows through select conditions. TableOpen must come first: while the table is closed, GetData
 * returns null and UpdateData does nothing. The Select helpers build an equality or two-column AND
 * condition and hand it to GetData or UpdateData, which both use the first index Find returns.
 * Errors are logged through CTraceLog and never rethrown.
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
    /// Summary description for CDataTable.
    /// </summary>
    public class CDataTable : CZenvitecTable
    {
        private CZenvitecDatabase m_Database = null;

        private CDataTable() { }

        public CDataTable(CDatabase aTrendDatabase)
        {
            // Keeps the database object that the CDatabase exposes, so opening, closing and saving
            // here act on that shared instance.
            m_Database = aTrendDatabase.Database;
        }

        #region DataBase Access functions

        // general functions which are used in the translation process
        public string[] GetData(CSelectCondition condition)
        {
            // get the row
            string[] strRow = null;
            if (!IsOpen)
                return strRow;

            try
            {
                int iRet = Find(condition);
                // A negative index means no row matched; the result then stays null, just as for a
                // closed table or a logged exception.
                if (iRet >= 0)   // the table is found
                {
                    strRow = GetRow(iRet);
                }
            }
            catch (Exception ex)
            {
                CTraceLog.TraceErrorException(ex);
            }

            return strRow;
        }

        public void UpdateData(CSelectCondition condition, string[] strValues)
        {
            if (!IsOpen)
                return;

            try
            {
                int iRet = Find(condition);
                if (iRet >= 0)   // the table is found
                {
                    // set the data
                    for (int i = 0; i < strValues.Length; i++)
                    {
                        // Columns are written by position, so only the first strValues.Length
                        // columns of the matched row change.
                        SetItemString(iRet, i, strValues[i]);
                    }
                }
                else // add a new row
                {
                    AddRow(strValues);
                }
                // Runs after both the overwrite and the append, and saves through the database
                // rather than through this table alone.
                TableSave();
            }
            catch (Exception ex)
            {
                CTraceLog.TraceErrorException(ex);
            }
        }

        public void TableOpen(string aStrTableName)
        {
            m_Database.Open();

            if (!m_Database.IsOpen)
                return;

            // A second TableOpen calls the database Open again but leaves an already open table as
            // it is.
            if (!IsOpen)
                Open(m_Database, aStrTableName);
        }

        public void TableClose()
        {
            if (!m_Database.IsOpen)
                return;

            // The table is closed before its database; nothing happens at all if the database is
            // already closed.
            if (IsOpen)
                Close();

            m_Database.Close();
        }

        public void TableSave()
        {
            m_Database.Save();
        }

        // general functions which are used in the translation process
        public string[] GetDataSelectEqual(int aId, string aStrSelect)
        {
            try
            {
                // The integer key is compared as text, so id 42 matches a column value of "42".
                CSelectEqual selectId = new CSelectEqual(aStrSelect, aId.ToString());
                return GetData(selectId);
            }
            catch (Exception ex)
            {
                CTraceLog.TraceErrorException(ex);
            }

            return null;
        }

        public string[] GetDataSelectAnd(int aId, string aStrId, int aId1, string aStrId1)
        {
            try
            {
                CSelectCondition selectCond = new CSelectAnd(
                    new CSelectEqual(aStrId, aId.ToString()),
                    new CSelectEqual(aStrId1, aId1.ToString()));

                return GetData(selectCond);
            }
            catch (Exception ex)
            {
                CTraceLog.TraceErrorException(ex);
            }

            return null;
        }

        public void UpdateDataSelectEqual(string[] strValues, int aValSelect, string aStrColumn)
        {
            try
            {
                // The key is taken from the row itself: with strValues {"7","abc"}, aValSelect 0
                // and column "Id", the row whose Id is "7" is overwritten, or else the array is
                // added as a new row.
                CSelectCondition selectId = new CSelectEqual(aStrColumn, strValues[aValSelect]);
                UpdateData(selectId, strValues);
            }
            catch (Exception ex)
            {
                CTraceLog.TraceErrorException(ex);
            }
        }

        public void UpdateDataSelectAnd(string[] strValues, int aValSelect, string aStrColumn,
                                int aValSelect1, string aStrColumn1)
        {
            try
            {
                CSelectCondition selectCond = new CSelectAnd(
                    new CSelectEqual(aStrColumn, strValues[aValSelect]),
                    new CSelectEqual(aStrColumn1, strValues[aValSelect1]));

                UpdateData(selectCond, strValues);
            }
            catch (Exception ex)
            {
                CTraceLog.TraceErrorException(ex);
            }
        }

        #endregion
    }

}
