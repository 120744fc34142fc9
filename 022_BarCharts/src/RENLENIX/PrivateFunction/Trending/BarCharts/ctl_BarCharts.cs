/*
 * Hosts a vertical stack of ctl_BarChart controls under a ctl_ToolBar and offers it to the host
 * application through IExternGUIControl. The constructor fixes the number of bars. Configuration
 * strings come in through InitBarCharts and SetParameterDataFromString and go back out through
 * GetStringFromParameterData; both methods map the same property names to switch indexes. Ranges
 * come from the CYScaleClass entries of the shared CTrendClassList, and a scale id also serves as
 * the bar index. ActualBarCharts writes each live curve value into the bar with the same index.
 * Toolbar clicks are handled here, and combo box and update calls are passed on through this
 * control's events.
 */
using System;
using System.Drawing;
using System.Collections;
using System.ComponentModel;
using System.Windows.Forms;
using LANTAVIA.Libraries.EventLog;
using RENLENIX.PrivateFunction.Core;
using RENLENIX.PrivateFunction.Trending.Core;
using MIDETRA.DTM.GUI.Interface;
using MIDETRA.DTM.Model.DataModel;
using MIDETRA.DTM.PrivateFunctions;
using IXRIRIO.CommonTools2;

namespace RENLENIX.PrivateFunction.Trending.BarCharts
{
	/// <summary>
	/// User control that shows one bar chart per trend scale.
	/// </summary>
	public class ctl_BarCharts : System.Windows.Forms.UserControl, IExternGUIControl
	{
		private const int INIT_CYCLETIME = 1;
		/// <summary>
		/// Right-hand margin in pixels that the constructor leaves free when it sizes each bar; the
		/// panel's Layout handler does not subtract it.
		/// </summary>
		private const int cBorder = 5;
		#region Configuration Strings

		/// <summary>
		/// Property names used in the configuration strings. Each one maps to a fixed switch index
		/// in GetStringFromParameterData and SetParameterDataFromString, so a new name must be
		/// added to both tables and both switches.
		/// </summary>
		private const string cCfg_Id = "Id";
		private const string cCfg_ToolTip = "ToolTip";
		private const string cCfg_ScaleWithFactor = "ScaleWithFactor";
		private const string cCfg_FontScaleFactor = "FontScaleFactor";
		private const string cCfg_BarColor = "BarColor";
		private const string cCfg_BarBackColor = "BarBackColor";
		private const string cCfg_ScaleBackColor = "ScaleBackColor";
		private const string cCfg_Ruler = "Ruler";
		private const string cCfg_DockingScale = "DockingScale";
		private const string cCfg_XYScale = "XYScale";
		private const string cCfg_YScalePositions = "YScalePos";
		private const string cCfg_CycleTime = "CycleTime";
		private const string cCfg_ActualScaleRanges = "ScaleRanges";
		private const string cCfg_CycleTimeRange = "CycleTimeRange";
		private const string cCfg_CurveButtons = "CurveButtons";
		private const string cCfg_ToolbarButtons = "ToolbarButtons";
		private const string cCfg_BarStartAtZero = "BarStartAtZero";
		private const string cCfg_ForeColor = "ForeColor";
		private const string cCfg_BarChartBackColor = "BarChartBackColor";
		#endregion
		/// <summary>
		/// One bar per scale, created in the constructor. Its index is also used as the scale id
		/// and as the curve index elsewhere in this class.
		/// </summary>
		private ctl_BarChart[] m_BarCharts;
		private ctl_ToolBar ctl_ToolBar1;
		private System.Windows.Forms.Label label1;
		private System.Windows.Forms.Panel pnlBarCharts;

		private CTrendClassList m_TrendClassList = null;
		private CLanguageTable m_LanguageTable = null;

		/// <summary>
		/// Color settings kept as the raw configuration text, so that saving writes back the same
		/// text that was loaded.
		/// </summary>
		private string m_BarBackColor = String.Empty;
		private string m_ScaleBackColor = String.Empty;
		private string m_ForeColor = String.Empty;
		/// <summary>
		/// Stays empty until a BarChartBackColor entry is loaded; while it is empty, setting
		/// BackColor on this control also recolors every bar.
		/// </summary>
		private string m_BarChartBackColor = String.Empty;
		private bool m_BarStartAtZero = false;

		/// <summary>
		/// Set to true by ActualBarCharts once a communication exists during a machine action;
		/// nothing here clears it, and until it is set no bar shows a device value.
		/// </summary>
		private bool m_OnceReadAfterCommunicationSet = false;

		public System.Windows.Forms.ToolTip toolTip1;
		private System.ComponentModel.IContainer components;

		//EVENT//
		public event UpdateDataEventHandler updateDataEvent;

		#region Private Members for Event
		public delegate void ComboBoxesEnterDelegate(object sender, EventArgs e);
		public event ComboBoxesEnterDelegate ComboBoxesEnter;

		public delegate void ComboBoxesDelegate(ctl_CycleTime.eComboBoxes nComboBox, int nValue);
		public event ComboBoxesDelegate ComboBoxesChanged;

		public delegate void CloseDelegate();
		public event CloseDelegate CloseEvent;

		public delegate void SaveSettingsDelegate();
		public event SaveSettingsDelegate SaveSettingsEvent;

		public delegate void UpdateFromDelegate(IFunctionArgument[] a_parameters,
								IAppEnvironment a_env);
		public event UpdateFromDelegate UpdateFromEvent;

		public delegate void UpdateToDelegate(IFunctionArgument[] a_parameters,
								IAppEnvironment a_env);
		public event UpdateToDelegate UpdateToEvent;

