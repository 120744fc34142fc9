using System;
using RENLENIX.PrivateFunction.Core;
using LANTAVIA.Libraries.EventLog;
using MIDETRA.DTM.Model.DataModel;

/// <summary>
/// Klasse für die Archivimplementierung
/// </summary>
namespace RENLENIX.PrivateFunction.Archive
{
    /// <summary>
    /// Klasse (Reihenfolge der Member muss mit Tabelle übereinstimmen)
    /// </summary>
    public class CSettings
    {
        // Datenarray für die Einstellungsdaten
        private string[] m_SettingValues = null;

        // Datenarray für die Datenbank Daten
        private string[] m_SettingDBValues = null;

        // Delimiter für String bez. CSV
        public const string STRING_DELIMITER = ",";

        // Datatable, enthält alle Settings
        private CDataTable m_DataTable = null;

        /// <summary>
        /// Einstellungstypen
        /// </summary>
        public enum eSettingData
        {
            eId = 0,
            eDatabase,
            eColNames,
            eAppendUnit,
            eRecordImmediately
        };

        // Name der Datenbanktabelle
        private const string TABLENAME_SETTINGS = "_SETTINGS";

        // Headername für die Spalte mit dem Index
        private const string COLUMN_HEADERNAME = "Id";

        /// <summary>
        /// Privater Standardkonstruktor
        /// </summary>
        private CSettings()
        {
        }

        /// <summary>
        /// Konstruktor
        /// </summary>
        /// <param name="aTable"></param>
        public CSettings(CDataTable aTable)
        {
            m_DataTable = aTable;
            m_SettingValues = new string[Enum.GetValues(typeof(eSettingData)).Length];
        }

        /// <summary>
        /// Abruf der Datenbank
        /// </summary>
        /// <param name="aArchiveId">Archivtypen</param>
        /// <returns></returns>
        private CDBSetting GetDatabase(Int32 aArchiveId)
        {
            switch (aArchiveId)
            {
#pragma warning disable 0219
                case (int)CArchive.eArchive.eCVS:
                    CDBSettingCvs iresultCvs = new CDBSettingCvs();
                    return iresultCvs;

                case (int)CArchive.eArchive.eAccess:
                    CDBSettingAccess iresultAccess = new CDBSettingAccess();
                    return iresultAccess;

                case (int)CArchive.eArchive.eMySQL:
                    CDBSettingMySQL iresultMySQL = new CDBSettingMySQL();
                    return iresultMySQL;

                case (int)CArchive.eArchive.eOLEDB:
                    CDBSettingOLEDB iresultOLEDB = new CDBSettingOLEDB();
                    return iresultOLEDB;
                case (int)CArchive.eArchive.eXml:
                    break;
#pragma warning restore 0219
            }

            return null;
        }

        /// <summary>
        /// Abruf der Daten zu einer Id
        /// </summary>
        /// <param name="aId">Id</param>
        /// <returns></returns>
        public bool LoadSettings(Int32 aId)
        {
            m_DataTable.TableOpen(TABLENAME_SETTINGS);
            string[] values = m_DataTable.GetDataSelectEqual(aId, COLUMN_HEADERNAME);
            m_DataTable.TableClose();
            if (values == null)
            {
                string[] iarr = new string[Enum.GetValues(typeof(eSettingData)).Length];
                iarr[(int)eSettingData.eId] = aId.ToString();
                iarr[(int)eSettingData.eDatabase] = CArchive.eArchive.eCVS.ToString();
                iarr[(int)eSettingData.eColNames] = string.Empty;
                iarr[(int)eSettingData.eAppendUnit] = false.ToString();
                iarr[(int)eSettingData.eRecordImmediately] = false.ToString();
                values = iarr;
            }
            if (Enum.GetValues(typeof(eSettingData)).Length != values.Length)
                return false;
            m_SettingValues = values;
            return true;
        }

