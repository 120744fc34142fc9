namespace RENLENIX.PrivateFunction.Archive
{
	using System;
    using System.Data;
    using System.Data.SqlClient;
	using LANTAVIA.Libraries.EventLog;
    using System.Collections.Generic;
	
	/// <summary>
	/// Class to save List values to a SQL Server table
	/// </summary>	
	public class CArchiveOleDB : CArchive
	{        
        /// <summary>
		/// enum to define index of List item
		/// </summary>
		public enum eSettingData : int
		{
			eId				= 0,
            eConnectionString,
            eSource
		}

		/// <summary>
		/// enum to define index of List item
		/// </summary>
		public enum eFormat : int
		{
			eSeparator = 0,
			eFileName,
			eAppend
		}

		private string	m_ConString			= string.Empty;
		private string	m_Source			= string.Empty;
		private string[]	m_Header		= null;
		private string[] m_FieldTypes		= null;
        /// <summary>
        /// Initializes a new instance of the <see cref="CArchiveOleDB"/> class.
        /// </summary>
		public CArchiveOleDB()
		{
            ArchiveId	= 3;
		}

        #region Properties

        /// <summary>
        /// Gets or sets the connection string.
        /// </summary>
        /// <value>
        /// The connection string.
        /// </value>
        public string ConnectionString
        {
            get { return m_ConString; }
            set { m_ConString = value; }
        }

        /// <summary>
        /// Gets or sets the source.
        /// </summary>
        /// <value>
        /// The source.
        /// </value>
        public string Source
        {
            get { return m_Source; }
            set { m_Source = value; }
        }

        /// <summary>
        /// Gets or sets the m_ header.
        /// </summary>
        /// <value>
        /// The m_ header.
        /// </value>
        public string[] Header
        {
            get { return m_Header; }
            set { m_Header = value; }
        }

        /// <summary>
        /// Gets or sets the m_ field types.
        /// </summary>
        /// <value>
        /// The m_ field types.
        /// </value>
        public string[] FieldTypes
        {
            get { return m_FieldTypes; }
            set { m_FieldTypes = value; }
        }

        #endregion Properties
        /// <summary>
        /// test if table exsists in SQL Server 
        /// </summary>
        /// <param name="aConnection">The a connection.</param>
        /// <param name="aStrTableName">Name of the a string table.</param>
        /// <returns></returns>
        private bool IsTableExists(SqlConnection aConnection, string aStrTableName)
        {
            bool lBlnReturn = false;

            try
            {

                SqlCommand readTableNames = new SqlCommand(SQL_TABLEEXISTS);
                readTableNames.Connection = aConnection;
                aConnection.Open();
                SqlDataReader aTableNameReader = readTableNames.ExecuteReader();
                if (aTableNameReader.HasRows)
                {
                    while (aTableNameReader.Read())
                    {
                        if (aStrTableName == aTableNameReader[0].ToString())
                        {
                            lBlnReturn = true;
                            break;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                CTraceLog.TraceErrorException(ex);
                lBlnReturn = false;
            }
            if (aConnection.State == ConnectionState.Open)
                aConnection.Close();
            return lBlnReturn;
        }

        /// <summary>
        /// proof if col's are equal
        /// </summary>
        /// <param name="aConnection">The a connection.</param>
        /// <param name="aStrTableName">Name of the a string table.</param>
        /// <param name="aStrHeaderList">The a string header list.</param>
        /// <returns></returns>
        private bool IsSameHeader(SqlConnection aConnection, string aStrTableName, string[] aStrHeaderList)
        {
            bool lBlnReturn = true;

            try
            {
                string lstrSQL = string.Format(SQL_GETCOLUMNS, aStrTableName);
                SqlCommand readColumnNames = new SqlCommand(lstrSQL);
                readColumnNames.Connection = aConnection;
                aConnection.Open();
                SqlDataReader aColumnNameReader = readColumnNames.ExecuteReader();
                if (aColumnNameReader.HasRows)
                {
                    while (aColumnNameReader.Read())
                    {
                        if (!this.CheckStringInArray(aColumnNameReader[0].ToString(), Header))
                        {
                            lBlnReturn = false;
                            break;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                CTraceLog.TraceErrorException(ex);
                lBlnReturn = false;
            }
            if (aConnection.State == ConnectionState.Open)
                aConnection.Close();
            return lBlnReturn;
        }

        /// <summary>
        /// builds an INSERT statement with one parameter per column
        /// </summary>
        /// <param name="aStrTableName">Name of the table.</param>
        /// <param name="aStrHeaderList">The column names.</param>
        /// <returns></returns>
        private string MakeParameterizedInsertString(string aStrTableName, string[] aStrHeaderList)
        {
            string[] lStrTableParts = aStrTableName.Split('.');
            for (int i = 0; i < lStrTableParts.Length; i++)
            {
                lStrTableParts[i] = QuoteIdentifier(lStrTableParts[i]);
            }
            string[] lStrColumns = new string[aStrHeaderList.Length];
            string[] lStrParams = new string[aStrHeaderList.Length];
            for (int i = 0; i < aStrHeaderList.Length; i++)
            {
                lStrColumns[i] = QuoteIdentifier(aStrHeaderList[i]);
                lStrParams[i] = "@p" + i;
            }
            return "INSERT INTO " + string.Join(".", lStrTableParts) + " (" + string.Join(", ", lStrColumns) + ") VALUES (" + string.Join(", ", lStrParams) + ")";
        }

        /// <summary>
        /// encloses a name in brackets for use as SQL Server identifier
        /// </summary>
        /// <param name="aStrName">The name.</param>
        /// <returns></returns>
        private static string QuoteIdentifier(string aStrName)
        {
            string lStrName = aStrName.Trim();
            if (lStrName.Length > 1 && lStrName.StartsWith("[") && lStrName.EndsWith("]"))
            {
                lStrName = lStrName.Substring(1, lStrName.Length - 2).Replace("]]", "]");
            }
            return "[" + lStrName.Replace("]", "]]") + "]";
        }

        /// <summary>
        /// create table in SQL Server 
        /// </summary>
        /// <returns></returns>
        private bool CreateTable()
        {
            bool lBlnReturn = false;

            try
            {
                SqlConnection aConnection = new SqlConnection(ConnectionString);
                string lStrSQLCreate = MakeSQLCreateTableString(Source, Header, FieldTypes);
                SqlCommand createTable = new SqlCommand(lStrSQLCreate);
                createTable.Connection = aConnection;

                aConnection.Open();

                createTable.ExecuteNonQuery();

                lBlnReturn = true;
            }
            catch (Exception ex)
            {
                CTraceLog.TraceErrorException(ex);
                lBlnReturn = false;
            }

            if (!lBlnReturn)
                this.ErrorMessage(1);

            return lBlnReturn;
        }

        #region Abstract CArchive Methods

        /// <summary>
        /// Prepares to write.
        /// </summary>
        /// <returns>
        /// true if ready to write, false otherwise
        /// </returns>
        public override bool PrepareToWrite()
        {
            bool lBlnReturn = false;

            try
            {
                SqlConnection OleDbConnection = new SqlConnection(this.ConnectionString);
                OleDbConnection.Open();
                ConnectionState con = OleDbConnection.State;
                OleDbConnection.Close();
                //Test whether the database could be opened
                if (con == ConnectionState.Open)
                {
                    //Test for existing table
                    if (this.IsTableExists(OleDbConnection, Source))
                    {
                        //test if col's are the same
                        lBlnReturn = IsSameHeader(OleDbConnection, Source, Header);
                        if (!lBlnReturn)
                        {
                            ErrorMessage(4);
                        }
                     }
                    //no table
                    else if (Source != string.Empty)
				    {
                        //create Table
                        lBlnReturn = CreateTable();                        
                    }
                    else
                    {
                        ErrorMessage (1);
                    }
                }
                else
                {
                    ErrorMessage (2);
                }
            }
            catch (Exception ex)
            {
                CTraceLog.TraceErrorException(ex);
                ErrorMessage(ex.Message);
                lBlnReturn = false;
            }

			return lBlnReturn;
        }

        /// <summary>
        /// Saves the values from List to the database table.
        /// </summary>
        /// <param name="a_strParamList">string[] List</param>
        /// <returns>
        /// true if success, false otherwise
        /// </returns>
        public override bool SaveList(string[] a_strParamList)
        {
            try
            {
				if ( a_strParamList.Length != Header.Length )
				{
					return false;
				}

                using (SqlConnection aConnection = new SqlConnection(this.ConnectionString))
                {
                    string lStrSQLInsert = this.MakeParameterizedInsertString(Source, Header);
                    SqlCommand aCommand = new SqlCommand(lStrSQLInsert);
                    for (int i = 0; i < a_strParamList.Length; i++)
                    {
                        aCommand.Parameters.AddWithValue("@p" + i, (object)a_strParamList[i] ?? DBNull.Value);
                    }
                    aCommand.Connection = aConnection;
                    aCommand.Connection.Open();
                    aCommand.ExecuteNonQuery();
                    aCommand.Connection.Close();
                }
               				
            }
            catch (Exception ex)
            {
                CTraceLog.TraceErrorException(ex);
                ErrorMessage(ex.Message);
                return false;
            }

			return true;
        }

        /// <summary>
        /// Sets the parameters.
        /// </summary>
        /// <param name="a_strParameterList">The a_str parameter list.</param>
        /// <returns>
        /// true if success, false otherwise
        /// </returns>
        public override bool SetParameters(string[] a_strParameterList)
        {
			try
			{
		        int lIntLength = Enum.GetValues(typeof (eSettingData)).Length;
		        if ( a_strParameterList.Length < lIntLength )
		        {
			        return false;
		        }

                ConnectionString    = a_strParameterList[(int)eSettingData.eConnectionString];
                Source              = a_strParameterList[(int)eSettingData.eSource];
			}
			catch ( Exception ex )
			{
                CTraceLog.TraceErrorException(ex);
                return false;
			}
			
			return true;
        }

        /// <summary>
		/// replace , bey .
		/// </summary>
		/// <param name="a_strParameterList">The a_str parameter list.</param>
		/// <param name="a_strSettings">The a_str settings.</param>
        public override void PrepareParameters(ref string[] a_strParameterList, string[] a_strSettings)
        {
			if (a_strParameterList.Length > 0)
			{
				try
				{
					//we need the . for decimals
					string lStrNewChar = ".";
					for (int i = 1; i < a_strParameterList.Length; i++)
					{
						a_strParameterList[i] = a_strParameterList[i].Replace(",", lStrNewChar);
						a_strParameterList[i] = a_strParameterList[i].Replace(".", lStrNewChar);
					}
				}
				catch (Exception ex)
				{
					CTraceLog.TraceErrorException(ex);
				}
			}
        }

        /// <summary>
		/// set header of table
		/// </summary>
		/// <param name="a_strParameterList">The new header list.</param>
		public override bool SetTableHeader(string[] a_strParameterList)
		{
			m_Header = a_strParameterList;
			return true;
		}

		/// <summary>
		/// set format of table
		/// </summary>
		/// <param name="a_strParameterList">The new header list.</param>
		public override bool SetFieldTyp(string[] a_strParameterList)
		{
			m_FieldTypes = a_strParameterList;
			return true;
		}

        #endregion

    }
}