		#endregion
		#region Private Members for Function Structure
		private IAppEnvironment m_Env = null;
		#endregion
		#region Constructor, Destructor, InitializeComponent
		public ctl_BarCharts(int aBarCount, CTrendClassList aTrendClassList, CLanguageTable aLanguageTable, IAppEnvironment a_env)
		{
			//
			// Required for Windows Form Designer support
			//
			m_LanguageTable = aLanguageTable;
			m_TrendClassList = aTrendClassList;
			m_Env = a_env;
			// Allocated before InitializeComponent wires the panel's Layout handler, which walks
			// this array; its slots stay null until the loop below fills them.
			m_BarCharts = new ctl_BarChart[aBarCount];
			InitializeComponent();
			ctl_ToolBar1.ButtonsClick += new ctl_ToolBar.ButtonsClickHandler(ctl_ToolBar1_ButtonsClick);
			ctl_ToolBar1.ComboBoxValueChanged += new ctl_ToolBar.ComboBoxHandler(ComboBoxValueChanged);
			ctl_ToolBar1.ComboBoxEnter += new ctl_ToolBar.ComboBoxEnterHandler(ctl_ToolBar1_ComboBoxEnter);
			ctl_ToolBar1.ColorChange += new ctl_ToolBar.ColorChangeHandler(ctl_ToolBar1_ColorChange);


			// Stacks the bars from top to bottom, each starting at the previous one's Bottom, so
			// bars 60 pixels high get tops of 0, 60 and 120. The width is the client width less
			// the bar's Left and cBorder.
			int aBarTop = 0;
			for (int i=0; i < aBarCount; i++)
			{
				ctl_BarChart aBarChart = new ctl_BarChart();
				m_BarCharts[i] = aBarChart; 
				aBarChart.Top = aBarTop;
				aBarChart.Width = this.ClientSize.Width - aBarChart.Left - cBorder;
				// The bars go into the panel rather than into this control, so the panel's
				// AutoScroll can scroll the stack when it is taller than the visible area.
				this.pnlBarCharts.Controls.Add(aBarChart);
				aBarTop = aBarChart.Bottom;
			}
		}//end constructor

		/// <summary>
		/// Detaches the four toolbar handlers attached in the constructor; any exception during
		/// disposal is logged and not rethrown.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			try
			{
				if (disposing)
				{
					if (components != null) 
					{
						components.Dispose();
					}
					ctl_ToolBar1.ButtonsClick -= new ctl_ToolBar.ButtonsClickHandler(ctl_ToolBar1_ButtonsClick);
					ctl_ToolBar1.ComboBoxValueChanged -= new ctl_ToolBar.ComboBoxHandler(ComboBoxValueChanged);
					ctl_ToolBar1.ComboBoxEnter -= new ctl_ToolBar.ComboBoxEnterHandler(ctl_ToolBar1_ComboBoxEnter);
					ctl_ToolBar1.ColorChange -= new ctl_ToolBar.ColorChangeHandler(ctl_ToolBar1_ColorChange);

				}
				base.Dispose( disposing );
			}
			catch(Exception e)
			{
				CTraceLog.TraceErrorException(e);
			}
		}