        /// <summary>
        /// Setting speichern
        /// </summary>
        public void SaveSettings(Int32 aId)
        {
            m_DataTable.TableOpen(TABLENAME_SETTINGS);
            m_DataTable.UpdateDataSelectEqual(m_SettingValues, (int)eSettingData.eId, COLUMN_HEADERNAME);
            m_DataTable.TableClose();

            CDBSetting database = GetDatabase(GetDatabaseId());
            if (database != null && m_SettingDBValues != null)
                database.SaveSettingValues(m_DataTable, m_SettingDBValues, aId);
        }

        /// <summary>
        /// Einstellung abrufen
        /// </summary>
        /// <param name="aId">Einstellungstyp</param>
        /// <returns>Einstellungsstring, wenn er ungültig ist: leerer String</returns>
        public string GetSettingParameter(Int32 aId)
        {
            if (m_SettingValues == null || aId >= m_SettingValues.Length)
                return string.Empty;
            return m_SettingValues[aId];
        }

        /// <summary>
        /// Einstellung festlegen
        /// </summary>
        /// <param name="aId">Einstellungstyp</param>
        /// <param name="aStrValue">Einstellung</param>
        public void SetSettingParameter(Int32 aId, string aStrValue)
        {
            if (m_SettingValues == null || aId >= m_SettingValues.Length)
                return;
            m_SettingValues[aId] = aStrValue;
        }

        /// <summary>
        /// Id des verwendeten Datenbanktyp
        /// </summary>
        public Int32 GetDatabaseId()
        {
            Int32 result = 0;
            if (m_SettingValues == null || m_SettingValues.Length != Enum.GetValues(typeof(eSettingData)).Length)
                return result;
            try
            {
                string strValue = m_SettingValues[(int)eSettingData.eDatabase];
                if (strValue != "")
                    result = Convert.ToInt16(strValue);
            }
            catch (Exception ex)
            {
                CTraceLog.TraceErrorException(ex);
                result = 0;
            }
            return result;
        }

        /// <summary>
        /// Einstellungsnummer
        /// </summary>
        /// <param name="aSettingId">Einstellungsnummer in Datenbank</param>
        /// <returns>true, wenn erfolgreich, sonst false</returns>
        public bool GetSettingId(out Int32 aSettingId)
        {
            aSettingId = 0;
            if (m_SettingValues == null)
                return false;
            if (m_SettingValues.Length <= 0)
                return false;
            string strValue = m_SettingValues[0];
            try
            {
                aSettingId = Convert.ToInt32(strValue);
                return true;
            }
            catch { return false; }
        }

        /// <summary>
        /// Abrufen der Parameter für Datenbankeinstellungen
        /// </summary>
        /// <param name="aArchiveId">Archivtypen-Id</param>
        /// <param name="aId">Id der Einstellungen</param>
        /// <returns></returns>
        public string[] LoadDatabaseSettings(Int32 aArchiveId, Int32 aId)
        {
            string[] setValues = null;
            CDBSetting database = GetDatabase(aArchiveId);
            if (database != null)
                setValues = database.LoadSettingValues(m_DataTable, aId);
            return setValues;
        }

        /// <summary>
        /// Abrufen eines Datenbankeinstellungsparameter
        /// </summary>
        /// <param name="aId">Parameter</param>
        /// <returns></returns>
        public string GetArchiveCtrlDBParameter(Int32 aId)
        {
            if (m_SettingDBValues == null || aId >= m_SettingDBValues.Length)
                return string.Empty;
            return m_SettingDBValues[aId];
        }

        /// <summary>
        /// Abrufen der Einstellungsdaten
        /// </summary>
        /// <returns>Einstellungsdaten</returns>
        public string[] GetArchiveCtrlDBParameters()
        {
            return m_SettingDBValues;
        }

