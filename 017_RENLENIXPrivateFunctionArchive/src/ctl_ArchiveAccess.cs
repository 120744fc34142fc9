/*
 * A Windows Forms user control that edits the connection settings of an Access (.mdb) archive: OLE
 * DB provider, database file path, table name, user id and password. SetSettings loads a string
 * array indexed by CDBSettingAccess.eSettingAccessData. It keeps the stored path, which may hold
 * environment-variable placeholders, in m_XMLArchivePath, shows the expanded form, and creates the
 * folder if it is missing. GetSettings returns the same layout with the stored path. The "..."
 * button picks a new file, updates the shown and stored path, then calls the constructor's
 * delegate.
 */
using System;
using System.Drawing;
using System.IO;
using System.Windows.Forms;

using MIDETRA.DTM.PrivateFunctions;
using RENLENIX.PrivateFunction.Core;

using MIDETRA.DTM.Model.DataModel;

using ADOX;

namespace RENLENIX.PrivateFunction.Archive
{
    /// <summary>
    /// usercontrol to select filename and path to copy the archive
    /// </summary>
    public class ctl_ArchiveAccess : UserControl
    {
        /// <summary>
        /// Positions match the languageKeys entries: 0 is the group caption, 1 to 5 are the
        /// provider, path, table, user id and password labels.
        /// </summary>
        public enum eLabels
        {
            eArchive = 0,
            eProvider,
            eDatabasePath,
            eTableName,
            eUserId,
            ePassword
        }

        public const string STD_FORMDATA_OLEDBPROVIDER = "Microsoft.Jet.OLEDB.4.0";

        private Button bt_folder;
        private TextBox tb_Provider;
        private Label lb_DatabasePath;
        private TextBox tb_DatabasePath;

        private TextBox tb_UserId;
        private TextBox tb_TableName;
        private TextBox tb_Password;
        private Label lb_TableName;
        private Label lb_UserId;
        private Label lb_Password;
        private Label lb_Provider;
        private System.Windows.Forms.GroupBox gbArchiveAccess;
        /// <summary>
        /// Path as kept in the settings, e.g. "%MyDocuments%\arch.mdb", while tb_DatabasePath shows
        /// its expanded form; GetSettings returns this field, not the textbox, so the placeholder
        /// form survives a round trip.
        /// </summary>
        private string m_XMLArchivePath = null;

        /// <summary>
        /// Called after the user picks a file that differs from the shown path; it must be non-null
        /// before the folder button is used, since it is invoked directly.
        /// </summary>
        private DelegateOnArchiveFileChanged m_ArchiveFileChangedDelegate = null;
        /// <summary>
        /// container
        /// </summary>
        private System.ComponentModel.Container components = null;

        /// <summary>
        /// all labels, which can be updated by the IAppEnvironment interface
        /// </summary>
        private string[] languageKeys = new string[] 
            {
                "GuiSettingsArchiveAccessGbName",
                "GuiSettingsArchiveAccessLbProvider", 
                "GuiSettingsArchiveAccessLbDatabasePath", 
                "GuiSettingsArchiveAccessLbTableName",
                "GuiSettingsArchiveAccessLbUserId",
                "GuiSettingsArchiveAccessLbPassword"
            };

        /// <summary>
        /// Title prefix for the file dialog, filled by SetLanguageText; until then the title starts
        /// with ": ".
        /// </summary>
        string m_DlgDTMLabel = String.Empty;


