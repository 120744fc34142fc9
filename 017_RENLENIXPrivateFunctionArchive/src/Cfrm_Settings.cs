/*
 * A fixed-size dialog for the archive settings: a combo picks one of four archive types and shows
 * that type's page, a grid lists the archive columns with name, unit and type, and two checkboxes
 * set unit appending and immediate recording. Callers fill it through SetSettings,
 * SetControlSettings and InitFlexGrid or UpdateFlexGrid, show it, then read back with GetSettings,
 * GetControlSettings and the grid getters. The combo index is used directly as a CArchive.eArchive
 * value and as an index into m_ArchiveTypes, so the combo items, that array and the enum values
 * must keep the same order. Column names are kept in m_ColNames and put back into the grid
 * whenever the row count matches.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using C1.Win.C1FlexGrid;
using MIDETRA.DTM.PrivateFunctions;
using RENLENIX.PrivateFunction.Core;
namespace RENLENIX.PrivateFunction.Archive
{
	/// <summary>
	/// settings dialog of the archive: the archive type with its settings (csv file, Access,
	/// MySQL, OLE DB), the column names of the archive table and the recording mode
	/// </summary>
	public class Cfrm_Settings : System.Windows.Forms.Form
	{
		#region Delegate
		/// <summary>
		/// Raised with the archive type each time the combo selection changes to a valid index.
		/// </summary>
		public delegate void ArchiveSelectionChangedDelegate(CArchive.eArchive archiveId);
		public event ArchiveSelectionChangedDelegate OnArchiveSelectionChanged;
		#endregion

		#region private fields
		/// <summary>
		/// Values are the grid's column indices 0 to 2; the grid has exactly three columns and no
		/// fixed column.
		/// </summary>
		public enum eGridCols { eName = 0, eUnit, eType };
		/// <summary>
		/// Order must match the combo items and the eArchive values, since the combo index selects
		/// from this array.
		/// </summary>
		private static readonly CArchive.eArchive[] m_ArchiveTypes = { CArchive.eArchive.eCVS, CArchive.eArchive.eAccess, CArchive.eArchive.eMySQL, CArchive.eArchive.eOleDB };

		private ComboBox cb_Archive;
		private Label lb_Archive;
		private Panel pn_Csv;
		private TextBox tb_ArchivePath;
		private TextBox tb_Separator;
		private TextBox tb_DecimalSymbol;
		private TextBox tb_TimeFormat;
		private TextBox tb_DateFormat;
		private CheckBox cb_Append;
		private CheckBox cb_UserDefinedFormats;
		private Panel pn_MySQL;
		private TextBox tb_MySQLProvider;
		private TextBox tb_MySQLDatabase;
		private TextBox tb_MySQLServer;
		private TextBox tb_MySQLTableName;
		private TextBox tb_MySQLUserId;
		private TextBox tb_MySQLPassword;
		private ctl_ArchiveAccess m_CtlAccess;
		private ctl_ArchiveOLEDB m_CtlOLEDB;
		private C1FlexGrid m_FlexGrid;
		private CheckBox cb_AppendUnit;
		private CheckBox cb_RecordImmediately;
		private Button bt_OK;
		private Button bt_Cancel;

		/// <summary>
		/// The last arrays passed to SetControlSettings; only their first element is read back, as
		/// the id in GetControlSettings.
		/// </summary>
		private string[] m_CsvSettings = null;
		private string[] m_MySQLSettings = null;
		/// <summary>
		/// Saved column names, stored as one entry per grid data row.
		/// </summary>
		private string[] m_ColNames = null;
		private CLanguageTable m_LanguageTable = null;
		#endregion

		#region Constructor
		/// <summary>
		/// The Access and OLE DB controls must exist before InitializeComponent, which sets their
		/// location on each page; a null page would throw there.
		/// </summary>
		public Cfrm_Settings(DelegateOnArchiveFileChanged aArchiveFileChangedDelegate)
		{
			m_CtlAccess = new ctl_ArchiveAccess(aArchiveFileChangedDelegate);
			m_CtlOLEDB = new ctl_ArchiveOLEDB();
			InitializeComponent();
		}
		#endregion

		#region InitializeComponent
		/// <summary>
		/// The label name swaps the first two characters of aName for "lb", so "tb_Separator" gives
		/// "lb_Separator"; aName needs at least two characters. The label sits at left 8 and two
		/// pixels lower than its box at left 136.
		/// </summary>
		private TextBox AddTextBox(Control aParent, string aName, string aLabel, int aTop)
		{
			Label label = new Label();
			label.Name = "lb" + aName.Substring(2);
			label.Text = aLabel;
			label.Location = new Point(8, aTop + 2);
			label.Size = new Size(120, 16);
			TextBox textBox = new TextBox();
			textBox.Name = aName;
			textBox.Location = new Point(136, aTop);
			textBox.Size = new Size(300, 20);
			aParent.Controls.Add(label);
			aParent.Controls.Add(textBox);
			return textBox;
		}

		private CheckBox AddCheckBox(Control aParent, string aName, string aText, int aLeft, int aTop)
		{
			CheckBox checkBox = new CheckBox();
			checkBox.Name = aName;
			checkBox.Text = aText;
			checkBox.Location = new Point(aLeft, aTop);
			checkBox.Size = new Size(200, 20);
			aParent.Controls.Add(checkBox);
			return checkBox;
		}

		/// <summary>
		/// The last step selects index 0, which runs the selection handler before any subscriber
		/// can be attached, so it only shows the CSV page.
		/// </summary>
		private void InitializeComponent()
		{
			this.SuspendLayout();
			lb_Archive = new Label();
			lb_Archive.Name = "lb_Archive";
			lb_Archive.Text = "Archive";
			lb_Archive.Location = new Point(16, 12);
			lb_Archive.Size = new Size(120, 16);
			cb_Archive = new ComboBox();
			cb_Archive.Name = "cb_Archive";
			cb_Archive.DropDownStyle = ComboBoxStyle.DropDownList;
			cb_Archive.Location = new Point(144, 10);
			cb_Archive.Size = new Size(200, 21);
			cb_Archive.Items.AddRange(new object[] { "CSV", "MS Access", "MySQL", "OLE DB" });
			cb_Archive.SelectedIndexChanged += new EventHandler(cb_Archive_SelectedIndexChanged);

			pn_Csv = new Panel();
			pn_Csv.Name = "pn_Csv";
			tb_ArchivePath = AddTextBox(pn_Csv, "tb_ArchivePath", "Archive file", 8);
			tb_Separator = AddTextBox(pn_Csv, "tb_Separator", "Separator", 32);
			tb_DecimalSymbol = AddTextBox(pn_Csv, "tb_DecimalSymbol", "Decimal symbol", 56);
			tb_TimeFormat = AddTextBox(pn_Csv, "tb_TimeFormat", "Time format", 80);
			tb_DateFormat = AddTextBox(pn_Csv, "tb_DateFormat", "Date format", 104);
			cb_Append = AddCheckBox(pn_Csv, "cb_Append", "Append", 8, 128);
			cb_UserDefinedFormats = AddCheckBox(pn_Csv, "cb_UserDefinedFormats", "User defined formats", 216, 128);

			pn_MySQL = new Panel();
			pn_MySQL.Name = "pn_MySQL";
			tb_MySQLProvider = AddTextBox(pn_MySQL, "tb_MySQLProvider", "Provider", 8);
			tb_MySQLDatabase = AddTextBox(pn_MySQL, "tb_MySQLDatabase", "Database", 32);
			tb_MySQLServer = AddTextBox(pn_MySQL, "tb_MySQLServer", "Server", 56);
			tb_MySQLTableName = AddTextBox(pn_MySQL, "tb_MySQLTableName", "Table name", 80);
			tb_MySQLUserId = AddTextBox(pn_MySQL, "tb_MySQLUserId", "User Id", 104);
			tb_MySQLPassword = AddTextBox(pn_MySQL, "tb_MySQLPassword", "Password", 128);
			tb_MySQLPassword.PasswordChar = '*';

			foreach (Control page in new Control[] { pn_Csv, m_CtlAccess, pn_MySQL, m_CtlOLEDB })
			{
				page.Location = new Point(8, 40);
				page.Size = new Size(456, 160);
				page.Visible = false;
				this.Controls.Add(page);
			}

			m_FlexGrid = new C1FlexGrid();
			m_FlexGrid.Name = "m_FlexGrid";
			m_FlexGrid.Location = new Point(16, 208);
			m_FlexGrid.Size = new Size(440, 150);
			m_FlexGrid.Cols.Count = 3;
			m_FlexGrid.Cols.Fixed = 0;
			m_FlexGrid.Rows.Count = 1;
			m_FlexGrid.Rows.Fixed = 1;
			m_FlexGrid[0, (int)eGridCols.eName] = "Name";
			m_FlexGrid[0, (int)eGridCols.eUnit] = "Unit";
			m_FlexGrid[0, (int)eGridCols.eType] = "Type";
			m_FlexGrid.Cols[(int)eGridCols.eUnit].AllowEditing = false;
			m_FlexGrid.Cols[(int)eGridCols.eType].AllowEditing = false;

			cb_AppendUnit = AddCheckBox(this, "cb_AppendUnit", "Append unit to the column name", 16, 364);
			cb_RecordImmediately = AddCheckBox(this, "cb_RecordImmediately", "Record immediately", 248, 364);

			bt_OK = new Button();
			bt_OK.Name = "bt_OK";
			bt_OK.Text = "OK";
			bt_OK.DialogResult = DialogResult.OK;
			bt_OK.Location = new Point(296, 392);
			bt_Cancel = new Button();
			bt_Cancel.Name = "bt_Cancel";
			bt_Cancel.Text = "Cancel";
			bt_Cancel.DialogResult = DialogResult.Cancel;
			bt_Cancel.Location = new Point(384, 392);

			this.Controls.AddRange(new Control[] { lb_Archive, cb_Archive, m_FlexGrid, bt_OK, bt_Cancel });
			this.AcceptButton = bt_OK;
			this.CancelButton = bt_Cancel;
			this.ClientSize = new Size(472, 424);
			this.FormBorderStyle = FormBorderStyle.FixedDialog;
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.ShowInTaskbar = false;
			this.StartPosition = FormStartPosition.CenterParent;
			this.Name = "Cfrm_Settings";
			this.Text = "Archive";
			this.ResumeLayout(false);
			cb_Archive.SelectedIndex = 0;
		}
		#endregion

		#region Archive selection
		/// <summary>
		/// Each page is shown only when the index equals its enum value; index -1 hides all pages
		/// and raises no event.
		/// </summary>
		private void cb_Archive_SelectedIndexChanged(object sender, EventArgs e)
		{
			int index = cb_Archive.SelectedIndex;
			pn_Csv.Visible = (index == (int)CArchive.eArchive.eCVS);
			m_CtlAccess.Visible = (index == (int)CArchive.eArchive.eAccess);
			pn_MySQL.Visible = (index == (int)CArchive.eArchive.eMySQL);
			m_CtlOLEDB.Visible = (index == (int)CArchive.eArchive.eOleDB);
			if (OnArchiveSelectionChanged != null && index >= 0)
				OnArchiveSelectionChanged(m_ArchiveTypes[index]);
		}
		#endregion

		#region Settings
		/// <summary>
		/// An out-of-range database id keeps the current selection; a valid one that changes the
		/// index runs the selection handler and so raises the event.
		/// </summary>
		public void SetSettings(CSettings aSettings)
		{
			int databaseId = aSettings.GetDatabaseId();
			if (databaseId >= 0 && databaseId < m_ArchiveTypes.Length)
				cb_Archive.SelectedIndex = databaseId;
			cb_AppendUnit.Checked = IsTrue(aSettings.GetSettingParameter((int)CSettings.eSettingData.eAppendUnit));
			cb_RecordImmediately.Checked = IsTrue(aSettings.GetSettingParameter((int)CSettings.eSettingData.eRecordImmediately));
			string colNames = aSettings.GetSettingParameter((int)CSettings.eSettingData.eColNames);
			// Null or empty text gives null, so the grid keeps its own names; otherwise the text
			// is split on the first character of STRING_DELIMITER.
			m_ColNames = (colNames == null || colNames == string.Empty) ? null : colNames.Split(CSettings.STRING_DELIMITER[0]);
			ApplyColNames();
		}

		/// <summary>
		/// Booleans are written as "True" or "False", which IsTrue reads back case-insensitively.
		/// </summary>
		public void GetSettings(ref CSettings aSettings)
		{
			aSettings.SetSettingParameter((int)CSettings.eSettingData.eDatabase, cb_Archive.SelectedIndex.ToString());
			aSettings.SetSettingParameter((int)CSettings.eSettingData.eAppendUnit, cb_AppendUnit.Checked.ToString());
			aSettings.SetSettingParameter((int)CSettings.eSettingData.eRecordImmediately, cb_RecordImmediately.Checked.ToString());
			// Rows.Count - 1 leaves out the header row.
			string[] colNames = new string[m_FlexGrid.Rows.Count - 1];
			for (int row = 1; row < m_FlexGrid.Rows.Count; row++)
				colNames[row - 1] = CellText(row, eGridCols.eName);
			// Keeping the edited names makes a later UpdateFlexGrid with the same row count put
			// them back.
			m_ColNames = colNames;
			aSettings.SetSettingParameter((int)CSettings.eSettingData.eColNames, string.Join(CSettings.STRING_DELIMITER, colNames));
		}

		/// <summary>
		/// A null array or an unknown archive id changes nothing; an array shorter than its enum's
		/// indexes throws IndexOutOfRangeException.
		/// </summary>
		public void SetControlSettings(string[] aSettings, int aArchiveId)
		{
			if (aSettings == null)
				return;
			switch (aArchiveId)
			{
				case (int)CArchive.eArchive.eCVS:
					m_CsvSettings = aSettings;
					tb_ArchivePath.Text = aSettings[(int)CDBSettingCvs.eSettingCSVData.eArchivePath];
					tb_Separator.Text = aSettings[(int)CDBSettingCvs.eSettingCSVData.eSeparator];
					tb_DecimalSymbol.Text = aSettings[(int)CDBSettingCvs.eSettingCSVData.eDecimalSymbol];
					tb_TimeFormat.Text = aSettings[(int)CDBSettingCvs.eSettingCSVData.eTimeFormat];
					tb_DateFormat.Text = aSettings[(int)CDBSettingCvs.eSettingCSVData.eDateFormat];
					cb_Append.Checked = IsTrue(aSettings[(int)CDBSettingCvs.eSettingCSVData.eAppend]);
					cb_UserDefinedFormats.Checked = IsTrue(aSettings[(int)CDBSettingCvs.eSettingCSVData.eUserDefinedFormats]);
					break;
				// The Access and OLE DB controls keep and return their own settings.
				case (int)CArchive.eArchive.eAccess:
					m_CtlAccess.SetSettings(aSettings);
					break;
				case (int)CArchive.eArchive.eMySQL:
					m_MySQLSettings = aSettings;
					tb_MySQLProvider.Text = aSettings[(int)CDBSettingMySQL.eSettingMySQLData.eProvider];
					tb_MySQLDatabase.Text = aSettings[(int)CDBSettingMySQL.eSettingMySQLData.eDatabase];
					tb_MySQLServer.Text = aSettings[(int)CDBSettingMySQL.eSettingMySQLData.eServer];
					tb_MySQLTableName.Text = aSettings[(int)CDBSettingMySQL.eSettingMySQLData.eTableName];
					tb_MySQLUserId.Text = aSettings[(int)CDBSettingMySQL.eSettingMySQLData.eUserId];
					tb_MySQLPassword.Text = aSettings[(int)CDBSettingMySQL.eSettingMySQLData.ePassword];
					break;
				case (int)CArchive.eArchive.eOleDB:
					m_CtlOLEDB.SetSettings(aSettings);
					break;
			}
		}

		/// <summary>
		/// settings of the archive type selected in the dialog
		/// </summary>
		public string[] GetControlSettings()
		{
			// Builds a new array for CSV or MySQL, sized by the number of enum members, with the
			// id taken from the first element of the last array given to SetControlSettings, or
			// empty if none was given.
			switch (cb_Archive.SelectedIndex)
			{
				case (int)CArchive.eArchive.eCVS:
					string[] csv = new string[Enum.GetValues(typeof(CDBSettingCvs.eSettingCSVData)).Length];
					csv[(int)CDBSettingCvs.eSettingCSVData.eId] = m_CsvSettings != null ? m_CsvSettings[0] : string.Empty;
					csv[(int)CDBSettingCvs.eSettingCSVData.eArchivePath] = tb_ArchivePath.Text;
					csv[(int)CDBSettingCvs.eSettingCSVData.eSeparator] = tb_Separator.Text;
					csv[(int)CDBSettingCvs.eSettingCSVData.eDecimalSymbol] = tb_DecimalSymbol.Text;
					csv[(int)CDBSettingCvs.eSettingCSVData.eTimeFormat] = tb_TimeFormat.Text;
					csv[(int)CDBSettingCvs.eSettingCSVData.eDateFormat] = tb_DateFormat.Text;
					csv[(int)CDBSettingCvs.eSettingCSVData.eAppend] = cb_Append.Checked.ToString();
					csv[(int)CDBSettingCvs.eSettingCSVData.eUserDefinedFormats] = cb_UserDefinedFormats.Checked.ToString();
					return csv;
				case (int)CArchive.eArchive.eAccess:
					return m_CtlAccess.GetSettings();
				case (int)CArchive.eArchive.eMySQL:
					string[] mySql = new string[Enum.GetValues(typeof(CDBSettingMySQL.eSettingMySQLData)).Length];
					mySql[(int)CDBSettingMySQL.eSettingMySQLData.eId] = m_MySQLSettings != null ? m_MySQLSettings[0] : string.Empty;
					mySql[(int)CDBSettingMySQL.eSettingMySQLData.eProvider] = tb_MySQLProvider.Text;
					mySql[(int)CDBSettingMySQL.eSettingMySQLData.eDatabase] = tb_MySQLDatabase.Text;
					mySql[(int)CDBSettingMySQL.eSettingMySQLData.eServer] = tb_MySQLServer.Text;
					mySql[(int)CDBSettingMySQL.eSettingMySQLData.eTableName] = tb_MySQLTableName.Text;
					mySql[(int)CDBSettingMySQL.eSettingMySQLData.eUserId] = tb_MySQLUserId.Text;
					mySql[(int)CDBSettingMySQL.eSettingMySQLData.ePassword] = tb_MySQLPassword.Text;
					return mySql;
				case (int)CArchive.eArchive.eOleDB:
					return m_CtlOLEDB.GetSettings();
			}
			// Reached when no archive is selected (index -1).
			return null;
		}

		public bool RecordImmediately
		{
			get { return cb_RecordImmediately.Checked; }
		}

		/// <summary>
		/// Write-only: hides or shows the checkbox without changing its checked state.
		/// </summary>
		public bool RecordImmediatelyVisible
		{
			set { cb_RecordImmediately.Visible = value; }
		}
		#endregion

		#region Language
		/// <summary>
		/// The table is stored even when null, so TranslateKeys then falls back to the key names;
		/// the title is replaced only when an environment is given.
		/// </summary>
		public void SetLanguageText(CLanguageTable aLanguageTable, IAppEnvironment aEnv)
		{
			m_LanguageTable = aLanguageTable;
			if (aLanguageTable == null)
				return;
			aLanguageTable.TranslateControls(this.Controls);
			m_CtlAccess.SetLanguageText(aLanguageTable, aEnv);
			m_CtlOLEDB.SetLanguageText(aLanguageTable);
			if (aEnv != null)
				this.Text = aEnv.AppropriateGuiLabel;
		}
		#endregion

		#region FlexGrid
		/// <summary>
		/// fills the column list from triples of name, unit and field type (one a column of the archive)
		/// </summary>
		public void InitFlexGrid(string[] aStrList)
		{
			// Same as UpdateFlexGrid.
			UpdateFlexGrid(aStrList);
		}

		public void UpdateFlexGrid(string[] aStrList)
		{
			// Entries are read as triples and the count is truncated, so 7 entries give 2 rows and
			// the seventh is ignored; a null list throws. One extra row holds the header.
			int count = aStrList.Length / 3;
			m_FlexGrid.Rows.Count = count + 1;
			for (int i = 0; i < count; i++)
			{
				m_FlexGrid[i + 1, (int)eGridCols.eName] = TranslateKeys(aStrList[i * 3]);
				m_FlexGrid[i + 1, (int)eGridCols.eUnit] = aStrList[i * 3 + 1];
				m_FlexGrid[i + 1, (int)eGridCols.eType] = aStrList[i * 3 + 2];
			}
			// Saved names override the translated ones when their count matches, for example 2
			// saved names for 6 entries.
			ApplyColNames();
		}

		/// <summary>
		/// column names of the archive, each with its unit in brackets if so set
		/// </summary>
		public string[] GetFlexGridFieldNames()
		{
			string[] names = new string[m_FlexGrid.Rows.Count - 1];
			for (int row = 1; row < m_FlexGrid.Rows.Count; row++)
			{
				string unit = CellText(row, eGridCols.eUnit);
				names[row - 1] = CellText(row, eGridCols.eName);
				// With unit appending on, name "Temp" and unit "°C" give "Temp [°C]"; an empty
				// unit leaves the name as is.
				if (cb_AppendUnit.Checked && unit != string.Empty)
					names[row - 1] += " [" + unit + "]";
			}
			return names;
		}

		public string[] GetFlexGridFieldTyps()
		{
			string[] types = new string[m_FlexGrid.Rows.Count - 1];
			for (int row = 1; row < m_FlexGrid.Rows.Count; row++)
				types[row - 1] = CellText(row, eGridCols.eType);
			return types;
		}

		private void ApplyColNames()
		{
			// Nothing is applied when the counts differ, for example 3 saved names for 4 rows; the
			// grid keeps its names.
			if (m_ColNames == null || m_ColNames.Length != m_FlexGrid.Rows.Count - 1)
				return;
			for (int row = 1; row < m_FlexGrid.Rows.Count; row++)
				m_FlexGrid[row, (int)eGridCols.eName] = m_ColNames[row - 1];
		}

		private string CellText(int aRow, eGridCols aCol)
		{
			object value = m_FlexGrid[aRow, (int)aCol];
			// A null cell reads as empty text.
			return value == null ? string.Empty : value.ToString();
		}

		/// <summary>
		/// replaces the keys %eTimeStamp% and %eState% by their text
		/// </summary>
		private string TranslateKeys(string aStrName)
		{
			if (aStrName == null)
				return string.Empty;
			// Each enum member gives a placeholder "%" + name + "%"; its default text drops the
			// name's first character, and a language table that is open and holds the key supplies
			// its text instead. Replace changes every occurrence.
			foreach (ctl_Archive.eArchiveText key in Enum.GetValues(typeof(ctl_Archive.eArchiveText)))
			{
				string strKey = "%" + key + "%";
				if (aStrName.IndexOf(strKey) < 0)
					continue;
				string strText = key.ToString().Substring(1);
				if (m_LanguageTable != null && m_LanguageTable.IsOpen && m_LanguageTable.FindKey(key.ToString()) >= 0)
					strText = m_LanguageTable.GetRefName(key.ToString());
				aStrName = aStrName.Replace(strKey, strText);
			}
			return aStrName;
		}
		#endregion

		private static bool IsTrue(string aStrValue)
		{
			// Case-insensitive match against "True"; null or any other text gives false.
			return string.Compare(aStrValue, Boolean.TrueString, true) == 0;
		}
	}
}
