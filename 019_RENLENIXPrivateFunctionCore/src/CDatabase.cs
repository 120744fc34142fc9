using System;
using System.Reflection;
using System.IO;
using System.Collections;

using IXRIRIO.TurboDataSet;

using MIDETRA.DTM.PrivateFunctions;
using MIDETRA.DTM.Model.DataModel;

using LANTAVIA.Libraries.EventLog;
using LANTAVIA.Libraries.VirtDatabase;

namespace RENLENIX.PrivateFunction.Core
{
    /// <summary>
    /// Extenstion of TrendDatabase class, takes a datapool used as "In Memory Cache", useful for CF datagrid screens
    /// </summary>
    internal class CBufferedZenvitecDatabase : CZenvitecDatabase
    {
        private IDictionary m_DataPool;

        public CBufferedZenvitecDatabase(string aFileName, CVersionDesc aVersion, IDictionary aDataPool)
            : base(aFileName, aVersion, null)
        {
            m_DataPool = aDataPool;
        }

        /// <summary>
        /// Creates a data pool data key based on the associated XML filename: YYYYYY.xml => Subfolder\\YYYYYY.xml
        /// </summary>
        /// <param name="astrFilename">File name from which to create the key</param>
        /// <returns>The created key</returns>
        protected virtual string BuildDataPoolName(string astrFilename)
        {
            string strFolder = Path.GetDirectoryName(astrFilename);
            string strFilepart = Path.GetFileName(astrFilename);
            strFolder = Path.GetFileName(strFolder);  // extract the last subfolder

            return Path.Combine(strFolder, strFilepart);
        }

        /// <summary>
        /// Opens the dataset. Overwrites base method to support an in memory buffer
        /// </summary>
        /// <param name="aDataSet">The DataSet to be opended</param>
        /// <param name="astrFilename">The associated XML catalog file</param>
        /// <returns></returns>
        protected override bool OpenDataSet(CTurboDataSet aDataSet, string astrFilename)
        {
            if (m_DataPool != null)
            {
                string astrPoolName = BuildDataPoolName(astrFilename);
                if (m_DataPool.Contains(astrPoolName))
                {
                    try
                    {
                        StringReader getStr = new StringReader((string)m_DataPool[astrPoolName]);
                        aDataSet.readXml(getStr);

                        return true;
                    }
                    catch
                    { /* XML/XSD error, use original behaviour */ }
                }
            }

            // File on the disk
            return base.OpenDataSet(aDataSet, astrFilename);
        }

        /// <summary>
        /// Saves the dataset. Overwrites base method to support an in memory buffer
        /// </summary>
        /// <param name="aDataSet">The Dataset to be saved</param>
        /// <param name="astrFilename">The associated XML catalogfile</param>
        /// <returns></returns>
        protected override bool SaveDataSet(CTurboDataSet aDataSet, string astrFilename)
        {
            if (m_DataPool != null)
            {
                // Save to in memory data pool
                try
                {
                    string astrPoolName = BuildDataPoolName(astrFilename);
                    StringWriter setStr = new StringWriter();
                    aDataSet.saveXml(setStr);
                    m_DataPool[astrPoolName] = setStr.ToString();
                    return true;
                }
                catch
                { }

                return false;
            }
            else
                return base.SaveDataSet(aDataSet, astrFilename);
        }

        public IDictionary GetDataPool
        {
            get
            {
                return m_DataPool;
            }
        }
    }

    /// <summary>
    /// Summary description for CDatabase.
    /// </summary>
    public class CDatabase
    {
        private const string DATABASEFOLDER = "\\XMLData";

        private string m_RootPath = string.Empty;
        private CBufferedZenvitecDatabase m_Database = null;

        private CDatabase()
        {
        }

        public CDatabase(string aStrName, string aStrVersion, string aStrAppPath, IAppEnvironment a_env)
        {
            try
            {
                m_RootPath = aStrAppPath;

                // this is needed because this dut has the XMLData subdir path
                if (m_RootPath == string.Empty)
                {
                    m_RootPath = System.IO.Path.GetDirectoryName(
                                            Assembly.GetCallingAssembly().Location);
                }

                // develop mode does not have XMLData dir
                if (System.IO.Directory.Exists(m_RootPath + DATABASEFOLDER))
                {
                    m_RootPath += DATABASEFOLDER;
                }

                CVersionDesc catVersion = new CVersionDesc(
                    aStrVersion,
                    38,
                    128,
                    "");

                IDictionary dataPool = null;
                if (a_env != null)
                {
                    dataPool = (System.Collections.IDictionary)a_env.GetObjectFromToken("PrivateFunction.Core.PersistentData");
                }

                m_Database = new CBufferedZenvitecDatabase(m_RootPath + "\\" + aStrName, catVersion, dataPool);
            }
            catch (Exception ex)
            {
                CTraceLog.TraceErrorException(ex);
            }
        }

        public CZenvitecDatabase Database
        {
            get
            {
                return m_Database;
            }
        }

        public void OpenDatabase()
        {
            if (m_Database != null)
            {
                m_Database.Open();
            }
        }

        public void CloseDatabase()
        {
            if (m_Database != null)
            {
                m_Database.Close();
            }
        }
    }
}