        public ctl_ArchiveAccess(DelegateOnArchiveFileChanged aArchiveFileChangedDelegate)
        {
            // This call is required by the Windows.Forms Designer.
            InitializeComponent();

            this.m_ArchiveFileChangedDelegate = aArchiveFileChangedDelegate;

        }


        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                if (components != null) 
                {
                    components.Dispose();
                }
            }
            base.Dispose(disposing);
        }

        #region Component Designer generated code
        /// <summary>
        /// This method is required for Windows Forms designer support.
        /// Do not change the method contents inside the source code editor. The Forms designer might
        /// not be able to load this method if it was changed manually.
        /// </summary>
        private void InitializeComponent()
        {
            this.gbArchiveAccess = new System.Windows.Forms.GroupBox();
            this.bt_folder = new System.Windows.Forms.Button();
            this.tb_Provider = new System.Windows.Forms.TextBox();
            this.lb_DatabasePath = new System.Windows.Forms.Label();
            this.tb_DatabasePath = new System.Windows.Forms.TextBox();
            this.tb_UserId = new System.Windows.Forms.TextBox();
            this.tb_TableName = new System.Windows.Forms.TextBox();
            this.tb_Password = new System.Windows.Forms.TextBox();
            this.lb_TableName = new System.Windows.Forms.Label();
            this.lb_UserId = new System.Windows.Forms.Label();
            this.lb_Password = new System.Windows.Forms.Label();
            this.lb_Provider = new System.Windows.Forms.Label();
            this.gbArchiveAccess.SuspendLayout();
            this.SuspendLayout();
            // 
            // gbArchiveAccess
            // 
            this.gbArchiveAccess.Controls.Add(this.bt_folder);
            this.gbArchiveAccess.Controls.Add(this.tb_Provider);
            this.gbArchiveAccess.Controls.Add(this.lb_DatabasePath);
            this.gbArchiveAccess.Controls.Add(this.tb_DatabasePath);
            this.gbArchiveAccess.Controls.Add(this.tb_UserId);
            this.gbArchiveAccess.Controls.Add(this.tb_TableName);
            this.gbArchiveAccess.Controls.Add(this.tb_Password);
            this.gbArchiveAccess.Controls.Add(this.lb_TableName);
            this.gbArchiveAccess.Controls.Add(this.lb_UserId);
            this.gbArchiveAccess.Controls.Add(this.lb_Password);
            this.gbArchiveAccess.Controls.Add(this.lb_Provider);
            this.gbArchiveAccess.Location = new System.Drawing.Point(8, 8);
            this.gbArchiveAccess.Name = "gbArchiveAccess";
            this.gbArchiveAccess.Size = new System.Drawing.Size(440, 144);
            this.gbArchiveAccess.TabIndex = 18;
            this.gbArchiveAccess.TabStop = false;
            this.gbArchiveAccess.Text = "MS Access";
            // 
            // bt_folder
            // 
            this.bt_folder.Location = new System.Drawing.Point(392, 44);
            this.bt_folder.Name = "bt_folder";
            this.bt_folder.Size = new System.Drawing.Size(32, 24);
            this.bt_folder.TabIndex = 2;
            this.bt_folder.Text = "...";
            this.bt_folder.Click += new System.EventHandler(this.bt_folder_Click);
            // 
            // tb_Provider
            // 
            this.tb_Provider.Location = new System.Drawing.Point(136, 22);
            this.tb_Provider.Name = "tb_Provider";
            this.tb_Provider.Size = new System.Drawing.Size(152, 20);
            this.tb_Provider.TabIndex = 0;
            this.tb_Provider.Text = "";
            // 
            // lb_DatabasePath
            // 
            this.lb_DatabasePath.Location = new System.Drawing.Point(16, 48);
            this.lb_DatabasePath.Name = "lb_DatabasePath";
            this.lb_DatabasePath.Size = new System.Drawing.Size(88, 16);
            this.lb_DatabasePath.TabIndex = 23;
            this.lb_DatabasePath.Text = "Database path";
            // 
            // tb_DatabasePath
            // 
            this.tb_DatabasePath.Location = new System.Drawing.Point(136, 46);
            this.tb_DatabasePath.Name = "tb_DatabasePath";
            this.tb_DatabasePath.ReadOnly = true;
            this.tb_DatabasePath.Size = new System.Drawing.Size(248, 20);
            this.tb_DatabasePath.TabIndex = 1;
            this.tb_DatabasePath.Text = "";
            // 
            // tb_UserId
            // 
            this.tb_UserId.Location = new System.Drawing.Point(136, 102);
            this.tb_UserId.Name = "tb_UserId";
            this.tb_UserId.Size = new System.Drawing.Size(80, 20);
            this.tb_UserId.TabIndex = 4;
            this.tb_UserId.Text = "";
            // 
            // tb_TableName
            // 
            this.tb_TableName.Location = new System.Drawing.Point(136, 70);
            this.tb_TableName.Name = "tb_TableName";
            this.tb_TableName.Size = new System.Drawing.Size(152, 20);
            this.tb_TableName.TabIndex = 3;
            this.tb_TableName.Text = "";
            // 
            // tb_Password
            // 
            this.tb_Password.Location = new System.Drawing.Point(320, 102);
            this.tb_Password.Name = "tb_Password";
            this.tb_Password.PasswordChar = '*';
            this.tb_Password.Size = new System.Drawing.Size(80, 20);
            this.tb_Password.TabIndex = 5;
            this.tb_Password.Text = "";
            // 
            // lb_TableName
            // 
            this.lb_TableName.Location = new System.Drawing.Point(16, 72);
            this.lb_TableName.Name = "lb_TableName";
            this.lb_TableName.Size = new System.Drawing.Size(88, 16);
            this.lb_TableName.TabIndex = 24;
            this.lb_TableName.Text = "Table name";
            // 
            // lb_UserId
            // 
            this.lb_UserId.Location = new System.Drawing.Point(16, 104);
            this.lb_UserId.Name = "lb_UserId";
            this.lb_UserId.Size = new System.Drawing.Size(88, 16);
            this.lb_UserId.TabIndex = 21;
            this.lb_UserId.Text = "User Id";
            // 
            // lb_Password
            // 
            this.lb_Password.Location = new System.Drawing.Point(232, 104);
            this.lb_Password.Name = "lb_Password";
            this.lb_Password.Size = new System.Drawing.Size(88, 16);
            this.lb_Password.TabIndex = 22;
            this.lb_Password.Text = "Password";
            // 
            // lb_Provider
            // 
            this.lb_Provider.Location = new System.Drawing.Point(16, 24);
            this.lb_Provider.Name = "lb_Provider";
            this.lb_Provider.Size = new System.Drawing.Size(112, 16);
            this.lb_Provider.TabIndex = 23;
            this.lb_Provider.Text = "OLE DB Provider";
            // 
            // ctl_ArchiveAccess
            // 
            this.Controls.Add(this.gbArchiveAccess);
            this.Name = "ctl_ArchiveAccess";
            this.Size = new System.Drawing.Size(456, 160);
            this.gbArchiveAccess.ResumeLayout(false);
            this.ResumeLayout(false);

        }
        #endregion

        #region event handling
        /// <summary>
        /// event handling function for the button click event for the decisions about the path 
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void bt_folder_Click(object sender, System.EventArgs e)
        {
            // Shown (expanded) path; it seeds the dialog and is compared with the chosen name to
            // detect a change.
            string strDir = tb_DatabasePath.Text;

            // A save dialog lets the user name a .mdb that does not exist yet; with
            // OverwritePrompt off, choosing an existing file raises no warning.
            SaveFileDialog openFileDialog = new SaveFileDialog();
            openFileDialog.Title = m_DlgDTMLabel + ": " + GetName();
            openFileDialog.Filter = "Access (*.mdb)|*.mdb";
            openFileDialog.FilterIndex = 1;
            openFileDialog.InitialDirectory = strDir;
            openFileDialog.OverwritePrompt = false;

            //When a file is already selected, but maybe the selected file no longer exisits, the initial directory may not exist =>exc
            //Therefore we must make sure, that we only set the initial directory WHEN the given bath exists!!!
            string dirNameToBeShown = Path.GetDirectoryName(strDir);
            if (System.IO.Directory.Exists(dirNameToBeShown))
            {
                openFileDialog.FileName = strDir;// Der Name darf einen \ enthalten, der Pfad darf jedoch nicht mit \ enden
                openFileDialog.InitialDirectory = dirNameToBeShown;
            }

            DialogResult aDialogResult = openFileDialog.ShowDialog();

            if (aDialogResult == DialogResult.OK)
            {
                // Choosing the same file again leaves all state unchanged and does not call the
                // delegate.
                if (strDir != openFileDialog.FileName)
                {
                    strDir = openFileDialog.FileName;

                    //set the DatabasePath textbox
                    tb_DatabasePath.Text = strDir;

                    //determination of the m_XMLArchivePath from the selected file name
                    //keep the unexpanded base directory of m_XMLArchivePath if the directory did not change
                    string absolutPathExpanded = CArchive.ExpandEnvironmentVariables(m_XMLArchivePath);
                    // Example: m_XMLArchivePath is "%MyDocuments%" (set by
                    // VerifyAndCreateArchivePath) and expands to "C:\Docs". It has no extension,
                    // so it counts as the folder itself. Picking "C:\Docs\new.mdb" matches that
                    // folder, so the stored path becomes "%MyDocuments%\new.mdb". Picking
                    // "D:\arc\new.mdb" stores that absolute path instead.
                    string dirNameExpanded = GetDirectoryNameExact(absolutPathExpanded);
                    string dirNameNew = System.IO.Path.GetDirectoryName(openFileDialog.FileName);

                    if (dirNameExpanded == dirNameNew)
                    {
                        string dirNameUnexpanded = GetDirectoryNameExact(m_XMLArchivePath);
                        string fileNameNew = System.IO.Path.GetFileName(openFileDialog.FileName);
                        m_XMLArchivePath = System.IO.Path.Combine(dirNameUnexpanded, fileNameNew);
                    }
                    else
                    {
                        m_XMLArchivePath = openFileDialog.FileName;
                    }
                                    
                    m_ArchiveFileChangedDelegate.Invoke();
                }
            }

        }


        /// <summary>
        /// Treats a path without an extension as a folder and returns it unchanged; otherwise
        /// returns its directory part. "C:\Data\arch.mdb" gives "C:\Data", while "C:\Data" stays
        /// "C:\Data" where Path.GetDirectoryName would give "C:\". Any exception yields an empty
        /// string.
        /// </summary>
        private string GetDirectoryNameExact(string aPath)
        {
            try
            {
                string retVal = aPath;
                string fileName = GetFileName(aPath);
                if (fileName != string.Empty)
                {
                    retVal = Path.GetDirectoryName(aPath);
                }
                return retVal;
            }
            catch
            {
                return string.Empty;
            }
        }

        /// <summary>
        /// Returns the last path segment only when the path has an extension, so a folder name
        /// containing a dot is taken as a file; invalid paths give an empty string.
        /// </summary>
        private string GetFileName(string aPath)
        {
            try
            {
                if (!Path.HasExtension(aPath)) return string.Empty;
                return Path.GetFileName(aPath);
            }
            catch
            {
                return string.Empty;
            }
        }

        /// <summary>
        /// Runs at the end of SetSettings. An empty folder falls back to the user's documents
        /// folder, stored as "%MyDocuments%". A missing folder is created; CreateDirectory is
        /// outside any try block, so its errors reach the caller of SetSettings.
        /// </summary>
        private void VerifyAndCreateArchivePath()
        {
            string strDir = GetDirectoryNameExact(tb_DatabasePath.Text);

            // if path is empty, use user document folder
            if (strDir == string.Empty)
            {
                m_XMLArchivePath = "%MyDocuments%";
                // After this fallback the textbox holds only a folder, not a .mdb file name.
                tb_DatabasePath.Text = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal);
                strDir = tb_DatabasePath.Text;
            }

            // if path is not empty
            bool bDirectoryExist = Directory.Exists(strDir);

            // create directory if not exist
            if (!bDirectoryExist)
            {
                Directory.CreateDirectory(strDir);
            }
        }
        #endregion

        /// <summary>
        /// Begin of public interface
        /// </summary>
        #region public interface
        public void SetFormularDatas(CSettings aSettings)
        {
           
        }

        public void GetFormularDatas( ref CSettings aSettings)
        {

        }

        /// <summary>
        /// Returns the current group caption, which SetLanguageText may have translated; the file
        /// dialog title uses it.
        /// </summary>
        public string GetName()
        {
            return gbArchiveAccess.Text; //same as defined in languageKeys[0]  
        }

        /// <summary>
        /// A null table leaves all captions unchanged. Otherwise aEnv is read without a check, and
        /// the table must be of the concrete type in the casts, or an InvalidCastException is
        /// thrown.
        /// </summary>
        public void SetLanguageText(RENLENIX.PrivateFunction.Core.CLanguageTable aLanguageTable, MIDETRA.DTM.PrivateFunctions.IAppEnvironment aEnv)
        {
            if (aLanguageTable != null)
            {
                m_DlgDTMLabel = aEnv.AppropriateGuiLabel;

                gbArchiveAccess.Text = ((MIDETRA.DTM.Model.DataModel.CZenvitecLanguageTable)aLanguageTable).GetRefName(languageKeys[0]);
                lb_Provider.Text = ((MIDETRA.DTM.Model.DataModel.CZenvitecLanguageTable)aLanguageTable).GetRefName(languageKeys[1]);
                lb_DatabasePath.Text = ((MIDETRA.DTM.Model.DataModel.CZenvitecLanguageTable)aLanguageTable).GetRefName(languageKeys[2]);
                lb_TableName.Text = ((MIDETRA.DTM.Model.DataModel.CZenvitecLanguageTable)aLanguageTable).GetRefName(languageKeys[3]);
                lb_UserId.Text = ((MIDETRA.DTM.Model.DataModel.CZenvitecLanguageTable)aLanguageTable).GetRefName(languageKeys[4]);
                lb_Password.Text = ((MIDETRA.DTM.Model.DataModel.CZenvitecLanguageTable)aLanguageTable).GetRefName(languageKeys[5]);
            }
        }

        /// <summary>
        /// The array needs an entry at every eSettingAccessData index used here. The stored path is
        /// set before it is expanded into the textbox, and VerifyAndCreateArchivePath runs last
        /// because it may replace both with the documents-folder fallback.
        /// </summary>
        public void SetSettings(string[] strValues)
        {
            tb_Provider.Text = strValues[(int)CDBSettingAccess.eSettingAccessData.eProvider];
            m_XMLArchivePath = strValues[(int)CDBSettingAccess.eSettingAccessData.eDatabasePath];
            tb_DatabasePath.Text = CArchive.ExpandEnvironmentVariables(m_XMLArchivePath);
            tb_TableName.Text = strValues[(int)CDBSettingAccess.eSettingAccessData.eTableName];
            tb_UserId.Text = strValues[(int)CDBSettingAccess.eSettingAccessData.eUserId];
            tb_Password.Text = strValues[(int)CDBSettingAccess.eSettingAccessData.ePassword];

            VerifyAndCreateArchivePath();
        }

        public string[] GetSettings()
        {
            // One slot per enum value; slots for any values not set below stay null.
            string[] retValues = new string[System.Enum.GetValues(typeof(CDBSettingAccess.eSettingAccessData)).Length];

            // The password is returned as plain text from the textbox, the same as the other
            // fields.
            retValues[(int)CDBSettingAccess.eSettingAccessData.eProvider] = tb_Provider.Text;
            retValues[(int)CDBSettingAccess.eSettingAccessData.eDatabasePath] = m_XMLArchivePath;
            retValues[(int)CDBSettingAccess.eSettingAccessData.eTableName] = tb_TableName.Text;
            retValues[(int)CDBSettingAccess.eSettingAccessData.eUserId] = tb_UserId.Text;
            retValues[(int)CDBSettingAccess.eSettingAccessData.ePassword] = tb_Password.Text;

            return retValues;
        }
        #endregion
        /// <summary>
        /// End of public interface
        /// </summary>
    }
}