        /// <summary>
        /// Einstellung festlegen
        /// </summary>
        /// <param name="aId">Einstellungstyp</param>
        /// <param name="aStrValue">Einstellung</param>
        public void SetArchiveCtrlDBParameter(Int32 aId, string aStrValue)
        {
            if (m_SettingDBValues == null || aId >= m_SettingDBValues.Length)
                return;
            m_SettingDBValues[aId] = aStrValue;
        }
        /// <summary>
        /// Einstellungen festlegen
        /// </summary>
        /// <param name="strValues">Einstellungen</param>
        public void SetArchiveCtrlDBParameters(string[] strValues)
        {
            m_SettingDBValues = strValues;
        }
    }

    #region DBCSVSetting

    /// <summary>
    /// Archiveinstellungsklasse (abstrakt)
    /// </summary>
    public abstract class CDBSetting
    {
        // Datenbank Id
        private Int32 m_DatabaseId;

        // Headername für die Spalte mit dem Index
        private const string COLUMN_HEADERNAME = "Id";

        /// <summary>
        /// Konstruktor
        /// </summary>
        public CDBSetting()
        {
            m_DatabaseId = -1;
        }

        /// <summary>
        /// Datenbank Id
        /// </summary>
        public Int32 DatabaseId
        {
            get { return m_DatabaseId; }
            set { m_DatabaseId = value; }
        }

        /// <summary>
        /// Abrufen der Daten
        /// </summary>
        /// <param name="aDataTable"></param>
        /// <param name="aStrTableName"></param>
        /// <param name="aId"></param>
        /// <returns></returns>
        protected string[] LoadSettings(CDataTable aDataTable, string aStrTableName, Int32 aId)
        {
            string[] valueList = null;
            if (aDataTable == null)
                return valueList;
            aDataTable.TableOpen(aStrTableName);
            valueList = aDataTable.GetDataSelectEqual(aId, COLUMN_HEADERNAME);
            aDataTable.TableClose();
            return valueList;
        }

        /// <summary>
        /// Setting speichern
        /// </summary>
        protected void SaveSettings(CDataTable aDataTable, string aStrTableName, string[] aStrList, Int32 aId)
        {
            if (aDataTable == null)
                return;
            aDataTable.TableOpen(aStrTableName);
            int colIndex = ((CZenvitecTable)aDataTable).GetColIndex(COLUMN_HEADERNAME);
            aDataTable.UpdateDataSelectEqual(aStrList, colIndex, COLUMN_HEADERNAME);
            aDataTable.TableClose();
        }

        /// <summary>
        /// Abrufen der Daten
        /// </summary>
        /// <param name="aDataTable"></param>
        /// <param name="aId"></param>
        /// <returns></returns>
        public abstract string[] LoadSettingValues(CDataTable aDataTable, Int32 aId);

        /// <summary>
        /// Setting speichern
        /// </summary>
        public abstract void SaveSettingValues(CDataTable aDataTable, string[] a_StrList, Int32 aId);

    };
    #endregion
    #region DBSettingCsv

    /// <summary>
    /// Csv-Datei Einstellungsklasse
    /// </summary>
    public class CDBSettingCvs : CDBSetting
    {
        // Die Strings für die Einstellung
        private string[] m_SettingList;

        /// <summary>
        /// Datenbankeinstellungstyp
        /// </summary>
        public enum eSettingCSVData
        {
            eId = 0,
            eArchivePath,
            eSeparator,
            eDecimalSymbol,
            eTimeFormat,
            eDateFormat,
            eAppend,
            eUserDefinedFormats,
        };

        // Name der Datenbanktabelle
        private const string TABLENAME = "_CSV";

        /// <summary>
        /// Konstruktor
        /// </summary>
        public CDBSettingCvs()
        {
            m_SettingList = new string[Enum.GetValues(typeof(eSettingCSVData)).Length];
            DatabaseId = (int)CArchive.eArchive.eCVS;
        }