		#region Component Designer generated code
		/// <summary> 
		/// Required method for Designer support - do not modify 
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			this.components = new System.ComponentModel.Container();
			this.toolTip1 = new System.Windows.Forms.ToolTip(this.components);
			this.ctl_ToolBar1 = new RENLENIX.PrivateFunction.Trending.BarCharts.ctl_ToolBar();
			this.label1 = new System.Windows.Forms.Label();
			this.pnlBarCharts = new System.Windows.Forms.Panel();
			this.SuspendLayout();
			// 
			// ctl_ToolBar1
			// 
			this.ctl_ToolBar1.BtnRangeCatchPushed = false;
			this.ctl_ToolBar1.BtnToolTipPushed = false;
			this.ctl_ToolBar1.CycleTimeVisible = false;
			this.ctl_ToolBar1.Dock = System.Windows.Forms.DockStyle.Top;
			this.ctl_ToolBar1.DockPadding.Top = -1;
			this.ctl_ToolBar1.Location = new System.Drawing.Point(0, 0);
			this.ctl_ToolBar1.Name = "ctl_ToolBar1";
			this.ctl_ToolBar1.Size = new System.Drawing.Size(672, 24);
			this.ctl_ToolBar1.TabIndex = 11;
			// 
			// label1
			// 
			this.label1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
			this.label1.Dock = System.Windows.Forms.DockStyle.Top;
			this.label1.Location = new System.Drawing.Point(0, 24);
			this.label1.Name = "label1";
			this.label1.Size = new System.Drawing.Size(672, 2);
			this.label1.TabIndex = 12;
			// 
			// pnlBarCharts
			// 
			this.pnlBarCharts.AutoScroll = true;
			this.pnlBarCharts.Dock = System.Windows.Forms.DockStyle.Fill;
			this.pnlBarCharts.Location = new System.Drawing.Point(0, 26);
			this.pnlBarCharts.Name = "pnlBarCharts";
			this.pnlBarCharts.Size = new System.Drawing.Size(672, 382);
			this.pnlBarCharts.TabIndex = 13;
			this.pnlBarCharts.Layout += new System.Windows.Forms.LayoutEventHandler(this.pnlBarCharts_Layout);
			// 
			// ctl_BarCharts
			// 
			this.Controls.AddRange(new System.Windows.Forms.Control[] {
																		  this.pnlBarCharts,
																		  this.label1,
																		  this.ctl_ToolBar1});
			this.Name = "ctl_BarCharts";
			this.Size = new System.Drawing.Size(672, 408);
			this.Load += new System.EventHandler(this.ctl_BarCharts_Load);
			this.ResumeLayout(false);
		}
		#endregion

		#endregion
		#region Member Functions needed for IExternGUIControl
		/// <summary>
		/// Hands the host this control itself.
		/// </summary>
		public System.Windows.Forms.Control ExternControl
		{
			get
			{
				return this;
			}
		}

		/// <summary>
		/// Mirrors the pushed state of the toolbar's save-settings button.
		/// </summary>
		public bool SaveSettingEnabled
		{
			get
			{
				return this.ctl_ToolBar1.BtnSaveSettingPushed;
			}
		}

		/// <summary>
		/// Raises CloseEvent before disposing, so subscribers run while the control is not yet
		/// disposed; then it closes the language table's database and reports success.
		/// </summary>
		public bool Close()
		{
			// frees all ressorces
			CloseEvent();
			this.Dispose(true);

			if (m_LanguageTable != null)
				m_LanguageTable.CloseDB();
			return true;
		}

		public void SetLanguage(string a_strLanguage)
		{
			UpdateLanguage(a_strLanguage);
		}

		/// <summary>
		/// Both update calls only relay their arguments to UpdateFromEvent and UpdateToEvent and do
		/// no work of their own.
		/// </summary>
		public void UpdateDataFromExternalControl(
			IFunctionArgument[] a_parameters,
			IAppEnvironment a_env)
		{
			UpdateFromEvent(a_parameters, a_env);
		}

		public void UpdateDataToExternalControl(
			IFunctionArgument[] a_parameters,
			IAppEnvironment a_env)
		{
			UpdateToEvent(a_parameters, a_env);
		}

		/// <summary>
		/// Always reports unlocked, and assignments are ignored.
		/// </summary>
		public bool Locked
		{
			get
			{
				return false;
			}
			set
			{
			}
		}
		#endregion
		#region Functions
		/// <summary>
		/// Linear search of the curve list by CurveId; returns null when no entry matches.
		/// </summary>
		public CCurveClass GetCurveClass(int aId)
		{
			foreach (CCurveClass lCurveClass in m_TrendClassList.CurveList)
			{
				if (lCurveClass.CurveId == aId) return lCurveClass;
			}
			return null;
		}

		/// <summary>
		/// The same linear search over the y-scale list, matched on ScaleId; returns null when no
		/// entry matches.
		/// </summary>
		public CYScaleClass GetScaleClass(int aId)
		{
			foreach (CYScaleClass lYscaleClass in m_TrendClassList.YScaleList)
			{
				if (lYscaleClass.ScaleId == aId) return lYscaleClass;
			}
			return null;
		}

		/// <summary>
		/// Stores the new data range on the scale class only when either bound differs. The bars
		/// are not touched here; SetBarChartsScaleParameter copies the range across on the next
		/// UpdateBarCharts or InitBarCharts.
		/// </summary>
		public void TrendViewerDataRange(short scale, double min, double max)
		{
			CYScaleClass myscale = this.GetScaleClass(scale);
			if (myscale.MinDataRange != min || myscale.MaxDataRange != max)
			{
				myscale.MinDataRange = min;
				myscale.MaxDataRange = max;
			}
		}

		/// <summary>
		/// The same for the actual range, which reaches a bar only while range catch is pushed or
		/// during initialisation.
		/// </summary>
		public void TrendViewerActRange(short scale, double min, double max)
		{
			CYScaleClass myscale = this.GetScaleClass(scale);
			if (myscale.MinActRange != min || myscale.MaxActRange != max)
			{
				myscale.MinActRange = min;
				myscale.MaxActRange = max;
			}
		}

		/// <summary>
		/// The range-catch toolbar button lands here and refreshes every bar from the scale
		/// classes.
		/// </summary>
		public void TrendViewerRangeCatch()
		{
			this.UpdateBarCharts();
		}

		/// <summary>
		/// Copies one scale's ranges into the bar at index aScale, so scale ids must run from 0 to
		/// the bar count minus one. The data range sets both the data bounds and the min/max range.
		/// The actual range is copied only when range catch is pushed or aInit is true; otherwise
		/// the bar keeps its current actual range.
		/// </summary>
		public void SetBarChartsScaleParameter(int aScale, bool aInit)
		{
			//Anpassung der Minimum bzw. Maximum Skalen aktuell vorhandener Bars
			//holt die Scalenrange aus der KlassenListe
			CYScaleClass lYScale = GetScaleClass(aScale);
			this.m_BarCharts[aScale].DataMinRange = lYScale.MinDataRange;
			this.m_BarCharts[aScale].DataMaxRange = lYScale.MaxDataRange;
			this.m_BarCharts[aScale].MinRange = lYScale.MinDataRange;
			this.m_BarCharts[aScale].MaxRange = lYScale.MaxDataRange;

			if (this.ctl_ToolBar1.BtnRangeCatchPushed || aInit) // Range catch active oder erster Aufruf
			{
				this.m_BarCharts[aScale].ActualMinRange = lYScale.MinActRange;
				this.m_BarCharts[aScale].ActualMaxRange = lYScale.MaxActRange;
			}
		}


		/// <summary>
		/// Builds one value string per requested property name for saving. It returns null when
		/// there are no bars or the name array is null. Otherwise the result has one slot per name,
		/// and a slot whose name is unknown or whose read failed stays null after the error is
		/// logged and shown.
		/// </summary>
		public string[] GetStringFromParameterData(
			int aId,
			string[] aPropertyNames)
		{
			#region if (SharedTables.PrimaryTable == null) then fill hash table
			//Initiate the lookup table only whenever this method is called the first time
			if (SharedTables.PrimaryTable == null)
			{
				// Capacity 40 with load factor 0.5 for the 19 names; once the table is stored in
				// SharedTables.PrimaryTable, later calls skip building it.
				Hashtable lPropertyDefintion = new Hashtable(40, 0.5f);
					lPropertyDefintion.Add(cCfg_Id, 0);
					lPropertyDefintion.Add(cCfg_ToolTip, 1);	
					lPropertyDefintion.Add(cCfg_ScaleWithFactor, 2);
					lPropertyDefintion.Add(cCfg_FontScaleFactor, 3);	
					lPropertyDefintion.Add(cCfg_BarChartBackColor, 4);	
					lPropertyDefintion.Add(cCfg_BarColor, 5);
					lPropertyDefintion.Add(cCfg_BarBackColor, 6);
					lPropertyDefintion.Add(cCfg_ScaleBackColor, 7);
					lPropertyDefintion.Add(cCfg_ForeColor, 8);
					lPropertyDefintion.Add(cCfg_Ruler, 9);
					lPropertyDefintion.Add(cCfg_DockingScale, 10);
					lPropertyDefintion.Add(cCfg_XYScale, 11);
					lPropertyDefintion.Add(cCfg_YScalePositions, 12);
					lPropertyDefintion.Add(cCfg_CycleTime, 13);
					lPropertyDefintion.Add(cCfg_ActualScaleRanges, 14);
					lPropertyDefintion.Add(cCfg_CycleTimeRange, 15);
					lPropertyDefintion.Add(cCfg_CurveButtons, 16);
					lPropertyDefintion.Add(cCfg_ToolbarButtons, 17);
					lPropertyDefintion.Add(cCfg_BarStartAtZero, 18);
				SharedTables.PrimaryTable = lPropertyDefintion;
			}//end if (SharedTables.PrimaryTable == null) then fill hash table
			#endregion


			//Do not continue if there isn't any data available

			if (m_BarCharts == null || m_BarCharts.Length < 1)
			{
				return null;
			}

			if (aPropertyNames == null)
			{
				if(m_Env!=null)
				{
					m_Env.ShowMessage(m_LanguageTable.GetRefName("GuiMsgConfigSaveNoDataErr"), m_Env.VersionInformationName, MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1);
				}
				return null;
			}
			else
			{

				int lSize=aPropertyNames.Length;
				string[] MyString=new string[lSize];
				string lCurString = string.Empty;
				string lCurValue = string.Empty;

				for (int i=0;i<lSize;i++)
				{
					try
					{
						lCurString = aPropertyNames[i];
						lCurValue =string.Empty;
						// A null or unknown name gives index -1, which falls to the default branch
						// and throws, so the catch below reports it.
						object lPropertyIndex = (lCurString != null) ? SharedTables.PrimaryTable[lCurString] : null;
						switch (lPropertyIndex != null ? (int)lPropertyIndex : -1)
						{
							case 0: //cCfg_Id
								lCurValue = this.m_TrendClassList.Id.ToString();
								break;
							case 1: //cCfg_ToolTip
								lCurValue = this.ctl_ToolBar1.BtnToolTipPushed.ToString();
								break;
							// Properties that are not written out, like this one, leave an empty
							// string in their slot.
							case 2: //cCfg_ScaleWithFactor
								break;
							case 3: //cCfg_FontScaleFactor
								// Only the first bar's font size is saved; FontSizeUp and
								// FontSizeDown change every bar by the same step.
								lCurValue = this.m_BarCharts[0].FontSize.ToString();
								break;
							case 4: //cCfg_BarChartBackColor
								lCurValue = this.m_BarChartBackColor;
								break;
							case 5: //cCfg_BarColor
								// The bar color is taken from the toolbar and written as a signed
								// ARGB integer, which ColorFromConfiguration reads back through
								// its numeric branch.
								Color aColor = this.ctl_ToolBar1.GetActualColor();
								lCurValue = aColor.ToArgb().ToString();
								break;
							case 6: //cCfg_BarBackColor
								lCurValue = this.m_BarBackColor.ToString();
								break;
							case 7: //cCfg_ScaleBackColor
								lCurValue = this.m_ScaleBackColor.ToString();
								break;
							case 8: //cCfg_ForeColor
								lCurValue = this.m_ForeColor.ToString();
								break;
							case 9: //cCfg_Ruler
								break;
							case 10://cCfg_DockingScale
								break;
							case 11://cCfg_XYScale
								break;
							case 12://cCfg_YScalePositions
								break;
							case 13: //cCfg_CycleTime
								lCurValue = this.ctl_ToolBar1.GetCycleTime().ToString();
								break;
							case 14: //cCfg_ActualScaleRanges
								// Writes the min and max of each bar in bar order, all separated
								// by semicolons. Two bars with ranges 0..100 and -5..5 give
								// "0;100;-5;5", the layout that SetParameterDataFromString splits
								// again.
								string aStr = string.Empty;
								for (int j=0; j < this.m_BarCharts.Length; j++)
								{
									if (j > 0) aStr += ";";
									aStr += this.m_BarCharts[j].ActualMinRange.ToString();
									aStr += ";";
									aStr += this.m_BarCharts[j].ActualMaxRange.ToString();
								}
								lCurValue = aStr;
								break;
							case 15: //cCfg_CycleTimeRange
								break;
							case 16: //cCfg_CurveButtons
								break;
							case 17: //cCfg_ToolbarButtons
								// Visibility of the toolbar buttons as a comma list; see
								// GetToolbarButtons.
								lCurValue = GetToolbarButtons();
								break;
							case 18://cCfg_BarStartAtZero=
								lCurValue = this.m_BarStartAtZero.ToString();
								break;
							default: 
								throw new ApplicationException(m_LanguageTable.GetRefName("GuiMsgConfigPropertyInvalidErr"));
						}//switch (lPropertyIndex) 
						MyString[i]= lCurValue;	
					}
					catch(Exception e)
					{
						// A failure affects only this entry; the loop goes on with the next name.
						CTraceLog.TraceErrorException(e);
						if (this.m_Env != null)
						{
							String lMessage = m_LanguageTable.GetRefName("GuiMsgConfigPropertyErr");
							// The localized text is a format string that receives the property
							// name, the value read so far, and the exception type and message.
							lMessage = String.Format(lMessage, lCurString, lCurValue, e.GetType() + ": " + e.Message);
							m_Env.ShowMessage(lMessage, m_Env.VersionInformationName, MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1);
						}
					}
				}//for (int i=0;i<lSize;i++)
				return MyString;
			}//end else(if (aPropertyNames == null)
		}


		/// <summary>
		/// Applies configuration strings, where aPropertyValues[i] belongs to aPropertyNames[i]. It
		/// returns false when there are no bars or either array is null. Otherwise it returns true,
		/// even if single entries failed and were reported, and then fits the control height to the
		/// bar stack.
		/// </summary>
		public bool SetParameterDataFromString(
			string[] aPropertyNames,
			string[] aPropertyValues
			)
		{
			#region if (SharedTables.SecondaryTable == null) then fill hash table
			//Initiate the lookup table only whenever this method is called the first time
			if (SharedTables.SecondaryTable == null)
			{
				// Same name table as PrimaryTable, built separately into SecondaryTable on first
				// use.
				Hashtable lPropertyDefintion = new Hashtable(40, 0.5f);
				lPropertyDefintion.Add(cCfg_Id, 0);
				lPropertyDefintion.Add(cCfg_ToolTip, 1);	
				lPropertyDefintion.Add(cCfg_ScaleWithFactor, 2);
				lPropertyDefintion.Add(cCfg_FontScaleFactor, 3);	
				lPropertyDefintion.Add(cCfg_BarChartBackColor, 4);	
				lPropertyDefintion.Add(cCfg_BarColor, 5);
				lPropertyDefintion.Add(cCfg_BarBackColor, 6);
				lPropertyDefintion.Add(cCfg_ScaleBackColor, 7);
				lPropertyDefintion.Add(cCfg_ForeColor, 8);
				lPropertyDefintion.Add(cCfg_Ruler, 9);
				lPropertyDefintion.Add(cCfg_DockingScale, 10);
				lPropertyDefintion.Add(cCfg_XYScale, 11);
				lPropertyDefintion.Add(cCfg_YScalePositions, 12);
				lPropertyDefintion.Add(cCfg_CycleTime, 13);
				lPropertyDefintion.Add(cCfg_ActualScaleRanges, 14);
				lPropertyDefintion.Add(cCfg_CycleTimeRange, 15);
				lPropertyDefintion.Add(cCfg_CurveButtons, 16);
				lPropertyDefintion.Add(cCfg_ToolbarButtons, 17);
				lPropertyDefintion.Add(cCfg_BarStartAtZero, 18);
				SharedTables.SecondaryTable = lPropertyDefintion;
			}//end if (SharedTables.SecondaryTable == null) then fill hash table
			#endregion


			//Do not continue if there isn't any data available
			if ( m_BarCharts == null || m_BarCharts.Length < 1)
			{
				return false;
			}

			if (aPropertyNames == null || aPropertyValues == null)
			{
				if(m_Env!=null)
				{
					m_Env.ShowMessage(m_LanguageTable.GetRefName("GuiMsgConfigLoadNoDataErr"), m_Env.VersionInformationName, MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1);
				}
				return false;
			}
			Color lColor;
			string lCurString = string.Empty;
			string lCurValue = string.Empty;

			for (int i=0;i<aPropertyNames.Length;i++)
			{
				try
				{
					lCurString = aPropertyNames[i];
					// If the values array is shorter than the names array, the surplus entries
					// throw here and each one is reported by the catch.
					lCurValue = aPropertyValues[i];
					object lPropertyIndex = (lCurString != null) ? SharedTables.SecondaryTable[lCurString] : null;
					switch (lPropertyIndex != null ? (int)lPropertyIndex : -1) 
					{
						case 0: //cCfg_Id
							break;
						case 1: //cCfg_ToolTip
							// The tooltip flag sets both the toolbar button and every bar's
							// DataWindow; an eToolTip click reaches the bars through
							// SetTrendToolTip.
							bool ipt=Convert.ToBoolean(lCurValue);
							ctl_ToolBar1.BtnToolTipPushed = ipt;
							for (int k=0; k < m_BarCharts.Length; k++)
							{
								m_BarCharts[k].DataWindow = ipt;
							}
							break;
						case 2: //cCfg_ScaleWithFactor
							break;
						case 3: //cCfg_FontScaleFactor
							break;
						case 4: //cCfg_BarChartBackColor
							// The raw text is kept so that saving returns it; once it is
							// non-empty, the BackColor override no longer recolors the bars.
							m_BarChartBackColor = lCurValue;
							lColor = this.ColorFromConfiguration(lCurValue);
							for (int k=0; k < m_BarCharts.Length; k++)
							{
								m_BarCharts[k].BackColor = lColor;
							}
							break;
						case 5: //cCfg_BarColor
							lColor = this.ColorFromConfiguration(lCurValue);
							// The bar color also goes to the toolbar, so GetActualColor returns it
							// on the next save.
							this.ctl_ToolBar1.SetActualColor(lColor);
							for (int k=0; k < m_BarCharts.Length; k++)
							{
								m_BarCharts[k].SetBarColor(lColor);
							}
							break;
						case 6: //cCfg_BarBackColor
							m_BarBackColor = lCurValue;
							lColor = this.ColorFromConfiguration(lCurValue);
							for (int k=0; k < m_BarCharts.Length; k++)
							{
								m_BarCharts[k].BarBackColor = lColor;
							}
							break;
						case 7: //cCfg_ScaleBackColor
							m_ScaleBackColor = lCurValue;
							lColor = this.ColorFromConfiguration(lCurValue);
							for (int k=0; k < m_BarCharts.Length; k++)
							{
								m_BarCharts[k].ScaleBackColor = lColor;
							}
							break;
						case 8: //cCfg_ForeColor
							m_ForeColor = lCurValue;
							lColor = this.ColorFromConfiguration(lCurValue);
							for (int k=0; k < m_BarCharts.Length; k++)
							{
								m_BarCharts[k].ForeColor = lColor;
							}
							break;
						case 9: //cCfg_Ruler
							break;
						case 10://cCfg_DockingScale
							break;
						case 11://cCfg_XYScale
							break;
						case 12://cCfg_YScalePositions
							break;
						case 13: //cCfg_CycleTime
							this.SetCycleTime(Convert.ToInt32(lCurValue));
							break;
						case 14: //cCfg_ActualScaleRanges
							// Splits on semicolons and reads a min and max for each bar at offset
							// bar index times (value count / bar count), using integer division.
							// With "0;100;-5;5" and two bars the step is 4/2 = 2, so bar 0 reads 0
							// and 100 and bar 1 reads -5 and 5. With too few values a read can run
							// past the end and throw, which the catch reports.
							string aValues = lCurValue;
							string aSep = ";";
							char[] aStop = aSep.ToCharArray(); 
							string[] aValueList = aValues.Split(aStop);
							for (int nb = 0; nb < this.m_BarCharts.Length; nb++)
							{
								int offset = nb * (aValueList.Length/this.m_BarCharts.Length);
								this.m_BarCharts[nb].ActualMinRange = System.Convert.ToDouble(aValueList[offset]);
								this.m_BarCharts[nb].ActualMaxRange = System.Convert.ToDouble(aValueList[offset + 1]);
							}
							break;
						case 15: //cCfg_CycleTimeRange
							break;
						case 16: //cCfg_CurveButtons
							break;
						case 17: //cCfg_ToolbarButtons
							// Parses a comma list of button numbers; see SetToolbarButtons.
							this.SetToolbarButtons(lCurValue);
							break;
						case 18://cCfg_BarStartAtZero
							// Also kept in a field so GetStringFromParameterData can write it
							// back.
							this.m_BarStartAtZero = Convert.ToBoolean(lCurValue);
							for (int k=0; k < this.m_BarCharts.Length; k++)
							{
								this.m_BarCharts[k].BarStartAtZero = this.m_BarStartAtZero;
							}
							break;
						default: 
							throw new ApplicationException(m_LanguageTable.GetRefName("GuiMsgConfigPropertyInvalidErr"));
					}//switch (lPropertyIndex) 
				}
				catch(Exception e)
				{
					CTraceLog.TraceErrorException(e);
					if (this.m_Env != null)
					{
						String lMessage = m_LanguageTable.GetRefName("GuiMsgConfigPropertyErr");
						lMessage = String.Format(lMessage, lCurString, lCurValue, e.GetType() + ": " + e.Message);
						m_Env.ShowMessage(lMessage, m_Env.VersionInformationName, MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1);
					}
				}
			}//for (int i=0;i<aPropertyNames.Length;i++)

			// Sets the control height to the bottom of the last bar plus 20 pixels, but never
			// below 200. A stack ending at 150 gives 170, which is raised to 200; one ending at
			// 330 gives 350.
			if (m_BarCharts.Length > 0)
			{
				int height = m_BarCharts[m_BarCharts.Length - 1].Bottom + 20; //Add border to bottom
				if (height < 200) this.Height = 200;
				else              this.Height = height;
			}
			return true;
		}//end 

		/// <summary>
		/// Calls SetParameterDataFromString first and then copies every scale's ranges with aInit
		/// true, so the scale classes' actual ranges replace any loaded from ScaleRanges. When
		/// loading returns false, the toolbar falls back to tooltip pushed and cycle time hidden.
		/// Without a trend class list nothing happens.
		/// </summary>
		public void InitBarCharts(
			string[] aPropertyNames,
			string[] aPropertyValues
			)
		/*Is called when initialising internal Parameters after Creation of the Control
		 * using the Configuration Strings given from Outside*/
		{
			if (this.m_TrendClassList == null) return;
			//Einstellung der Parameter für alle Scalen durch die aPropertyValues
			if (!this.SetParameterDataFromString(aPropertyNames, aPropertyValues))
			{
					this.ctl_ToolBar1.BtnToolTipPushed = true;
					this.ctl_ToolBar1.CycleTimeVisible = false;
			}
			//Einstellen der Scaleparameter
			foreach (CYScaleClass lYScaleClass in m_TrendClassList.YScaleList)
			{
				this.SetBarChartsScaleParameter(lYScaleClass.ScaleId, true);
			}
		}//end InitBarCharts

		/// <summary>
		/// Uses aInit false, so the actual ranges follow the scale classes only while range catch
		/// is pushed.
		/// </summary>
		public void UpdateBarCharts()
		{
			if (this.m_TrendClassList == null) return;
			//Einstellung der Scaleparameter
			foreach (CYScaleClass lYScaleClass in m_TrendClassList.YScaleList)
			{
				this.SetBarChartsScaleParameter(lYScaleClass.ScaleId, false);
			}
		}

		/// <summary>
		/// Forwarded to the toolbar, which holds the cycle time that GetStringFromParameterData
		/// reads back.
		/// </summary>
		public void SetCycleTime(int nValue)
		{
			this.ctl_ToolBar1.SetCycleTime(nValue);
		}

		public void SetTrendToolTip(bool nValue)
		{
			for (int i=0; i < m_BarCharts.Length; i++)
				m_BarCharts[i].DataWindow = nValue;
		}

		/// <summary>
		/// Does nothing without a language table; otherwise it switches the table's language and
		/// lets the toolbar reload its texts from it.
		/// </summary>
		public void UpdateLanguage(string langId)
		{
			if (m_LanguageTable == null) return;

			m_LanguageTable.SetLanguage(langId);
			this.UpdateLanguage();
			this.ctl_ToolBar1.UpdateLanguage(m_LanguageTable);
		}//end UpdateLanguage

		public void UpdateLanguage()
		{
		}//end UpdateLanguage

		/// <summary>
		/// Writes the current curve values into the bars, curve i into bar i.
		/// </summary>
		public void ActualBarCharts(
			CRawDatas a_RawDatas
			)
		{
			try
			{
				// The flag is only ever set here, so once a communication has existed during a
				// machine action, device-sourced curves show their values from then on.
				if (m_Env.Communication != null && m_Env.CurrentAction == TCurrentAction.eMachineAction)
					m_OnceReadAfterCommunicationSet = true;

				for(short i =0; i < a_RawDatas.CurveCount; i++)
				{
					// The raw value times its conversion factor; for example 12.5 with factor 2
					// gives 25, which is both drawn and formatted with the curve's display format.
					double value = a_RawDatas.GetCurveValue(i) * a_RawDatas.GetCurveConvFactor(i);
					string curFormat = a_RawDatas.GetCurveDisplayFormat(i);
					string lCurDisplayValue = CAnsiCFormatter.formatString(curFormat,new object[]{value});										
					this.m_BarCharts[i].Label =  a_RawDatas.GetCurveName(i);
					this.m_BarCharts[i].DisplayValue = lCurDisplayValue;
					this.m_BarCharts[i].BarValue = value;
					this.m_BarCharts[i].Unit = a_RawDatas.GetCurveUnit(i);
					// A bar counts as a device value only if its curve loads from the device and
					// the flag is set. Every other bar is blanked to " NaN ", a NaN bar and no
					// unit, after its label has already been set.
					this.m_BarCharts[i].IsDeviceValue = a_RawDatas.GetCurveDataSource(i) == TDataSource.eLoadFromDevice && m_OnceReadAfterCommunicationSet;
					if ( !this.m_BarCharts[i].IsDeviceValue )
					{
						this.m_BarCharts[i].DisplayValue = " NaN ";
						this.m_BarCharts[i].BarValue = double.NaN;
						this.m_BarCharts[i].Unit = "";
					}
				}//for
			}catch(Exception e)
			{
				// Any exception, such as more curves than bars, ends the loop and is only logged;
				// bars after the failing one keep their previous content.
				CTraceLog.TraceErrorException(e);
			}
		}
		#endregion

		#region Events

		public void UpdateParameterData(object sender, System.EventArgs e)
		{
			// Relays to updateDataEvent only when something is subscribed.
			if (this.updateDataEvent != null)
			{
				updateDataEvent(sender, e); 
			}//end if
		}//end UpdateData

		//////ScaleWithFactor///////
		public void ScaleWithFactorUp(double aValue)
		{
			// Adds the same step to every bar's ScaleWithFactor, and ScaleWithFactorDown subtracts
			// it. The value is not saved, because the ScaleWithFactor property is skipped in both
			// directions.
			for (int i=0; i < this.m_BarCharts.Length; i++)
			{
				this.m_BarCharts[i].ScaleWithFactor += aValue;
			}//end for
		}//end ScaleWithFactorUp

		public void ScaleWithFactorDown(double aValue) 
		{
			for (int i=0; i < this.m_BarCharts.Length; i++)
			{
				this.m_BarCharts[i].ScaleWithFactor -= aValue;
			}
		}//end ScaleWithFactorDown

		//////FontSize///////
		public void FontSizeDown(int aValue) 
		{
			// Changes the font size of all bars by aValue; the toolbar's character buttons use a
			// step of 1, and bar 0's size is the one that gets saved.
			for (int i=0; i < this.m_BarCharts.Length; i++)
			{
				this.m_BarCharts[i].FontSize -= aValue;
			}
		}//end FontSizeDown

		public void FontSizeUp(int aValue) 
		{
			for (int i=0; i < this.m_BarCharts.Length; i++)
			{
				this.m_BarCharts[i].FontSize += aValue;
			}
		}//end FontSizeUp

		private void ctl_BarCharts_Load(object sender, System.EventArgs e)
		{
		}
		
		private void ctl_Archive1_SendErrorMessage(string aStrErrMessage, string aStringCaption)
		{
			// Shows an error box through the environment with the given text and caption.
			m_Env.ShowMessage(aStrErrMessage, aStringCaption, MessageBoxButtons.OK,
				MessageBoxIcon.Error, MessageBoxDefaultButton.Button1);
		}
		
		/// <summary>
		/// Dispatches toolbar clicks; nValue is used only for eToolTip, where it is passed on as
		/// the DataWindow flag.
		/// </summary>
		public void ctl_ToolBar1_ButtonsClick(ctl_ToolBar.eButtonClick nButton, bool nValue)
		{
		
			switch (nButton)
			{
				case ctl_ToolBar.eButtonClick.eRangeCatch:
					this.TrendViewerRangeCatch();
					break;
				case ctl_ToolBar.eButtonClick.eCharUp:
					this.FontSizeUp(1);
					break;
				case ctl_ToolBar.eButtonClick.eCharDown:
					this.FontSizeDown(1);
					break;
				case ctl_ToolBar.eButtonClick.eToolTip:
					this.SetTrendToolTip(nValue);
					break;
				case ctl_ToolBar.eButtonClick.eColor:
					// The color dialog opens only when the environment allows private dialogs;
					// otherwise a warning is shown instead.
					if (!this.m_Env.PrivateDialogEnabled)
					{
						m_Env.ShowMessage(m_LanguageTable.GetRefName("GuiMsgPrivateDialogNotYetEnable"), m_Env.VersionInformationName, MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1);
						break;
					}
					this.ctl_ToolBar1.ShowColorDialog();
					break;
				case ctl_ToolBar.eButtonClick.eSaveSetting:
					SaveSettingsEvent();
					break;
			}
		}

		private void ctl_ToolBar1_ComboBoxEnter(object sender, System.EventArgs e)
		{
			// Combo box entry and value changes are passed on to subscribers of ComboBoxesEnter
			// and ComboBoxesChanged, if there are any.
			if (this.ComboBoxesEnter != null) this.ComboBoxesEnter(sender, e);
		}

		public void ComboBoxValueChanged(
			ctl_CycleTime.eComboBoxes aComboBox, int aValue)
		{
			if (this.ComboBoxesChanged != null) this.ComboBoxesChanged(aComboBox, aValue);
		}

		private void pnlBarCharts_Layout(object sender, System.Windows.Forms.LayoutEventArgs e)
		{
			// Resizes the bars only while the control is wider than 400 pixels; below that they
			// keep their last width. Null slots are skipped because the panel can lay out while
			// the constructor is still filling the array.
			if (this.Width > 400)
			{
				for(int i=0; i < m_BarCharts.Length; i++)
				if (m_BarCharts[i] != null)
				{
					m_BarCharts[i].Width = pnlBarCharts.ClientSize.Width - m_BarCharts[i].Left ;
				}
			}
		}

		private void ctl_ToolBar1_ColorChange(Color aColor)
		{
			// A color picked on the toolbar is applied to every bar.
			for(int i=0; i < m_BarCharts.Length; i++)
			{
				m_BarCharts[i].SetBarColor(aColor);
			}
		}

		/// <summary>
		/// Reads a comma list of 1-based button numbers where a minus sign hides the button.
		/// "1,-2,3" shows the first, hides the second and shows the third, with button n mapping to
		/// eButtonClick value n-1. The toolbar is repositioned afterwards even when the list is
		/// empty.
		/// </summary>
		private void SetToolbarButtons(string aPropertyValue)
		{
			if (aPropertyValue.Length > 0)
			{
				string [] buttons = aPropertyValue.Split(",".ToCharArray());
				foreach(string s in buttons)
				{
					int i = System.Convert.ToInt32(s);
					bool visible = i > 0;
					i = Math.Abs(i);

					ctl_ToolBar.eButtonClick button = (ctl_ToolBar.eButtonClick) ((byte)i -1);
					ctl_ToolBar1.SetButtonVisible(button, visible);
				}//for
			}//if (aPropertyValue.Length > 0)
			ctl_ToolBar1.RePosition();
		}

		private string GetToolbarButtons()
		{
			// The inverse of SetToolbarButtons: numbers 1 up to the button count in toolbar order,
			// with hidden buttons prefixed by a minus, for example "1,-2,3". The result is empty
			// when there are no buttons, and the round trip relies on eButtonClick values
			// following the order of the Buttons collection.
			string lRet = "";

			ToolBar.ToolBarButtonCollection buttons = ctl_ToolBar1.Buttons;
			if (buttons != null && buttons.Count > 0)
			{
				for(int j=1; j <= buttons.Count; j++)
				{
					if (lRet.Length > 0) lRet += ",";
					if (!buttons[j-1].Visible)	lRet += "-";
					lRet += j.ToString();
				}//for
			}//if 
			return lRet;
		}
		#endregion

		//This method is used to load colors defined in the configuration strings
		private Color ColorFromConfiguration(string aColorString)
		{
			// Color.Empty marks that no color has been found yet.
			Color lColor = Color.Empty;
			try
			{
				//try to load color from argb
				if (aColorString.Length > 0 && !Char.IsLetter(aColorString, 0))
				{
					// Text that does not start with a letter is read as a signed ARGB integer; a
					// parse failure is swallowed by the empty catch and leaves the color empty.
					lColor = Color.FromArgb(Convert.ToInt32(aColorString));
				}//if
			}
			catch{}

			//try to load color widh constants
			if (lColor.IsEmpty)
			{
				// Text starting with a letter, or numeric text that failed to parse, goes to
				// CGUIHelpers instead.
				lColor = CGUIHelpers.ColorFromConfiguration(aColorString);
			}
			return lColor;
		}//ColorFromConfiguration

		/* Die BackColor wird auch auf die BarCharts gesetzt,
		 * solange keine eigene BarChartBackColor konfiguriert ist.
		 */
		public override Color BackColor {
			// Sets this control's own color, and the bars' colors too while no BarChartBackColor
			// has been configured; null slots are skipped.
			set {
				base.BackColor = value;
				if (m_BarChartBackColor == String.Empty)
				{
					//change the background color of the bar charts
					for (int k=0; k < m_BarCharts.Length; k++)
					{
						if (m_BarCharts[k] != null) m_BarCharts[k].BackColor = value;
					}//end for
				}//if BarChartBackcolor
			}//end set
		}//BackColor
	}
}
