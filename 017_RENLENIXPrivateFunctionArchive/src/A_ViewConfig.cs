/*
 * Writes rows of string values to one of three targets chosen by subclass: a delimited text file,
 * a database file reached over OLE DB, or a MySQL database. A caller first configures an archive
 * with SetParameters, SetTableHeader and SetFieldTyp. It then calls PrepareToWrite once to create
 * or check the file or table, and SaveList once per row. PrepareParameters can rewrite a row in
 * place before it is saved. The abstract base holds the SQL text builders, the OLE DB table lookup
 * and the error reporting, which turns language keys into text through the table given to
 * SetLanguage and hands it to the SendErrorMessage and SendShowMessage events.
 */
namespace RENLENIX.PrivateFunction.Archive
{
	using System;
	using System.Globalization;
	using System.IO;
	using System.Data.OleDb;
	using System.Data;
	using System.Text;
	
	using ADOX;
	using MySql.Data.MySqlClient;

    using C1.Win.C1FlexGrid;

    using RENLENIX.PrivateFunction.Core;

    using MIDETRA.DTM.Model.DataModel;

    using LANTAVIA.Libraries.EventLog;

    /// <summary>
    /// Base of the archive writers; subclasses supply the target-specific setup and row writing,
    /// and reuse the SQL builders here with their own QuoteName.
    /// </summary>
    public abstract class CArchive
	{
		protected const string SQL_TABLEEXISTS = "SELECT name FROM dbo.sysobjects WHERE Type ='U'";
		/// <summary>
		/// SQL Server catalogue query listing the column names of the user table whose name is
		/// formatted in at {0}.
		/// </summary>
		protected const string SQL_GETCOLUMNS = "SELECT name FROM syscolumns WHERE id=(select id from sysobjects where type='u' and name='{0}')";
		/// <summary>
		/// Format templates: {0} takes the table name as given, {1} the column list or definitions,
		/// {2} the value list.
		/// </summary>
		protected const string SQL_CREATETABLE= "CREATE TABLE {0} ({1});";
		protected const string SQL_INSERTTABLE = "INSERT INTO {0} ({1}) VALUES ({2})";
		
		/// <summary>
		/// Each value is an index into languageErrorKeys, so the order here must match that array.
		/// </summary>
		public enum eErrorMessage { eErrCaption = 0, eErrTable, eErrTableOpen, eErrConnection, eErrHeader, eErrFile };
		/// <summary>
		/// Several members are aliases with the same value; eCsv, eMDB and eOLEDB read as 0, 1 and
		/// 3 respectively.
		/// </summary>
		public enum eArchive  { eCVS = 0, eAccess = 1, eMySQL = 2, eOleDB = 3, eXml = 4, eCsv = eCVS, eMDB = eAccess, eOLEDB = eOleDB, OleDB = eOleDB };
		
		/// <summary>
		/// Stays -1 until a subclass constructor assigns its eArchive value.
		/// </summary>
		private int m_ArchiveId = -1;
		private CLanguageTable m_LanguageTable = null;
        /// <summary>
        /// Read by CArchiveCvs.PrepareParameters: when true, the first column is treated as a
        /// number instead of a date-time.
        /// </summary>
        private bool m_bXYCurve = false;
		
		
		/// <summary>
		/// Language keys at the positions given by eErrorMessage; a new message needs an entry here
		/// and an enum member at the same index.
		/// </summary>
		private string[] languageErrorKeys = new string[]
        {
            "GuiArchiveErrorCaption", 
            "GuiArchiveErrorTable", 
            "GuiArchiveErrorTableOpen", 
            "GuiArchiveErrorConnection", 
            "GuiArchiveErrorHeader", 
            "GuiArchiveErrorFileNotExists"
        };
		
		// Event Declaration
		public delegate void SendErrorMessageDelegate(string aStrErrMessage, string aStringCaption);
		/// <summary>
		/// Raised by both ErrorMessage overloads without a null check, so a handler must be
		/// attached before any failure path can run.
		/// </summary>
		public event SendErrorMessageDelegate SendErrorMessage;

		public delegate System.Windows.Forms.DialogResult SendShowMessageDelegate(string aStrMessage);
		/// <summary>
		/// Returns the user's answer; CArchiveCvs treats only No as a refusal to overwrite.
		/// </summary>
		public event SendShowMessageDelegate SendShowMessage;

		public CArchive()
		{
			m_ArchiveId = -1;
            m_bXYCurve = false;
		}

		// Read-Write Properties
		public int ArchiveId 
		{ 
			get { return m_ArchiveId; }
			set {m_ArchiveId = value; }
		}
        
        public bool XYCurve
        { 
            get { return m_bXYCurve; }
            set { m_bXYCurve = value; }
        }
		
		// static methods
		public static string ExpandEnvironmentVariables(string aPath)
		{
			// System variables are expanded first; an undefined %MyDocuments% survives that pass
			// unchanged and is then replaced by the Personal folder, so "%MyDocuments%\log.csv"
			// becomes "<Documents>\log.csv". The replacement is case-sensitive.
			string strReturn = System.Environment.ExpandEnvironmentVariables(aPath);
			int iPos = strReturn.IndexOf("%MyDocuments%");
			if (iPos >= 0)
			{
				// correct path, if value doesn´t exit
				string strMyDocuments =System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal);
				strReturn = strReturn.Replace("%MyDocuments%", strMyDocuments);
			}

