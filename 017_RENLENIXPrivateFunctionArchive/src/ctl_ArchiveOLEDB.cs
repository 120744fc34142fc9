/*
 * A settings panel that shows an OLE DB connection string and a source value in two text boxes and
 * localizes its captions from a language table. It moves the two values in and out as a string
 * array indexed by CDBSettingOLEDB.eSettingOLEDBData, with SetSettings filling the boxes and
 * GetSettings reading them back. GetName reports the group caption, so SetLanguageText must run
 * first for that name to be localized.
 */
using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;
using MIDETRA.DTM.Model.DataModel;

namespace RENLENIX.PrivateFunction.Archive
{
	/// <summary>
	/// Settings control for an OLE DB archive.
	/// </summary>
	public class ctl_ArchiveOLEDB : System.Windows.Forms.UserControl
	{
		private System.Windows.Forms.GroupBox gb_ArchiveOLEDB;
		private System.Windows.Forms.TextBox tb_ConString;
		private System.Windows.Forms.TextBox tb_Source;
		private System.Windows.Forms.Label lb_Source;
		private System.Windows.Forms.Label lb_ConString;
		/// <summary> 
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.Container components = null;

		public enum eLabels {eArchive, eConString, eSource};
		/// <summary>
		/// Keys are used by position: index 0 captions the group box, 1 the connection-string label
		/// and 2 the source label, in the same order as eLabels.
		/// </summary>
		private string[] languageKeys = {
											"GuiSettingsArchiveOLEDBGbName",
											"GuiSettingsArchiveOLEDBConString",
											"GuiSettingsArchiveOLEDBSource"
									   };
		
		public const string STD_FORMDATA_OLEDBPROVIDER = "Provider=;Data Source=;Initial Catalog=;User Id=;Password=";

		public ctl_ArchiveOLEDB()
		{
			// This call is required by the Windows.Forms Designer.
			InitializeComponent();
		}

		/// <summary> 
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			if( disposing )
			{
				if (components != null) 
				{
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}

		#region Component Designer generated code
		/// <summary> 
		/// Required method for Designer support - do not modify 
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			this.gb_ArchiveOLEDB = new System.Windows.Forms.GroupBox();
			this.tb_ConString = new System.Windows.Forms.TextBox();
			this.tb_Source = new System.Windows.Forms.TextBox();
			this.lb_Source = new System.Windows.Forms.Label();
			this.lb_ConString = new System.Windows.Forms.Label();
			this.gb_ArchiveOLEDB.SuspendLayout();
			this.SuspendLayout();
			// 
			// gb_ArchiveOLEDB
			// 
			this.gb_ArchiveOLEDB.Controls.Add(this.tb_ConString);
			this.gb_ArchiveOLEDB.Controls.Add(this.tb_Source);
			this.gb_ArchiveOLEDB.Controls.Add(this.lb_Source);
			this.gb_ArchiveOLEDB.Controls.Add(this.lb_ConString);
			this.gb_ArchiveOLEDB.Location = new System.Drawing.Point(8, 8);
			this.gb_ArchiveOLEDB.Name = "gb_ArchiveOLEDB";
			this.gb_ArchiveOLEDB.Size = new System.Drawing.Size(440, 144);
			this.gb_ArchiveOLEDB.TabIndex = 17;
			this.gb_ArchiveOLEDB.TabStop = false;
			this.gb_ArchiveOLEDB.Text = "OLE DB Provider";
			// 
			// tb_ConString
			// 
			this.tb_ConString.Location = new System.Drawing.Point(16, 64);
			this.tb_ConString.Name = "tb_ConString";
			this.tb_ConString.Size = new System.Drawing.Size(368, 20);
			this.tb_ConString.TabIndex = 2;
			this.tb_ConString.Text = "";
			// 
			// tb_Source
			// 
			this.tb_Source.Location = new System.Drawing.Point(88, 102);
			this.tb_Source.Name = "tb_Source";
			this.tb_Source.Size = new System.Drawing.Size(144, 20);
			this.tb_Source.TabIndex = 6;
			this.tb_Source.Text = "";
			// 
			// lb_Source
			// 
			this.lb_Source.Location = new System.Drawing.Point(16, 104);
			this.lb_Source.Name = "lb_Source";
			this.lb_Source.Size = new System.Drawing.Size(72, 16);
			this.lb_Source.TabIndex = 24;
			this.lb_Source.Text = "Source";
			// 
			// lb_ConString
			// 
			this.lb_ConString.Location = new System.Drawing.Point(16, 24);
			this.lb_ConString.Name = "lb_ConString";
			this.lb_ConString.Size = new System.Drawing.Size(416, 40);
			this.lb_ConString.TabIndex = 24;
			this.lb_ConString.Text = "connection string";
			// 
			// ctl_ArchiveOLEDB
			// 
			this.Controls.Add(this.gb_ArchiveOLEDB);
			this.Name = "ctl_ArchiveOLEDB";
			this.Size = new System.Drawing.Size(456, 160);
			this.gb_ArchiveOLEDB.ResumeLayout(false);
			this.ResumeLayout(false);
		}
		#endregion						
		public void SetFormularDatas(CSettings aSettings)
		{
		}
		public void GetFormularDatas(ref CSettings aSettings)
		{
		}

		public string GetName()
		{
			// Returns the designer caption until SetLanguageText replaces it.
			return this.gb_ArchiveOLEDB.Text;
		}

		public void SetLanguageText(RENLENIX.PrivateFunction.Core.CLanguageTable aLanguageTable)
		{
			if (aLanguageTable !=null)
			{
				// The table is cast to CZenvitecLanguageTable, so a table of another type throws
				// InvalidCastException; a null table leaves the designer captions unchanged.
				this.gb_ArchiveOLEDB.Text = ((CZenvitecLanguageTable)aLanguageTable).GetRefName(this.languageKeys[0]);
				this.lb_ConString.Text    = ((CZenvitecLanguageTable)aLanguageTable).GetRefName(this.languageKeys[1]);
				this.lb_Source.Text       = ((CZenvitecLanguageTable)aLanguageTable).GetRefName(this.languageKeys[2]);
			}			
		}

		public void SetSettings(string[] strValues)
		{
			// strValues needs an element at both enum positions; a shorter array throws
			// IndexOutOfRangeException.
			this.tb_ConString.Text = strValues[(int)CDBSettingOLEDB.eSettingOLEDBData.eConString];
			this.tb_Source.Text    = strValues[(int)CDBSettingOLEDB.eSettingOLEDBData.eSource];
		}
        
		public string[] GetSettings()
		{
			// The array length is the number of enum members, so any slot other than the two
			// filled below stays null.
			string[] items = new string[Enum.GetValues(typeof(CDBSettingOLEDB.eSettingOLEDBData)).Length];

			items[(int)CDBSettingOLEDB.eSettingOLEDBData.eConString] = this.tb_ConString.Text;
			items[(int)CDBSettingOLEDB.eSettingOLEDBData.eSource]           = this.tb_Source.Text;

			return items;
		}
	}
}