        /// <summary>
        /// Abrufen der Einstellungsdaten
        /// </summary>
        /// <param name="aDataTable">Datatable mit den Daten</param>
        /// <param name="aId">Index der Daten</param>
        public override string[] LoadSettingValues(CDataTable aDataTable, Int32 aId)
        {
            m_SettingList = LoadSettings(aDataTable, TABLENAME, aId);

            // Ist noch nichts in der DB gespeichert:
            if (m_SettingList == null)
            {
                string[] list = new string[Enum.GetValues(typeof(eSettingCSVData)).Length];
                list[(int)eSettingCSVData.eId] = aId.ToString();
                list[(int)eSettingCSVData.eAppend] = "false";
                list[(int)eSettingCSVData.eArchivePath] = string.Empty;
                list[(int)eSettingCSVData.eDateFormat] = "dd:MM:yyyy";
                list[(int)eSettingCSVData.eDecimalSymbol] = ",";
                list[(int)eSettingCSVData.eSeparator] = ";";
                list[(int)eSettingCSVData.eTimeFormat] = "HH:mm:ss";
                list[(int)eSettingCSVData.eUserDefinedFormats] = "True";
                m_SettingList = list;
            }
            return m_SettingList;
        }

        /// <summary>
        /// Setting speichern
        /// </summary>
        public override void SaveSettingValues(CDataTable aDataTable, string[] a_StrList, Int32 aId)
        {
            if (a_StrList.Length > 0)
                a_StrList[0] = aId.ToString();
            SaveSettings(aDataTable, TABLENAME, a_StrList, aId);
        }

    }
    #endregion

    #region DBSettingAccess
    /// <summary>
    /// Datenbank Einstellungsklasse
    /// </summary>
    public class CDBSettingAccess : CDBSetting
    {
        // Die Strings für die Einstellung
        private string[] m_SettingList;

        /// <summary>
        /// Datenbankeinstellungstyp
        /// </summary>
        public enum eSettingAccessData
        {
            eId = 0,
            eProvider,
            eDatabasePath,
            eTableName,
            eUserId,
            ePassword
        };

        // Name der Datenbanktabelle
        private const string TABLENAME = "_ACCESS";

        /// <summary>
        /// Konstruktor
        /// </summary>
        public CDBSettingAccess()
        {
            m_SettingList = new string[Enum.GetValues(typeof(eSettingAccessData)).Length];
            DatabaseId = (int)CArchive.eArchive.eAccess;
        }

        /// <summary>
        /// Abrufen der Einstellungsdaten
        /// </summary>
        /// <param name="aDataTable">Datatable mit den Daten</param>
        /// <param name="aId">Index der Daten</param>
        public override string[] LoadSettingValues(CDataTable aDataTable, Int32 aId)
        {
            m_SettingList = LoadSettings(aDataTable, TABLENAME, aId);

            // Ist noch nichts in der DB gespeichert:
            if (m_SettingList == null)
            {
                string[] list = new string[Enum.GetValues(typeof(eSettingAccessData)).Length];
                list[(int)eSettingAccessData.eId] = aId.ToString();
                list[(int)eSettingAccessData.eProvider] = "Microsoft.Jet.OLEDB.4.0";
                m_SettingList = list;
            }
            return m_SettingList;
        }

        /// <summary>
        /// Setting speichern
        /// </summary>
        public override void SaveSettingValues(CDataTable aDataTable, string[] a_StrList, Int32 aId)
        {
            if (a_StrList.Length > 0)
                a_StrList[0] = aId.ToString();
            SaveSettings(aDataTable, TABLENAME, a_StrList, aId);
        }

    }
    #endregion

    #region DBSettingMySQL
    /// <summary>
    /// Datenbank Einstellungsklasse
    /// </summary>
    public class CDBSettingMySQL : CDBSetting
    {
        // Die Strings für die Einstellung
        private string[] m_SettingList;