			return strReturn;
		}
		
		// Mehtods
		private string MakeSQLInsertValueString(string[] aStrValueList)
		{
			// Wraps each value in single quotes and joins them with commas: {"1","a"} gives
			// "'1','a'", and an empty array gives an empty string.
			string strReturn = string.Empty;
			for (int i = 0; i < aStrValueList.Length; i++)
			{
				if (i > 0) strReturn += ",";
				strReturn += "'" + aStrValueList[i] + "'";
			}
			return strReturn;
		}
		
		/// <summary>
		/// Goes through QuoteName so the subclass dialect applies: {"A","B"} gives "[A],[B]" in the
		/// base and "`A`,`B`" in CArchiveMySQL.
		/// </summary>
		private string MakeSQLInsertHeaderString(string[] aStrHeaderList)
		{
			string strReturn = string.Empty;
			
			for (int i = 0; i < aStrHeaderList.Length; i++)
			{
				if (i > 0) strReturn += ",";
				strReturn += QuoteName(aStrHeaderList[i]);
			}
			
			return strReturn;
		}
		
		
		//**************************************************************************************
		//
		//		Send-Methods
		//
		//**************************************************************************************

		protected void ErrorMessage(int aErrMessage)
		{
			// The int is used directly as an array index, so it must be a value of eErrorMessage
			// (0 to 5); the caption always comes from the eErrCaption key. SetLanguage must have
			// been called first.
			SendErrorMessage(m_LanguageTable.GetRefName(languageErrorKeys[aErrMessage]),
				m_LanguageTable.GetRefName(languageErrorKeys[(int)eErrorMessage.eErrCaption]));
		}

		/// <summary>
		/// The text is passed through as it is, which suits exception messages; only the caption is
		/// translated.
		/// </summary>
		protected void ErrorMessage(string aStrErrMessage)
		{
			SendErrorMessage(aStrErrMessage, m_LanguageTable.GetRefName(languageErrorKeys[(int)eErrorMessage.eErrCaption]));
		}

		/// <summary>
		/// The key is translated and the user's answer is passed back to the caller.
		/// </summary>
		protected System.Windows.Forms.DialogResult ShowMessage(string aShowMessageKey)
		{
			return SendShowMessage(m_LanguageTable.GetRefName(aShowMessageKey));
		}


        /// <summary>
        /// The translated text is a format string whose {0} is filled with arg0.
        /// </summary>
        protected System.Windows.Forms.DialogResult ShowMessage(string aShowMessageKey, object arg0)
        {
            return SendShowMessage(String.Format(m_LanguageTable.GetRefName(aShowMessageKey), arg0));
        }


        //**************************************************************************************
        //
        //		Abstract-Methods
        //
        //**************************************************************************************
        
        public abstract bool PrepareToWrite();
		

		/// <summary>
		/// Writes one row; each subclass expects the row to line up with the header it was given.
		/// </summary>
		public abstract bool SaveList(string[] a_strParamList);

		

        public abstract bool SetParameters(string[] a_strParameterList);

        /// <summary>
        /// The row array is rewritten in place; CArchiveAccess and CArchiveMySQL leave it
        /// untouched.
        /// </summary>
        public abstract void PrepareParameters(ref string[] a_strParameterList, string[] a_strSettings);
		
		public abstract bool SetTableHeader(string[] a_strParameterList);

		public abstract bool SetFieldTyp(string[] a_strParameterList);
		
		
		/// <summary>
		/// Example: table "T", headers {"A","B"} and values {"1","x"} give "INSERT INTO T ([A],[B])
		/// VALUES ('1','x')"; the table name is not quoted.
		/// </summary>
		protected string MakeSQLInsertString(string aStrTableName, string[] aStrHeaderList, string[] aStrValueList)
		{
			string strHeader = MakeSQLInsertHeaderString(aStrHeaderList);
			string strValues = MakeSQLInsertValueString(aStrValueList);

			return string.Format(SQL_INSERTTABLE,aStrTableName, strHeader, strValues);
		}
		
		protected string MakeSQLInsertParameterString(string aStrTableName, string[] aStrHeaderList, string[] aStrParameterNames)
		{
			string strHeader = MakeSQLInsertHeaderString(aStrHeaderList);
			string strValues = string.Join(",", aStrParameterNames);

			return string.Format(SQL_INSERTTABLE, aStrTableName, strHeader, strValues);
		}
		
		/// <summary>
		/// Column definitions are built only when header and type counts match; otherwise the
		/// column list stays empty. Example: {"Time","V1"} with {"DATETIME","DOUBLE"} gives "CREATE
		/// TABLE T ( [Time] DATETIME, [V1] DOUBLE);".
		/// </summary>
		protected string MakeSQLCreateTableString(string aStrTableName, string[] aStrHeader, string[] aStrTypes)
		{
			string strHeaderList = string.Empty;
			if (aStrHeader.Length == aStrTypes.Length)
			{
				for (int i = 0; i < aStrHeader.Length; i++)
				{
					if (i > 0) strHeaderList += ",";
					strHeaderList += " " + QuoteName(aStrHeader[i]) + " " + aStrTypes[i];
				}
			}
			
			return string.Format(SQL_CREATETABLE, aStrTableName, strHeaderList);
		}
		
