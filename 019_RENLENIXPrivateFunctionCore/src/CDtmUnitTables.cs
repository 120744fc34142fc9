/*
 * Keeps a list of unit tables, with one CXMLUnitTable per requested unit key, loaded from XML
 * files. The list is used for display strings, process-unit binding and same-table checks. Each
 * load first asks GetXMLUnitTable whether a table containing the key is already held, so a key is
 * loaded at most once per instance. Lookups walk the list in load order and use the first table
 * whose Find gives an index other than -1.
 */
using System;
using System.Reflection;
using System.Windows.Forms;

using LANTAVIA.Libraries.Core;
using LANTAVIA.Libraries.EventLog;
using LANTAVIA.Libraries.ProcessModel;

namespace RENLENIX.PrivateFunction.Core
{
    public class CDtmUnitTables
    {
        private const String UNIT_TABLES = "XMLUnitTables.xml";
        private const String DATABASEFOLDER = "\\XMLData";

        System.Collections.ArrayList m_UnitList;

        public CDtmUnitTables()
        {
            m_UnitList = new System.Collections.ArrayList();
        }

        public bool LoadUnitTable(string aStrAppPath, string strUnit)
        {
            bool bRet = false;

            string strPath = aStrAppPath;

            if (GetXMLUnitTable(strUnit) != null)
            {
                return true;
            }

            // this is needed because this dut has the XMLData subdir path
            if (strPath == string.Empty)
            {
                strPath =
                    System.IO.Path.GetDirectoryName(
                    Assembly.GetCallingAssembly().Location);
            }

            // An empty path falls back to the calling assembly's folder, and an XMLData subfolder
            // is used when present, so "App" with such a folder becomes
            // "App\XMLData\XMLUnitTables.xml".
            if (System.IO.Directory.Exists(strPath + DATABASEFOLDER))
            {
                strPath += DATABASEFOLDER;
            }

            try
            {
                string strTables = strPath + "\\" + UNIT_TABLES;

                CXMLUnitTable xmlUnitTable = new CXMLUnitTable();
                if (xmlUnitTable.LoadUnitTable(strTables, strUnit))
                {
                    m_UnitList.Add(xmlUnitTable);
                    bRet = true;
                }
            }
            catch (Exception ex)
            {
                // Only exceptions from the try block are caught; the caller gets false, just as
                // when the table's own LoadUnitTable returns false.
                CTraceLog.TraceErrorException(ex);
                return false;
            }
            return bRet;
        }
        /// <summary>
        /// Takes the complete file name as given and has no exception handler, so load errors reach
        /// the caller.
        /// </summary>
        public bool LoadUnitTable2(string aUnitTableFilename, string strUnit)
        {
            bool bRet = false;

            if (GetXMLUnitTable(strUnit) != null)
            {
                return true;
            }

            CXMLUnitTable xmlUnitTable = new CXMLUnitTable();

            if (xmlUnitTable.LoadUnitTable(aUnitTableFilename, strUnit))
            {
                m_UnitList.Add(xmlUnitTable);
                bRet = true;
            }

            return bRet;
        }

        public string GetComboListString(string strKey)
        {
            string strRet = string.Empty;

            CXMLUnitTable xmlTable = null;

            foreach (CXMLUnitTable iTable in m_UnitList)
            {
                if (iTable.Find(strKey) != -1)
                {
                    xmlTable = iTable;
                    break;
                }
            }

            if (xmlTable == null)
            {
                // A key held by no table yields the key followed by two bars, so "kg" gives
                // "kg||".
                return strKey + "||";
            }

            CProcessUnit objUnit = new CProcessUnit();
            objUnit.SetUnitTable(xmlTable);

            // Units of the found table are joined with "|" in table order, so three units give
            // "a|b|c"; a table with no units gives an empty string.
            for (int i = 0; i < xmlTable.Count; i++)
            {
                if (strRet.Length > 0)
                {
                    strRet += "|";
                }

                strRet += xmlTable.GetUnit(i);
            }

            return strRet;
        }

        /// <summary>
        /// Binds the caller's object to the first table containing strKey and sets strKey as its
        /// reference unit; with no such table it returns false and leaves the object unchanged.
        /// </summary>
        public bool GetProcessUnit(ref CProcessUnit objProcessUnit, string strKey)
        {
            string strRet = string.Empty;

            CXMLUnitTable xmlTable = null;

            foreach (CXMLUnitTable iTable in m_UnitList)
            {
                if (iTable.Find(strKey) != -1)
                {
                    xmlTable = iTable;
                    break;
                }
            }

            if (xmlTable == null)
            {
                return false;
            }

            objProcessUnit. SetUnitTable(xmlTable);
            objProcessUnit.SetRefUnit(strKey);

            return true;
        }

        public CXMLUnitTable GetXMLUnitTable(string strKey)
        {
            CXMLUnitTable xmlTable = null;

            foreach (CXMLUnitTable iTable in m_UnitList)
            {
                if (iTable.Find(strKey, false) != -1)
                {
                    xmlTable = iTable;
                    break;
                }
            }

            return xmlTable;
        }

        public bool IsSameBaseUnit(string strKey1, string strKey2)
        {
            // Identical keys count as the same base unit even if no table holds them.
            if (strKey1 == strKey2)
            {
                return true;
            }

            foreach (CXMLUnitTable iTable in m_UnitList)
            {
                // Only the first table containing strKey1 decides: the result is whether strKey2
                // is in that same table, and false if no table holds strKey1.
                if (iTable.Find(strKey1, true) != -1)
                {
                    if (iTable.Find(strKey2, true) != -1)
                    {
                        return true;
                    }
                    else
                    {
                        return false;
                    }
                }
            }

            return false;
        }
    }
}