        /// <summary>
        /// Datenbankeinstellungstyp
        /// </summary>
        public enum eSettingMySQLData
        {
            eId = 0,
            eProvider,
            eDatabase,
            eServer,
            eTableName,
            eUserId,
            ePassword
        };

        // Name der Datenbanktabelle
        private const string TABLENAME = "_MYSQL";

        /// <summary>
        /// Konstruktor
        /// </summary>
        public CDBSettingMySQL()
        {
            m_SettingList = new string[Enum.GetValues(typeof(eSettingMySQLData)).Length];
            DatabaseId = (int)CArchive.eArchive.eMySQL;
        }

        /// <summary>
        /// Abrufen der Einstellungsdaten
        /// </summary>
        /// <param name="aDataTable">Datatable mit den Daten</param>
        /// <param name="aId">Index der Daten</param>
        public override string[] LoadSettingValues(CDataTable aDataTable, Int32 aId)
        {
            m_SettingList = LoadSettings(aDataTable, TABLENAME, aId);

            // Ist noch nichts in der DB gespeichert:
            if (m_SettingList == null)
            {
                string[] list = new string[Enum.GetValues(typeof(eSettingMySQLData)).Length];
                list[(int)eSettingMySQLData.eId] = aId.ToString();
                list[(int)eSettingMySQLData.eProvider] = "SQLOLEDB";
                m_SettingList = list;
            }
            return m_SettingList;
        }

        /// <summary>
        /// Setting speichern
        /// </summary>
        public override void SaveSettingValues(CDataTable aDataTable, string[] a_StrList, Int32 aId)
        {
            if (a_StrList.Length > 0)
                a_StrList[0] = aId.ToString();
            SaveSettings(aDataTable, TABLENAME, a_StrList, aId);
        }
    }
    #endregion

    #region DBSettingOLEDB
    /// <summary>
    /// Datenbank Einstellungsklasse
    /// </summary>
    public class CDBSettingOLEDB : CDBSetting
    {
        // Die Strings für die Einstellung
        private string[] m_SettingList;

        /// <summary>
        /// Datenbankeinstellungstyp
        /// </summary>
        public enum eSettingOLEDBData
        {
            eId = 0,
            eConString,
            eSource
        };

        // Name der Datenbanktabelle
        private const string TABLENAME = "_OLEDB";

        /// <summary>
        /// Konstruktor
        /// </summary>
        public CDBSettingOLEDB()
        {
            m_SettingList = new string[Enum.GetValues(typeof(eSettingOLEDBData)).Length];
            DatabaseId = (int)CArchive.eArchive.eOLEDB;
        }

        /// <summary>
        /// Abrufen der Einstellungsdaten
        /// </summary>
        /// <param name="aDataTable">Datatable mit den Daten</param>
        /// <param name="aId">Index der Daten</param>
        public override string[] LoadSettingValues(CDataTable aDataTable, Int32 aId)
        {
            m_SettingList = LoadSettings(aDataTable, TABLENAME, aId);

            // Ist noch nichts in der DB gespeichert:
            if (m_SettingList == null)
            {
                string[] list = new string[Enum.GetValues(typeof(eSettingOLEDBData)).Length];
                list[(int)eSettingOLEDBData.eId] = aId.ToString();
                list[(int)eSettingOLEDBData.eConString] = "Provider=;Data Source=;Initial Catalog=;User Id=;Password=";
                m_SettingList = list;
            }
            return m_SettingList;
        }

        /// <summary>
        /// Setting speichern
        /// </summary>
        public override void SaveSettingValues(CDataTable aDataTable, string[] a_StrList, Int32 aId)
        {
            if (a_StrList.Length > 0)
                a_StrList[0] = aId.ToString();
            SaveSettings(aDataTable, TABLENAME, a_StrList, aId);
        }

    }
    #endregion

    /// <summary>
    /// Delegate für Änderungen an der Archivdatei
    /// </summary>
    /// <returns></returns>
    public delegate bool DelegateOnArchiveFileChanged();
}