		// a column name as identifier of the SQL dialect: [name] for Access and SQL Server
		protected virtual string QuoteName(string aStrName)
		{
			// Inner brackets are not escaped here; CArchiveAccess.SetTableHeader replaces them
			// with parentheses beforehand.
			return "[" + aStrName + "]";
		}

		// copy-Methods
		protected bool CheckStringInArray(string aStrValue, string[] aStrArray)
		{
			// Linear scan with exact, case-sensitive string equality; an empty array yields false.
			bool bFound = false;
			foreach(string aStrCheckValue in aStrArray)
			{
				if (aStrCheckValue == aStrValue)
				{
					bFound = true;
					break;
				}
			}
			return bFound;
		}

		/// <summary>
		/// Must be called before any error or dialog path, since ErrorMessage and ShowMessage
		/// dereference the table.
		/// </summary>
		public void SetLanguage(CLanguageTable aLanguageTable)
		{
			m_LanguageTable =  aLanguageTable;
		}

		
		/// <summary>
		/// Opens a new OLE DB connection from aStrCon and compares each base table name to
		/// aStrTable exactly. Any exception, including a failed Open, is logged and reported as
		/// "not existing".
		/// </summary>
		public bool IsTableExists(string aStrCon, string aStrTable)
		{
			bool bReturn = false;
			OleDbConnection Connection = new OleDbConnection(aStrCon);
				
				try
				{
					Connection.Open();
					// Restrictions are catalog, schema, table name and table type; only the type
					// is set, so views and system tables are left out and the name match happens
					// in the loop.
					DataTable dt = Connection.GetOleDbSchemaTable(OleDbSchemaGuid.Tables, new object[] { null, null, null, "TABLE" });
					foreach(DataRow row in dt.Rows)            
					{
						if (row["TABLE_NAME"].ToString() == aStrTable)
						{
							bReturn = true;
							break;
						}
					}
					Connection.Close();
				}

				catch (Exception e)
			{
                CTraceLog.TraceErrorException(e);
				return bReturn;
			}
			return bReturn;
		}


		/// <summary>
		/// Appends an increasing bracketed number until no table has that name: if "Data" and
		/// "Data[1]" exist, the result is "Data[2]". Since a failed lookup counts as missing, an
		/// unreachable database returns aStrTable unchanged.
		/// </summary>
		public string GetNextTableName(string aStrCon, string aStrTable)
		{
			string strReturn = aStrTable;
			int iNumber = 1;
			while (IsTableExists(aStrCon, strReturn))
			{
				strReturn = aStrTable + "[" + iNumber.ToString() + "]";
				iNumber++;
			}
			return strReturn;
		}
	}

	/// <summary>
	/// Writes each row as one line of fields joined by Separator, with the header as the first line
	/// of a new file.
	/// </summary>
	public class CArchiveCvs : CArchive
	{
		/// <summary>
		/// Positions in the settings array; SetParameters needs at least as many entries as there
		/// are members, eight.
		/// </summary>
		public enum eSettingData { eId = 0, eArchive, eSeparator, eDecimalSymbol, eTimeFormat, eDateFormat,  eAppend, eUserDefinedFormats};

		private string m_Separator = string.Empty;
		private string m_TimeFormat = string.Empty;
		private string m_DateFormat = string.Empty;
		private string m_FileName = string.Empty;
		private bool m_Append = false;
		/// <summary>
		/// Written as the first line whenever PrepareToWrite creates or truncates the file.
		/// </summary>
		private string[] m_Header = null;

		/// <summary>
		/// 0 is the value of eArchive.eCVS.
		/// </summary>
		public CArchiveCvs(bool aXYCurve)
		{
            ArchiveId = 0;
            XYCurve = aXYCurve;
        }

		// Read-Write Properties
		public bool Append 
		{ 
			get { return m_Append; }
			set {m_Append = value; }
		}

		public string Separator 
		{ 
			get { return m_Separator; }
			set {m_Separator = value; }
		}
		
		public string FileName
		{ 
			get { return m_FileName; }
			set {m_FileName = value; }
		}
		
		public string[] Header
		{ 
			get { return m_Header; }
			set {m_Header = value; }
		}

        //Methods
        public override bool PrepareToWrite()
		{
			// Cases: an empty file name reports an error; an existing file with Append set is left
			// as it is and no header is written; a missing file is created with the header; an
			// existing file without Append is truncated and rewritten with the header once the
			// user agrees.
			try
			{
				if (m_FileName == string.Empty)
				{
					// 1 is eErrorMessage.eErrTable.
					ErrorMessage(1);
					return false;
				}
				
				// An existing file is taken to already hold its header line.
				bool bHeadLineExists = File.Exists(m_FileName);
				
				if (!bHeadLineExists || !Append)
				{
					if (bHeadLineExists)
					{
						// Any answer other than No goes on to overwrite.
						if (ShowMessage("GuiArchiveDialogOverwriteExistingFile", m_FileName) == System.Windows.Forms.DialogResult.No)
						return false;
					}
					
					// if header don´t existst, create file and set header
					StreamWriter sw;
					try
					{
						// CreateText truncates an existing file to empty; it is closed at once so
						// SaveList can reopen it in append mode.
						sw = File.CreateText(m_FileName);
						sw.Close();
						// Header must be set through SetTableHeader or the Header property before
						// this call.
						SaveList(Header);
					}
					catch (Exception e)
                    {
                        CTraceLog.TraceErrorException(e);
                        ErrorMessage(e.Message);
						return false;
					}
				}
			}
			catch(Exception e)
			{
                CTraceLog.TraceErrorException(e);
                ErrorMessage(e.Message);
				return false;
			}
			return true;
		}
		
		public override bool SaveList(string[] a_strParamList)
		{
			try
			{
				// Opens in append mode with Encoding.Default, the system's ANSI code page, for
				// each row; the using block closes the file before returning.
				using (StreamWriter wr = new StreamWriter(m_FileName, true, Encoding.Default))   
				{
					string strLine = string.Empty;
					foreach(string strField in a_strParamList)
					{
						if (strLine != string.Empty) strLine += Separator;
						strLine += strField;
					}
					wr.WriteLine(strLine);

				}
			}
			catch (Exception e)
            {
                CTraceLog.TraceErrorException(e);
                ErrorMessage(e.Message);
				return false;
			}
			return true;
		}

		public override bool SetParameters(string[] a_strParameterList)
		{
			try
			{
				int nrOfParameters = System.Enum.GetValues(typeof(eSettingData)).Length;
				
				// Fewer settings than eSettingData members fail without a message.
				if (a_strParameterList.Length < nrOfParameters) 
				{
					return false;
				}
				
				// Only separator, file name and append flag are stored; the decimal symbol and
				// date and time formats are read again from the settings on each PrepareParameters
				// call.
				m_Separator = a_strParameterList[(int)eSettingData.eSeparator];
				FileName = CArchive.ExpandEnvironmentVariables(a_strParameterList[(int)eSettingData.eArchive]);
				bool bAppend = false;
				// An empty value means no append; text other than "True" or "False" (any case)
				// makes Convert.ToBoolean throw, which is caught and returns false.
				if (a_strParameterList[(int)eSettingData.eAppend] != "")
					bAppend = Convert.ToBoolean(a_strParameterList[(int)eSettingData.eAppend]);
				m_Append = bAppend;
			}
			catch (Exception e)
			{
                CTraceLog.TraceErrorException(e);
                return false;
			}
			return true;
		}

        /// <summary>
        /// Rewrites the row in place: the first column as a date-time or an XY value, the others as
        /// numbers using the chosen decimal separator. An empty row is left alone. Any exception is
        /// logged and swallowed. This covers a first column that Convert.ToDateTime can't parse and
        /// a settings array too short for eUserDefinedFormats. A failed date parse leaves the whole
        /// row untouched, because it throws before any element is written.
        /// </summary>
        public override void PrepareParameters(ref string[] a_strParameterList, string[] a_strSettings)
        {
            if (a_strParameterList.Length > 0)
            {
                try
                {
                    string strValue = a_strSettings[(int)eSettingData.eUserDefinedFormats];				
                    // Case-sensitive comparison with "True": "true" counts as not user-defined,
                    // and the current UI culture's separator is used instead.
                    bool bUserDefinedFormat = 0 == System.String.Compare(strValue, System.Boolean.TrueString, false);
                    string strDecimalSeparator = ".";
                    if (bUserDefinedFormat)
                    {
                        strDecimalSeparator = a_strSettings[(int)eSettingData.eDecimalSymbol];
                    }
                    else
                    {
                        strDecimalSeparator = System.Globalization.CultureInfo.CurrentUICulture.NumberFormat.NumberDecimalSeparator;
                    }
					
                    // The date is parsed with the current culture and then written with the user's
                    // date pattern, a space and the time pattern, or with the default DateTime
                    // text.
                    if (!XYCurve)
                    {
                        DateTime dt = Convert.ToDateTime(a_strParameterList[0]);
                        if (bUserDefinedFormat)
                        {
                            string strTime = a_strSettings[(int)eSettingData.eTimeFormat];
                            string strDate = a_strSettings[(int)eSettingData.eDateFormat];
                            a_strParameterList[0] = dt.ToString(strDate + " " + strTime);
                        }
                        else
                        {
                            a_strParameterList[0] = dt.ToString();
                        }
                    }
                    else
                    {
                        a_strParameterList[0] = a_strParameterList[0].Replace(",", strDecimalSeparator);
                    }
                    // Both ',' and '.' become the chosen separator: with ',' chosen, "3.75"
                    // becomes "3,75".
                    for (int i = 1; i < a_strParameterList.Length; i++)
                    {
                        a_strParameterList[i] = a_strParameterList[i].Replace(",", strDecimalSeparator);
                        a_strParameterList[i] = a_strParameterList[i].Replace(".", strDecimalSeparator);
                    }
                }
                catch (Exception e)
                {
                    CTraceLog.TraceErrorException(e);
                }
            }
        }
		
		/// <summary>
		/// Keeps the array reference without copying it.
		/// </summary>
		public override bool SetTableHeader(string[] a_strParameterList)
		{
			m_Header = a_strParameterList;
			return true;
		}

		/// <summary>
		/// Column types play no part in text output; the call only reports success.
		/// </summary>
		public override bool SetFieldTyp(string[] a_strParameterList)
		{
			// This property will not be needed
			return true;
		}
	}

	
	/// <summary>
	/// Writes rows into a table of a database file through OLE DB. The file is created with ADOX
	/// and the table with CREATE TABLE when missing.
	/// </summary>
	public class CArchiveAccess : CArchive
	{
		/// <summary>
		/// SetParameters needs at least six entries in this order.
		/// </summary>
		public enum eSettingData { eId = 0, eOLEDBProvider, eDatabasePath, eTableName, eUserId, ePassword};

		// internal variables
		private string m_OLEDBProvider = string.Empty;
		private string m_DatabasePath = string.Empty;
		private string m_TableName = string.Empty;
		private string m_UserId = string.Empty;
		private string m_Password = string.Empty;
		private string[] m_Header = null;
		/// <summary>
		/// Must line up with Header, one SQL type per column, for CREATE TABLE to get any columns.
		/// </summary>
		private string[] m_FieldTypes = null;

		/// <summary>
		/// Stores eArchive.eAccess (1) as the archive id.
		/// </summary>
		public CArchiveAccess()
		{
			// default values
			ArchiveId = (int)eArchive.eAccess;
		}


		// Read-Write Properties
		public string OLEDBProvider 
		{ 
			get { return m_OLEDBProvider; }
			set {m_OLEDBProvider = value; }
		}
		
		public string DatabasePath
		{ 
			get { return m_DatabasePath; }
			set {m_DatabasePath = value; }
		}

		public string TableName 
		{ 
			get { return m_TableName; }
			set {m_TableName = value; }
		}

		public string[] Header
		{ 
			get { return m_Header; }
			// The setter goes through SetTableHeader, so brackets in names are replaced here as
			// well.
			set {SetTableHeader(value); }
		}

		public string[] FieldTypes 
		{ 
			get { return m_FieldTypes; }
			set {m_FieldTypes = value; }
		}
		
		public string UserId
		{ 
			get { return m_UserId; }
			set {m_UserId = value; }
		}
		
		public string Password
		{ 
			get { return m_Password; }
			set {m_Password = value; }
		}
		
		/// <summary>
		/// Rebuilt on every call, so property changes take effect on the next connection.
		/// </summary>
		private string ConnectionString()
		{
			return "Provider=" + m_OLEDBProvider + ";Data Source=" + m_DatabasePath + ";User Id="+ m_UserId  + "; Password=" + m_Password;
		}	
	

		/// <summary>
		/// Checks each column of aStrTable: it must appear in Header, and there may be at most
		/// aStrHeader.Length of them; a table with fewer columns also fails. Example with header
		/// {A,B}: columns A,B pass; A,B,C fail at the third column; only A fails the count. Column
		/// order does not matter, and any exception yields false.
		/// </summary>
		public bool IsSameTableHeader(string aStrCon, string aStrTable, string[] aStrHeader)
		{
			bool bReturn = false;
			try
			{
				OleDbConnection connection = new OleDbConnection(aStrCon);
				connection.Open();
				// All-null restrictions return the columns of every table, so the table name is
				// filtered in the loop.
				DataTable dt = connection.GetOleDbSchemaTable(OleDbSchemaGuid.Columns, new object[] { null, null, null,  null }); 

				int iCount = 0;
				bReturn = true;
				for (int i = 0; i < dt.Rows.Count; i++)            
				{
					if (dt.Rows[i]["TABLE_NAME"].ToString() == aStrTable)
					{
						// check all columns, if iCount == count of array, we have no database with more columns
						if (iCount >= aStrHeader.Length || !CheckStringInArray(dt.Rows[i]["COLUMN_NAME"].ToString(), Header))
						{
							bReturn = false;
							break;
						}
						iCount++;
					}
				}
				if (iCount < aStrHeader.Length) return false;
			}
			catch (Exception e)
			{
                CTraceLog.TraceErrorException(e);
                bReturn = false;
			}
			
			return bReturn;
		}

		
		/// <summary>
		/// Creates the database file when it is missing, then either accepts an existing table
		/// whose columns match Header or creates the table. An existing table with other columns
		/// reports eErrHeader; a file still missing after the create step reports eErrFile.
		/// </summary>
		public override bool PrepareToWrite()
		{
			// create Database an Table, if they don't exist

			bool bReturn = false;
			try
			{
				// first check, whether database exists
				if (!File.Exists(m_DatabasePath))
				{
					// database don´t exists, create file
					try
					{
						string connectionString = ConnectionString();

						ADOX.Catalog cat = new ADOX.CatalogClass();
						// ADOX creates a new, empty database file at the Data Source of the
						// connection string.
						cat.Create(connectionString);
						cat = null;
					}
					catch (Exception e)
                    {
                        CTraceLog.TraceErrorException(e);
                        ErrorMessage(e.Message);
						return false;
					}
				}
				
				if (File.Exists(m_DatabasePath))
				{
					// check whether table exists
					string connectionString = ConnectionString();

                    // IsTableExists treats a failed connection as a missing table, so that case
                    // falls through to CREATE TABLE, whose failure is reported below.
                    if (IsTableExists(connectionString, TableName))
                    {
                        if (IsSameTableHeader(connectionString, TableName, Header))  // compare table header
                        {
                            return true;
                        }
                        ErrorMessage((int)eErrorMessage.eErrHeader);
                        return false;
                    }
					
					try
					{
						// table don´t exists, create table
						OleDbConnection oConn = new OleDbConnection(connectionString);
						// Header and FieldTypes must have equal lengths, or the statement has no
						// columns.
						string strSQL = MakeSQLCreateTableString(TableName, Header, FieldTypes);
						OleDbCommand dbCom = new OleDbCommand(strSQL);
						dbCom.Connection = oConn;
						oConn.Open();

						try
						{
							dbCom.ExecuteNonQuery();
							bReturn = true;
						}
						catch (Exception e)
                        {
                            CTraceLog.TraceErrorException(e);
                            ErrorMessage(e.Message);
						}
						finally
						{
							// Closes the connection whether or not the statement succeeded.
							dbCom.Connection.Close();
						}
					}
					catch (Exception e)
                    {
                        CTraceLog.TraceErrorException(e);
                        ErrorMessage(e.Message);
						bReturn = false;
					}
				}
				else
				{
					ErrorMessage((int)eErrorMessage.eErrFile);
				}
			}
			catch(Exception e)
			{
                CTraceLog.TraceErrorException(e);
                ErrorMessage(e.Message);
				bReturn = false;
			}
            
			return bReturn;
		}
		
		/// <summary>
		/// A row whose length differs from Header returns false without a message; other failures
		/// are logged but not shown to the user.
		/// </summary>
		public override bool SaveList(string[] a_strParamList)
		{
			try
			{
				if (a_strParamList.Length != Header.Length)
				{
					return false;
				}
				
				string connectionString = ConnectionString();
				using (OleDbConnection oConn = new OleDbConnection(connectionString))
				{
					string[] strParameterNames = new string[a_strParamList.Length];
					for (int i = 0; i < strParameterNames.Length; i++)
					{
						// OLE DB binds "?" markers by position, so the values must be added below
						// in column order; their "@p" names play no part in binding.
						strParameterNames[i] = "?";
					}
					string strSQL = MakeSQLInsertParameterString(TableName, Header, strParameterNames);

					OleDbCommand dbCom = new OleDbCommand(strSQL);
					for (int i = 0; i < a_strParamList.Length; i++)
					{
						// Null values are stored as empty strings.
						dbCom.Parameters.AddWithValue("@p" + i.ToString(), a_strParamList[i] ?? string.Empty);
					}
					dbCom.Connection = oConn;
					oConn.Open(); 
					dbCom.ExecuteNonQuery();
					dbCom.Connection.Close();
				}
			}
			catch (Exception e)
            {
                CTraceLog.TraceErrorException(e);
                return false;
			}
			return true;
		}
		
		/// <summary>
		/// The database path goes through ExpandEnvironmentVariables, so "%MyDocuments%" is
		/// resolved here.
		/// </summary>
		public override bool SetParameters(string[] a_strParameterList)
		{
			try
			{
				int nrOfParameters = System.Enum.GetValues(typeof(eSettingData)).Length;
				if (a_strParameterList.Length < nrOfParameters) 
				{
					return false;
				}
				
				this.m_OLEDBProvider = a_strParameterList[(int)eSettingData.eOLEDBProvider];
				DatabasePath = CArchive.ExpandEnvironmentVariables(a_strParameterList[(int)eSettingData.eDatabasePath]);
				this.m_TableName = a_strParameterList[(int)eSettingData.eTableName];
				this.m_UserId = a_strParameterList[(int)eSettingData.eUserId];
				this.m_Password = a_strParameterList[(int)eSettingData.ePassword];
			}
			catch (Exception e)
			{
                CTraceLog.TraceErrorException(e);
                return false;
			}
			return true;
		}

        public override void PrepareParameters(ref string[] a_strParameterList, string[] a_strSettings)
        { }
		
		/// <summary>
		/// Stores the caller's array and edits it in place, replacing '[' and ']' with '(' and ')'
		/// so the bracket quoting of QuoteName stays balanced: "Temp[C]" becomes "Temp(C)".
		/// </summary>
		public override bool SetTableHeader(string[] a_strParameterList)
		{
			m_Header = a_strParameterList;
			
			// correct header, if [ or ] are inside the string
			for (int i = 0; i < m_Header.Length; i++)
			{
				m_Header[i] = m_Header[i].Replace("[", "(");
				m_Header[i] = m_Header[i].Replace("]", ")");
			}
			return true;
		}

		public override bool SetFieldTyp(string[] a_strParameterList)
		{
			m_FieldTypes = a_strParameterList;
			return true;
		}
	}


	/// <summary>
	/// Writes rows into a MySQL table through MySql.Data. Tables are looked up in
	/// information_schema and names quoted with backticks.
	/// </summary>
	public class CArchiveMySQL : CArchive
	{
		
		// internal variables

		public enum eFormat { eSeparator, eFileName, eAppend}
		
		/// <summary>
		/// Positions in the settings array; unlike CArchiveAccess, the database comes before the
		/// server.
		/// </summary>
		public enum eSettingData { eId = 0, eOLEDBProvider, eDatabase, eServer, eTablename, eUsername, ePassword };

		// MySQL keeps its catalogue in information_schema
		private const string SQL_MYSQL_TABLEEXISTS = "SELECT table_name FROM information_schema.tables WHERE table_schema = DATABASE()";
		private const string SQL_MYSQL_GETCOLUMNS = "SELECT column_name FROM information_schema.columns WHERE table_schema = DATABASE() AND table_name = @table";

		private string m_OLEDBProvider = string.Empty;
		private string m_Server = string.Empty;
		private string m_Database = string.Empty;
		private string m_TableName = string.Empty;
		private string m_UserId = string.Empty;
		private string m_Password = string.Empty;
		private string[] m_Header = null;
		private string[] m_FieldTypes = null;

		public CArchiveMySQL()
		{
			// default values
			ArchiveId = (int)eArchive.eMySQL;
		}
		

		// Read-Write Properties
		public string OLEDBProvider 
		{ 
			get { return m_OLEDBProvider; }
			set {m_OLEDBProvider = value; }
		}
		
		public string Database 
		{ 
			get { return m_Database; }
			set {m_Database = value; }
		}
		
		public string Server
		{ 
			get { return m_Server; }
			set {m_Server = value; }
		}
		
		public string TableName 
		{ 
			get { return m_TableName; }
			set {m_TableName = value; }
		}
		
		public string[] Header
		{ 
			get { return m_Header; }
			set {m_Header = value; }
		}

		public string[] FieldTypes 
		{ 
			get { return m_FieldTypes; }
			set {m_FieldTypes = value; }
		}
		
		public string UserId
		{ 
			get { return m_UserId; }
			set {m_UserId = value; }
		}
		
		public string Password
		{ 
			get { return m_Password; }
			set {m_Password = value; }
		}

		
		/// <summary>
		/// Rebuilt on every call from database, server, user and password.
		/// </summary>
		private string ConnectionString()
		{
			return "DataBase = " + m_Database + "; Data Source =" + m_Server + "; User ID = " + m_UserId +  "; Password = " + m_Password;
		}	
		
		/// <summary>
		/// Expects a closed connection, opens it for the query and closes it again afterwards, so
		/// PrepareToWrite can pass the same object on to IsSameHeader. Names are compared
		/// case-sensitively, and any exception yields false.
		/// </summary>
		private bool IsTableExists(MySqlConnection aConnection, string aStrTableName)
		{
			bool bReturn = false;
			
			try
			{
				MySqlCommand cmd = new MySqlCommand(SQL_MYSQL_TABLEEXISTS);
				cmd.Connection = aConnection;
				aConnection.Open();

				MySqlDataReader Rd = cmd.ExecuteReader();
				if (Rd.HasRows)
				{
					while (Rd.Read())
					{
						if (aStrTableName == Rd[0].ToString()) 
						{
							bReturn = true;
							break;
						}
					}
				}
			}
			catch (Exception e)
            {
                CTraceLog.TraceErrorException(e);
                bReturn = false;
			}

			if (aConnection.State == ConnectionState.Open)
			{
				aConnection.Close();
			}

			return bReturn;
		}
		
		/// <summary>
		/// Every column returned for the table must appear in Header, and their number must equal
		/// aStrHeaderList.Length. With header {A,B}: A,B pass; A,B,C fail at C; only A fails the
		/// count. Order does not matter, and any exception yields false.
		/// </summary>
		private bool IsSameHeader(MySqlConnection aConnection, string aStrTableName, string[] aStrHeaderList)
		{
			bool bReturn = true;
			
			try
			{
				MySqlCommand cmd = new MySqlCommand(SQL_MYSQL_GETCOLUMNS);
				cmd.Parameters.AddWithValue("@table", aStrTableName);
				cmd.Connection = aConnection;
				aConnection.Open();

				MySqlDataReader Rd = cmd.ExecuteReader();
				int iCount = 0;
				if (Rd.HasRows)
				{
					while (Rd.Read())
					{
						if (!CheckStringInArray(Rd[0].ToString(), Header))
						{
							bReturn = false;
							break;
						}
						iCount++;
					}
				}
				// A mismatch that breaks the loop has already set false; this count covers a table
				// with fewer columns.
				if (iCount != aStrHeaderList.Length) bReturn = false; // a column of the header missing in the table

			}
			catch (Exception e)
            {
                CTraceLog.TraceErrorException(e);
                bReturn = false;
			}

			if (aConnection.State == ConnectionState.Open)
			{
				aConnection.Close();
			}
			
			return bReturn;
		}

		/// <summary>
		/// Builds CREATE TABLE from Header and FieldTypes with backtick quoting; any failure is
		/// logged and reported with the eErrTable key.
		/// </summary>
		private bool CreateTable()
		{
			bool bReturn = false;
			
			try
			{
				MySqlConnection oConn = new MySqlConnection(ConnectionString());
				string strSQL = MakeSQLCreateTableString(TableName, Header, FieldTypes);
				MySqlCommand dbCom = new MySqlCommand(strSQL);
				dbCom.Connection = oConn;
				oConn.Open();

				dbCom.ExecuteNonQuery();
				bReturn = true;
			}
			catch (Exception e)
            {
                CTraceLog.TraceErrorException(e);
                bReturn = false;
			}
			if (!bReturn)
			{
				ErrorMessage((int)eErrorMessage.eErrTable);
			}
			return bReturn;
		}
		
		/// <summary>
		/// Opens and closes one connection to test reachability; a failed Open throws and is
		/// reported with its message. After that, an existing table must match Header, and a
		/// missing table is created unless TableName is empty.
		/// </summary>
		public override bool PrepareToWrite()
		{
			bool bReturn = false;
			
			// first, try to open connection
			try
			{
				MySqlConnection oConn = new MySqlConnection(ConnectionString());
				oConn.Open();
				ConnectionState State = oConn.State;
				oConn.Close();
				if (State == ConnectionState.Open)
				{
					// The closed connection is reused; IsTableExists and IsSameHeader each open
					// and close it again.
					if (IsTableExists(oConn, TableName))
					{
						bReturn = IsSameHeader(oConn, TableName, Header);
						if (!bReturn)
							ErrorMessage((int)eErrorMessage.eErrHeader);
					}
					else if (TableName != string.Empty)
					{
						bReturn = CreateTable();
					}
					else
					{
						ErrorMessage((int)eErrorMessage.eErrTable);
					}
				}
				else
				{
					ErrorMessage((int)eErrorMessage.eErrTableOpen);
				}
			}
			catch(Exception e)
			{
                CTraceLog.TraceErrorException(e);
                ErrorMessage(e.Message);
				bReturn = false;
			}
			
			return bReturn;
		}
		
		/// <summary>
		/// A row whose length differs from Header returns false without a message; database errors
		/// are logged and reported with their text.
		/// </summary>
		public override bool SaveList(string[] a_strParamList)
		{
			try
			{
				if (a_strParamList.Length != Header.Length)
				{
					return false;
				}
				
				string connectionString = ConnectionString();
				using (MySqlConnection oConn = new MySqlConnection(connectionString))
				{
					string[] strParameterNames = new string[a_strParamList.Length];
					for (int i = 0; i < strParameterNames.Length; i++)
					{
						// MySQL binds parameters by name, so "@p0", "@p1"… are used both in the
						// SQL text and in the Parameters collection.
						strParameterNames[i] = "@p" + i.ToString();
					}
					string strSQL = MakeSQLInsertParameterString(TableName, Header, strParameterNames);

					MySqlCommand dbCom = new MySqlCommand(strSQL);
					for (int i = 0; i < a_strParamList.Length; i++)
					{
						dbCom.Parameters.AddWithValue(strParameterNames[i], a_strParamList[i] ?? string.Empty);
					}
					dbCom.Connection = oConn;
					oConn.Open(); 
					dbCom.ExecuteNonQuery();
					dbCom.Connection.Close();
				}

			}
			catch (Exception e)
            {
                CTraceLog.TraceErrorException(e);
                ErrorMessage(e.Message);
				return false;
			}
			return true;
		}
		
		/// <summary>
		/// Reads provider, server, database, table, user and password from their eSettingData
		/// positions; no environment expansion is applied here.
		/// </summary>
		public override bool SetParameters(string[] a_strParameterList)
		{
			try
			{
				int nrOfParameters = System.Enum.GetValues(typeof(eFormat)).Length;
				if (a_strParameterList.Length < nrOfParameters) 
				{
					return false;
				}
				
				this.m_OLEDBProvider = a_strParameterList[(int)eSettingData.eOLEDBProvider];
				this.m_Server = a_strParameterList[(int)eSettingData.eServer];
				this.m_Database = a_strParameterList[(int)eSettingData.eDatabase];
				this.m_TableName = a_strParameterList[(int)eSettingData.eTablename];
				this.m_UserId = a_strParameterList[(int)eSettingData.eUsername];
				this.m_Password = a_strParameterList[(int)eSettingData.ePassword];
			}
			catch (Exception e)
            {
                CTraceLog.TraceErrorException(e);
                return false;
			}
			return true;
		}
		
		public override void PrepareParameters(ref string[] a_strParameterList, string[] a_strSettings)
        {}
		
		public override bool SetTableHeader(string[] a_strParameterList)
		{
			m_Header = a_strParameterList;
			return true;
		}

		public override bool SetFieldTyp(string[] a_strParameterList)
		{
			m_FieldTypes = a_strParameterList;
			return true;
		}

		// a column name as MySQL identifier: `name`
		protected override string QuoteName(string aStrName)
		{
			// Embedded backticks are doubled: "a`b" becomes "`a``b`". Both the CREATE TABLE and
			// the INSERT builders use this, so MySQL headers need no bracket rewriting.
			return "`" + aStrName.Replace("`", "``") + "`";
		}
	}
}
