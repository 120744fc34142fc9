/*
 * A WinForms control that plots live process values as curves in an ActiveX trend viewer. It lists
 * each curve in a C1 FlexGrid legend below the plot and passes value sets to an archive control
 * for recording. InitFlexGrid must run before UpdateLanguage, and InitTrendCtl before
 * InitArchiveCtrl. After that, readings arrive through AddCurvePointsByUpdateToEvent or
 * AddCurvePointsByReadAsyncDone, which fill the viewer, the archive row and the grid's value
 * column. Grid edits, row drags and toolbar clicks go back to the host as events. Viewer and
 * toolbar settings round-trip as parallel name/value string arrays.
 */
using System;
using System.Globalization;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace RENLENIX.PrivateFunction.Trending.Trend
{
	using RENLENIX.PrivateFunction.Core;
	using RENLENIX.PrivateFunction.Archive;
	using LANTAVIA.Libraries.EventLog;
	using RENLENIX.PrivateFunction.Trending.Core;
	using IXRIRIO.CommonTools2;
  using MIDETRA.DTM.PrivateFunctions;
  using MIDETRA.DTM.Model.DataModel;

  /// <summary>
  /// Zusammenfassung für ctlTrend.
  /// </summary>
  public class ctl_DtmTrend : UserControl, MIDETRA.DTM.PrivateFunctions.IExternGUIControl
	{
    /// <summary>
    /// Shared tooltip for the grid. c1FlexGrid1_MouseMove sets its text from the header cell
    /// style's UserData, which UpdateLanguageGridHeaderTooltip fills with translated text.
    /// </summary>
    public System.Windows.Forms.ToolTip toolTip1;

    #region Trend enum

    /// <summary>
    /// Indexes into trendLanguageKeys. eXScaleText selects the key whose translation UpdateLanguage
    /// writes onto x-scale 0 when the control is not in XY mode.
    /// </summary>
    public enum eTrend
		{
			eXScaleText = 0,
		}
		#endregion Trend enum

		#region Trend order
		// the order of this strings has to be equivalent to the order of eTrend enumeration !!!!!
		private string[] trendLanguageKeys = new string[]{	"GuiTrendXScaleText"													  };
		#endregion Trend order

		#region FlexGrid header enum
		/// <summary>
		/// Column indexes of the legend grid, used directly as C1 FlexGrid column numbers.
		/// CreateFlexGridHeader sets Cols.Count to eCount + 1, so eCount itself is a real column,
		/// which InitFlexGrid hides. eScaleID and eCurveID are hidden storage columns that tie each
		/// row to its scale and curve. A curve id of -1 marks a row that stands for a scale rather
		/// than a curve.
		/// </summary>
		public enum eFlexGridHeader
		{
			/// <summary>
			/// Column 0 shows the name of the curve's y-scale (filled by InitFlexGrid);
			/// c1FlexGrid1_BeforeEdit cancels every edit in it.
			/// </summary>
			eEmpty		= 0,
			eScaleID	= 1,
			eCurveID	= 2,
			eValue		= 3,
			eUnit		  = 4,
			eName		  = 5,
			eAuxLines	= 6,
			eThick		= 7,
			eBinary		= 8,
			eArchive	= 9,
			eColor		= 10,
      /// <summary>
      /// ePosition holds each scale's value at the ruler, written by SetGridRulerPos; InitFlexGrid
      /// makes it read-only and greys it.
      /// </summary>
      ePosition = 11,
			eCount		= 12,
		}
		#endregion FlexGrid header enum
		
		#region FlexGrid header order
		// the order of this strings has to be equivalent to the order of eFlexGridHeader enumeration ( eEmpty ignored) !!!!!
		private string[] gridLanguageKeys = new string[]{  "GuiMainGridHeaderFirstColText",
													  "",
													  "",
													  "GuiMainGridHeaderValueText",
													  "GuiMainGridHeaderUnitText",
													  "GuiMainGridHeaderNameText",
													  "GuiMainGridHeaderAuxLinesText",
													  "GuiMainGridHeaderWidthText",
													  "GuiMainGridHeaderBinaryText",
													  "GuiMainGridHeaderArchiveText",
													  "GuiMainGridHeaderColorText",
													  "GuiMainGridHeaderPositionText",
													  ""	
													  
														};

		// the order of this strings has to be equivalent to the order of eFlexGridHeader enumeration ( eEmpty ignored) !!!!!
		private string[] gridLanguageTooltipKeys = new string[]{   "GuiMainGridHeaderFirstColTooltip",
															  "",
															  "",
															  "GuiMainGridHeaderValueTooltip",
															  "GuiMainGridHeaderUnitTooltip",
															  "GuiMainGridHeaderNameTooltip",
															  "GuiMainGridHeaderAuxLinesTooltip",
															  "GuiMainGridHeaderWidthTooltip",
															  "GuiMainGridHeaderBinaryTooltip",
															  "GuiMainGridHeaderArchiveTooltip",
															  "GuiMainGridHeaderColorTooltip",
                                                              "GuiMainGridHeaderPositionTooltip",
															  ""
														};

		// header column texts
		string[] flexGridHeader =  new string[]{  "Parameter",
										   "ScaleId",
										   "CurveId",
										   "Skalenname",
										   "Wert",
										   "Einheit",
										   "Hilfslinie",
										   "Fett",
										   "Binär",
										   "Archiv",
										   "Farbe",
                                           "Position", 
										   "Count"
										   
									   };


		#endregion FlexGrid header order

		#region  Constants
		// cell format
		private const string cCellStyleUnitCurve = "Unit_Curve_";

		// Configuration.
		private const string cCfg_Id                        = "Id";
		/// <summary>
		/// Property names accepted by SetTrendDataFromString and produced by
		/// GetStringFromTrendData. Each one matches one case in both switches. Any other name
		/// raises an ApplicationException, which is logged and reported for that entry alone.
		/// </summary>
		private const string cCfg_ToolTip                   = "ToolTip";
		private const string cCfg_ScaleWithFactor           = "ScaleWithFactor";
		private const string cCfg_FontScaleFactor           = "FontScaleFactor";
		private const string cCfg_BarColor                  = "BarColor";
		private const string cCfg_Ruler                     = "Ruler";
		private const string cCfg_DockingScale              = "DockingScale";
		private const string cCfg_XYScale                   = "XYScale";
		private const string cCfg_YScalePositions           = "YScalePositions";
		private const string cCfg_YScaleAuxRanges           = "YScaleAuxRanges";
		private const string cCfg_CycleTime                 = "CycleTime";
		private const string cCfg_ActualScaleRanges         = "ActualScaleRanges";
		private const string cCfg_CycleTimeRange            = "CycleTimeRange";
		private const string cCfg_CurveButtons              = "CurveButtons";
		private const string cCfg_ToolbarButtons            = "ToolbarButtons";
		/// <summary>
		/// The stored key text is DisplayCurvesOnlyWhileRecording, which differs from the
		/// constant's own name; settings files must use the text.
		/// </summary>
		private const string cCfg_DisplayCurvesWhileRecording	= "DisplayCurvesOnlyWhileRecording";

		private const int MIN_TREND_HEIGHT = 150;
		private const int MIN_TREND_WIDTH = 400;

		#endregion Constants

		#region Delegates

    /// <summary>
    /// Signatures of the events this control raises to its host. Toolbar, grid and archive
    /// notifications are forwarded through them.
    /// </summary>
    public delegate void ComboBoxesEnterDelegate(object sender, EventArgs e);
		public delegate void ComboBoxesDelegate(ctl_CycleTime.eComboBoxes nComboBox, int nValue);
		/// <summary>
		/// Carries a legend row snapshot built by GetDataFromRow after an edit, a colour choice, a
		/// row drag or grid creation, so the host can write it back to its curve and scale model.
		/// </summary>
		public delegate void UpdateGridRowDelegate(CGridRow aGridRow);
		public delegate void CloseDelegate();
    /// <summary>
    /// Host arguments pass through UpdateDataFromExternalControl and UpdateDataToExternalControl
    /// unchanged via these signatures.
    /// </summary>
    public delegate void UpdateFromDelegate(IFunctionArgument[] a_parameters, IAppEnvironment a_env);
    public delegate void UpdateToDelegate(IFunctionArgument[] a_parameters, IAppEnvironment a_env);
    
    public delegate void UpdateDelegate();
    public delegate void SaveSettingsDelegate();

		#endregion

		#region  Diverse variables

		/// <summary>
		/// Grid row last pressed (BeforeMouseDown) or whose colour button was clicked; -1 until
		/// then. DragDrop uses it as the source row, DragDropCheck takes the reference unit from it
		/// and formColor_Closed writes that row back.
		/// </summary>
		private int m_ActRow							= -1;

		/// <summary>
		/// Model holding the curves, y-scales and x-scale. It is set by the constructor and
		/// replaced by InitFlexGrid. Lookups, settings strings and archive columns all walk its
		/// lists in list order, which is what keeps their positional formats aligned.
		/// </summary>
		private CTrendClassListTrend m_TrendClassListTrend = null;

		/// <summary>
		/// Holds the grid only while its own row drag runs. BeforeMouseDown assigns it, DoDragDrop
		/// blocks until the drop, and then it is cleared. As a result, DragOver grants a move only
		/// for drags that started in this grid.
		/// </summary>
		private C1.Win.C1FlexGrid.C1FlexGrid m_TmpGrid = null;
		private CLanguageTable m_LanguageTable = null;
		/// <summary>
		/// Unit tables from InitFlexGrid. They supply each curve's unit combo list and the
		/// same-base-unit test used while dragging rows.
		/// </summary>
		private CDtmUnitTables m_UnitTables = null;

		/// <summary>
		/// Column display widths captured after autosizing, in column order. c1FlexGrid1_Layout
		/// scales visible columns by their share of the sum. While this is null, layout does
		/// nothing. UpdateLanguage writes into it without a null check, so InitFlexGrid must have
		/// run first.
		/// </summary>
		private int[] m_OrginalGridColSize				= null;

    /// <summary>
    /// Host environment: current action, communication object and message boxes. Every message path
    /// checks it for null first.
    /// </summary>
    private IAppEnvironment m_Env = null;
	/// <summary>
	/// Entspricht dem Vertikalen Ruler den der Bediener angeklickt hat.
	/// </summary>
	private TalneFen.TVRuler m_vertRuler = null;

	/// <summary>
	/// When true, AddCurvePoints accepts points only while the archive is recording, and starting a
	/// recording clears the curves first. When false, points are dropped only while recording is
	/// paused. Loaded from the DisplayCurvesOnlyWhileRecording setting.
	/// </summary>
	private bool m_DisplayCurvesWhileRecording	= false;
	/// <summary>
	/// When true, starting a recording also starts cyclic refresh and disables its toggle.
	/// GetCyclicRefreshEnabled then reports false while recording.
	/// </summary>
	private bool m_RecordingInvokesCyclicRefresh = false;

    /// <summary>
    /// Set by SetToolbarButtons to the visibility of the cycle-time button. It selects the data
    /// feed: AddCurvePointsByReadAsyncDone when true, AddCurvePointsByUpdateToEvent when false.
    /// InitTrendCtl turns follow mode on only when it is false.
    /// </summary>
    private bool m_InternCyclicRefresh = false;

    /// <summary>
    /// XY mode, set by InitTrendCtl. The x value comes from the raw data instead of the clock, so
    /// follow mode and InitXScale leave x-scale 0 alone and archive x values are plain numbers.
    /// </summary>
    private bool m_bXYCurve = false;
		#endregion  Diverse variables

    #region ExternControl
    /// <summary>
    /// This exposes the ExternControl to DTM. It is the base for the datamodel.
    /// </summary>
    public System.Windows.Forms.Control ExternControl
    {
      // The control itself is the hosted GUI element.
      get { return this; }
    }

    /// <summary>
    /// Indicates whether the control is locked.
    /// </summary>
    public bool Locked
    {
      // Always reports unlocked; assignments are ignored.
      get { return false; }
      set { }
    }

    #endregion ExternControl

		/// <summary>
		/// Stores the model, language table and environment before InitializeComponent. It then
		/// hands the toolbar a reference to the archive control and lets the toolbar lay out its
		/// buttons before subscribing to the child controls' events.
		/// </summary>
		public ctl_DtmTrend(CTrendClassListTrend aTrendClassListTrend, CLanguageTable aLanguageTable, IAppEnvironment a_env)
		{
      m_LanguageTable = aLanguageTable;
      m_TrendClassListTrend = aTrendClassListTrend;
      m_Env = a_env;

      InitializeComponent();
			ctl_ToolBar1.setArchive(ref ctl_Archive1);
			ctl_ToolBar1.RePosition();

			// -------------- register event handler ------------------------
			// toolbar buttons
			ctl_ToolBar1.ButtonsClick += new RENLENIX.PrivateFunction.Trending.Trend.ctl_ToolBar.ButtonsClickHandler(this.ctl_ToolBar1_ButtonsClick);
			ctl_ToolBar1.ComboBoxValueChanged += new RENLENIX.PrivateFunction.Trending.Trend.ctl_ToolBar.ComboBoxHandler(this.ComboBoxValueChanged);
      ctl_ToolBar1.ComboBoxEnter += new RENLENIX.PrivateFunction.Trending.Trend.ctl_ToolBar.ComboBoxEnterHandler(this.ctl_ToolBar1_ComboBoxEnter);

			// The toolbar's own cyclic refresh start and stop are echoed to follow mode, to the
			// host and to the archive control.
			ctl_ToolBar1.CyclicRefreshStarted += new EventHandler(ctl_ToolBar1_CyclicRefreshStarted);
			ctl_ToolBar1.CyclicRefreshStopped += new EventHandler(ctl_ToolBar1_CyclicRefreshStopped);
			//flex grid
			this.c1FlexGrid1.AfterEdit += new C1.Win.C1FlexGrid.RowColEventHandler(this.c1FlexGrid1_AfterEdit);
			this.c1FlexGrid1.CellButtonClick += new C1.Win.C1FlexGrid.RowColEventHandler(this.c1FlexGrid1_CellButtonClick);
			this.c1FlexGrid1.OwnerDrawCell += new C1.Win.C1FlexGrid.OwnerDrawCellEventHandler(this.c1FlexGrid1_OwnerDrawCell);
			this.c1FlexGrid1.DragOver += new DragEventHandler(this.c1FlexGrid1_DragOver);
			this.c1FlexGrid1.DragDrop += new DragEventHandler(this.c1FlexGrid1_DragDrop);
			this.c1FlexGrid1.BeforeEdit += new C1.Win.C1FlexGrid.RowColEventHandler(this.c1FlexGrid1_BeforeEdit);
			this.c1FlexGrid1.BeforeMouseDown += new C1.Win.C1FlexGrid.BeforeMouseDownEventHandler(this.c1FlexGrid1_BeforeMouseDown);
			this.c1FlexGrid1.MouseMove += new MouseEventHandler(this.c1FlexGrid1_MouseMove);
			// trendviewer
			this.AxTrendViewer1.RulerPosChanged += new AxTalneFen._DDtmTrendViewer31Events_RulerPosChangedEventHandler(this.AxTrendViewer1_RulerPosChanged);
			this.AxTrendViewer1.YScActualRangeChanging += new AxTalneFen._DDtmTrendViewer31Events_YScActualRangeChangingEventHandler(this.AxTrendViewer1_YScActualRangeChanging);
			this.AxTrendViewer1.ClickEvent += new System.EventHandler(this.AxTrendViewer1_ClickEvent);
			this.AxTrendViewer1.YScalePosChanged += new AxTalneFen._DDtmTrendViewer31Events_YScalePosChangedEventHandler(this.AxTrendViewer1_YScalePosChanged);
			this.AxTrendViewer1.CurveChanged += new AxTalneFen._DDtmTrendViewer31Events_CurveChangedEventHandler(this.AxTrendViewer1_CurveChangedEvent);
			// archiv
			this.ctl_Archive1.SendErrorMessage += new RENLENIX.PrivateFunction.Archive.ctl_Archive.SendErrorMessageDelegate(ctl_Archive1_SendErrorMessage);
			this.ctl_Archive1.ArchiveBuffer += new RENLENIX.PrivateFunction.Archive.ctl_Archive.ArchiveBufferDelegate(ctl_Archive1_ArchiveBuffer);
			this.ctl_Archive1.RecordingStarted += new EventHandler(ctl_Archive1_RecordingStarted);
			this.ctl_Archive1.RecordingBreaked += new EventHandler(ctl_Archive1_RecordingBreaked);
			this.ctl_Archive1.RecordingStopped += new EventHandler(ctl_Archive1_RecordingStopped);
			this.ctl_Archive1.AutoArchiveButtonClick += new ToolBarButtonClickEventHandler(ctl_Archive1_AutoArchiveButtonClick);

			// ---------------------------------------------------------------
		}

		/// <summary>
		/// Die verwendeten Ressourcen bereinigen.
		/// </summary>
		protected override void Dispose(bool disposing)
		{
			// Removes the handlers added in the constructor and by the designer before base
			// disposal. Any exception during teardown is logged and not rethrown.
			try
			{
				if( disposing )
				{
					if (components != null) 
					{
						components.Dispose();
					}
					// toolbar buttons
					ctl_ToolBar1.ButtonsClick -= new RENLENIX.PrivateFunction.Trending.Trend.ctl_ToolBar.ButtonsClickHandler(this.ctl_ToolBar1_ButtonsClick);
					ctl_ToolBar1.ComboBoxValueChanged -= new RENLENIX.PrivateFunction.Trending.Trend.ctl_ToolBar.ComboBoxHandler(this.ComboBoxValueChanged);
					ctl_ToolBar1.ComboBoxEnter -= new RENLENIX.PrivateFunction.Trending.Trend.ctl_ToolBar.ComboBoxEnterHandler(this.ctl_ToolBar1_ComboBoxEnter);
					ctl_ToolBar1.CyclicRefreshStarted -= new EventHandler(ctl_ToolBar1_CyclicRefreshStarted);
					ctl_ToolBar1.CyclicRefreshStopped -= new EventHandler(ctl_ToolBar1_CyclicRefreshStopped);
					//flex grid
					this.c1FlexGrid1.AfterEdit -= new C1.Win.C1FlexGrid.RowColEventHandler(this.c1FlexGrid1_AfterEdit);
					this.c1FlexGrid1.CellButtonClick -= new C1.Win.C1FlexGrid.RowColEventHandler(this.c1FlexGrid1_CellButtonClick);
					this.c1FlexGrid1.OwnerDrawCell -= new C1.Win.C1FlexGrid.OwnerDrawCellEventHandler(this.c1FlexGrid1_OwnerDrawCell);
					this.c1FlexGrid1.DragOver -= new DragEventHandler(this.c1FlexGrid1_DragOver);
					this.c1FlexGrid1.DragDrop -= new DragEventHandler(this.c1FlexGrid1_DragDrop);
					this.c1FlexGrid1.BeforeEdit -= new C1.Win.C1FlexGrid.RowColEventHandler(this.c1FlexGrid1_BeforeEdit);
					this.c1FlexGrid1.BeforeMouseDown -= new C1.Win.C1FlexGrid.BeforeMouseDownEventHandler(this.c1FlexGrid1_BeforeMouseDown);
					this.c1FlexGrid1.MouseMove -= new MouseEventHandler(this.c1FlexGrid1_MouseMove);
					// Layout is hooked in InitializeComponent, not in the constructor, but is
					// removed here with the rest.
					this.c1FlexGrid1.Layout -= new LayoutEventHandler(this.c1FlexGrid1_Layout);
					// trendviewer
					this.AxTrendViewer1.RulerPosChanged -= new AxTalneFen._DDtmTrendViewer31Events_RulerPosChangedEventHandler(this.AxTrendViewer1_RulerPosChanged);
					this.AxTrendViewer1.YScActualRangeChanging -= new AxTalneFen._DDtmTrendViewer31Events_YScActualRangeChangingEventHandler(this.AxTrendViewer1_YScActualRangeChanging);
					this.AxTrendViewer1.ClickEvent -= new System.EventHandler(this.AxTrendViewer1_ClickEvent);
					this.AxTrendViewer1.YScalePosChanged -= new AxTalneFen._DDtmTrendViewer31Events_YScalePosChangedEventHandler(this.AxTrendViewer1_YScalePosChanged);
					this.AxTrendViewer1.CurveChanged -= new AxTalneFen._DDtmTrendViewer31Events_CurveChangedEventHandler(this.AxTrendViewer1_CurveChangedEvent);
					// archiv
					this.ctl_Archive1.SendErrorMessage -= new RENLENIX.PrivateFunction.Archive.ctl_Archive.SendErrorMessageDelegate(ctl_Archive1_SendErrorMessage);
					this.ctl_Archive1.ArchiveBuffer -= new RENLENIX.PrivateFunction.Archive.ctl_Archive.ArchiveBufferDelegate(ctl_Archive1_ArchiveBuffer);
					this.ctl_Archive1.RecordingStarted -= new EventHandler(ctl_Archive1_RecordingStarted);
					this.ctl_Archive1.RecordingBreaked -= new EventHandler(ctl_Archive1_RecordingBreaked);
					this.ctl_Archive1.RecordingStopped -= new EventHandler(ctl_Archive1_RecordingStopped);
					this.ctl_Archive1.AutoArchiveButtonClick -= new ToolBarButtonClickEventHandler(ctl_Archive1_AutoArchiveButtonClick);
					//frmMain
					this.splitTrend.SplitterMoved += new SplitterEventHandler(this.splitTrend_SplitterMoved);
					this.splitTrend.MouseDown += new MouseEventHandler(this.splitTrend_MouseDown);
                }
				base.Dispose( disposing );

			}
			catch (System.Exception ex)
			{
				CTraceLog.TraceErrorException(ex);
			}
		}

    /// <summary>
    /// Child controls created by InitializeComponent: the toolbar docked on top, the viewer panel
    /// filling the middle, and the splitter and legend panel with the grid docked at the bottom.
    /// </summary>
    private RENLENIX.PrivateFunction.Trending.Trend.ctl_ToolBar ctl_ToolBar1;
    private RENLENIX.PrivateFunction.Archive.ctl_Archive ctl_Archive1;
    private System.Windows.Forms.Panel pnlLegende;
    private C1.Win.C1FlexGrid.C1FlexGrid c1FlexGrid1;
    private System.Windows.Forms.Panel pnlTrendViewer;
    private AxTalneFen.AxDtmTrendViewer31 AxTrendViewer1;
    private System.Windows.Forms.Splitter splitTrend;
    private Label label1;
    private System.ComponentModel.IContainer components;

		#region Component Designer generated code
		/// <summary> 
		/// Required method for Designer support - do not modify 
		/// the contents of this method with the code editor.
		/// </summary>
		[System.Diagnostics.DebuggerStepThrough()]
    private void InitializeComponent()
    {
      this.components = new System.ComponentModel.Container();
      System.Resources.ResourceManager resources = new System.Resources.ResourceManager(typeof(ctl_DtmTrend));
      this.toolTip1 = new System.Windows.Forms.ToolTip(this.components);
      this.ctl_ToolBar1 = new RENLENIX.PrivateFunction.Trending.Trend.ctl_ToolBar();
      this.ctl_Archive1 = new RENLENIX.PrivateFunction.Archive.ctl_Archive();
      this.pnlLegende = new System.Windows.Forms.Panel();
      this.c1FlexGrid1 = new C1.Win.C1FlexGrid.C1FlexGrid();
      this.splitTrend = new System.Windows.Forms.Splitter();
      this.pnlTrendViewer = new System.Windows.Forms.Panel();
      this.AxTrendViewer1 = new AxTalneFen.AxDtmTrendViewer31();
            this.label1 = new System.Windows.Forms.Label();
      this.pnlLegende.SuspendLayout();
      ((System.ComponentModel.ISupportInitialize)(this.c1FlexGrid1)).BeginInit();
      this.pnlTrendViewer.SuspendLayout();
      ((System.ComponentModel.ISupportInitialize)(this.AxTrendViewer1)).BeginInit();
      this.SuspendLayout();
      // 
      // ctl_ToolBar1
      // 
      this.ctl_ToolBar1.BtnDeleteCurvesEnabled = true;
      this.ctl_ToolBar1.BtnDeleteCurvesPushed = false;
      this.ctl_ToolBar1.BtnRangeCatchEnable = true;
      this.ctl_ToolBar1.BtnRangeCatchPushed = false;
      this.ctl_ToolBar1.BtnRangeCatchVisible = false;
      this.ctl_ToolBar1.BtnRulerPushed = false;
      this.ctl_ToolBar1.BtnSaveSettingPushed = false;
      this.ctl_ToolBar1.BtnScalePosPushed = false;
      this.ctl_ToolBar1.BtnToolTipPushed = false;
      this.ctl_ToolBar1.BtnXYScaleEnabled = true;
      this.ctl_ToolBar1.BtnXYScalePushed = false;
      this.ctl_ToolBar1.Dock = System.Windows.Forms.DockStyle.Top;
      this.ctl_ToolBar1.DockPadding.Top = -1;
      this.ctl_ToolBar1.Location = new System.Drawing.Point(0, 0);
      this.ctl_ToolBar1.Name = "ctl_ToolBar1";
      this.ctl_ToolBar1.Size = new System.Drawing.Size(688, 24);
      this.ctl_ToolBar1.TabIndex = 1;
      // 
      // ctl_Archive1
      // 
      this.ctl_Archive1.BtnBreakEnabled = false;
      this.ctl_Archive1.BtnSettingsEnabled = true;
      this.ctl_Archive1.BtnStartEnabled = true;
      this.ctl_Archive1.BtnStopEnabled = false;
      this.ctl_Archive1.Location = new System.Drawing.Point(0, 0);
      this.ctl_Archive1.Name = "ctl_Archive1";
      this.ctl_Archive1.RecordState = RENLENIX.PrivateFunction.Archive.ctl_Archive.eRecordStates.Stopped;
      this.ctl_Archive1.Size = new System.Drawing.Size(176, 72);
      this.ctl_Archive1.TabIndex = 0;
      // 
      // pnlLegende
      // 
      this.pnlLegende.Controls.Add(this.c1FlexGrid1);
      this.pnlLegende.Dock = System.Windows.Forms.DockStyle.Bottom;
      this.pnlLegende.Location = new System.Drawing.Point(0, 314);
      this.pnlLegende.Name = "pnlLegende";
      this.pnlLegende.Size = new System.Drawing.Size(688, 102);
      this.pnlLegende.TabIndex = 5;
      // 
      // c1FlexGrid1
      // 
      this.c1FlexGrid1.BorderStyle = C1.Win.C1FlexGrid.Util.BaseControls.BorderStyleEnum.None;
      this.c1FlexGrid1.ColumnInfo = "10,1,0,0,0,85,Columns:";
      this.c1FlexGrid1.Dock = System.Windows.Forms.DockStyle.Fill;
      this.c1FlexGrid1.Location = new System.Drawing.Point(0, 0);
      this.c1FlexGrid1.Name = "c1FlexGrid1";
      this.c1FlexGrid1.Rows.Count = 6;
      this.c1FlexGrid1.Rows.DefaultSize = 17;
      this.c1FlexGrid1.Size = new System.Drawing.Size(688, 102);
      this.c1FlexGrid1.TabIndex = 4;
      this.c1FlexGrid1.Layout += new System.Windows.Forms.LayoutEventHandler(this.c1FlexGrid1_Layout);
      // 
      // splitTrend
      // 
      this.splitTrend.BackColor = System.Drawing.SystemColors.ControlDark;
      this.splitTrend.Cursor = System.Windows.Forms.Cursors.HSplit;
      this.splitTrend.Dock = System.Windows.Forms.DockStyle.Bottom;
      this.splitTrend.Location = new System.Drawing.Point(0, 310);
      this.splitTrend.Name = "splitTrend";
      this.splitTrend.Size = new System.Drawing.Size(688, 4);
      this.splitTrend.TabIndex = 6;
      this.splitTrend.TabStop = false;
      this.splitTrend.SplitterMoved += new System.Windows.Forms.SplitterEventHandler(this.splitTrend_SplitterMoved);
      this.splitTrend.MouseDown += new System.Windows.Forms.MouseEventHandler(this.splitTrend_MouseDown);
      // 
      // pnlTrendViewer
      // 
      this.pnlTrendViewer.Controls.Add(this.AxTrendViewer1);
      this.pnlTrendViewer.Dock = System.Windows.Forms.DockStyle.Fill;
      this.pnlTrendViewer.DockPadding.Top = 2;
      this.pnlTrendViewer.Location = new System.Drawing.Point(0, 24);
      this.pnlTrendViewer.Name = "pnlTrendViewer";
      this.pnlTrendViewer.Size = new System.Drawing.Size(688, 286);
      this.pnlTrendViewer.TabIndex = 7;
      // 
      // AxTrendViewer1
      // 
      this.AxTrendViewer1.ContainingControl = this;
      this.AxTrendViewer1.Dock = System.Windows.Forms.DockStyle.Fill;
      this.AxTrendViewer1.Enabled = true;
      this.AxTrendViewer1.Location = new System.Drawing.Point(0, 2);
      this.AxTrendViewer1.Name = "AxTrendViewer1";
      this.AxTrendViewer1.OcxState = ((System.Windows.Forms.AxHost.State)(resources.GetObject("AxTrendViewer1.OcxState")));
      this.AxTrendViewer1.Size = new System.Drawing.Size(688, 284);
      this.AxTrendViewer1.TabIndex = 3;
      this.AxTrendViewer1.CurveAuxChanged += new AxTalneFen._DDtmTrendViewer31Events_CurveAuxChangedEventHandler(this.AxTrendViewer1_CurveAuxChanged);
      // 
      // label1
      // 
      this.label1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
      this.label1.Dock = System.Windows.Forms.DockStyle.Top;
      this.label1.Location = new System.Drawing.Point(0, 24);
      this.label1.Name = "label1";
      this.label1.Size = new System.Drawing.Size(688, 2);
      this.label1.TabIndex = 13;
      // 
      // ctl_DtmTrend
      // 
      this.AutoScroll = true;
      this.Controls.Add(this.label1);
      this.Controls.Add(this.pnlTrendViewer);
      this.Controls.Add(this.splitTrend);
      this.Controls.Add(this.pnlLegende);
      this.Controls.Add(this.ctl_ToolBar1);
      this.Name = "ctl_DtmTrend";
      this.Size = new System.Drawing.Size(688, 416);
      this.Load += new System.EventHandler(this.ctl_DtmTrend_Load);
      this.pnlLegende.ResumeLayout(false);
      ((System.ComponentModel.ISupportInitialize)(this.c1FlexGrid1)).EndInit();
      this.pnlTrendViewer.ResumeLayout(false);
      ((System.ComponentModel.ISupportInitialize)(this.AxTrendViewer1)).EndInit();
      this.ResumeLayout(false);

    }
		#endregion

		#region Properties
		/// <summary>
		/// Enthaelt die Implementierung des TrendViewers.
		/// </summary>
		/// <value></value>
		/// <returns>Implementierung des TrendViewers.</returns>
		public AxTalneFen.AxDtmTrendViewer31 TrendViewer
		{
			get
			{
				return this.AxTrendViewer1;
			}
		}

		/// <summary>
		/// Enthaelt den Status der ToolTips des TrendViewers.
		/// </summary>
		/// <value></value>
		/// <returns>true, bei ToolTips ein. false, bei ToolTips aus.</returns>
		public bool TrendToolTip
		{
			get
			{
				// Viewer tooltips are the viewer's DataWindows flag. Grid header tooltips in
				// c1FlexGrid1_MouseMove appear only while it is on.
				return this.AxTrendViewer1.DataWindows;
			}
			set
			{
				this.AxTrendViewer1.DataWindows = value;
			}
		}

		/// <summary>
		/// Enthaelt den Status des Trendruler des TrendViewers.
		/// </summary>
		/// <value></value>
		/// <returns>true, bei Ruler Anzeige ein. false, bei Ruler ausblenden.</returns>
		public bool TrendRuler
		{
			get
			{
				TalneFen.TVRuler ruler;
				ruler = (TalneFen.TVRuler) this.AxTrendViewer1.Ruler;
				// The ruler's Visible uses -1 for on and 0 for off, and this getter treats only -1
				// as on.
				return (ruler.Visible== -1);
			}
			set
			{
				TalneFen.TVRuler ruler;
				ruler = (TalneFen.TVRuler) this.AxTrendViewer1.Ruler;
				// True becomes -1 and false 0, followed by a redraw so the ruler appears or
				// disappears at once.
				ruler.Visible= value==true?-1:0;
				this.AxTrendViewer1.Refresh();
			}
		}

		/// <summary>
		/// Enthaelt den Status des Skalenepositionierens des TrendViewers.
		/// </summary>
		/// <value></value>
		/// <returns>true, bei Skalenepositionierung ein. false, bei Skalenepositionierung aus.</returns>
		public bool TrendDockingScales
		{
			get
			{
				return this.AxTrendViewer1.DockingScales;
			}
			set
			{
				this.AxTrendViewer1.DockingScales = value;
			}
		}

		/// <summary>
		/// Enthaelt den Faktor des TrendViewers um den angezeigten Achsenteil zu erweitern.
		/// </summary>
		/// <value></value>
		/// <returns>Faktor, um den sich das How erhoeht</returns>
		public double TrendScaleWithUp
		{
			get
			{
				return this.AxTrendViewer1.ScaleWidthFactor;
			}
			set
			{
				// The setter adds to the current width factor rather than replacing it. For
				// example, a factor of 1.0 set with 0.1, as the toolbar button does, becomes 1.1.
				// The getter returns the factor itself.
				this.AxTrendViewer1.ScaleWidthFactor = this.AxTrendViewer1.ScaleWidthFactor + value;
			}
		}

		/// <summary>
		/// Enthaelt den Faktor des TrendViewers um den angezeigten Achsenteil zu verkleinern.
		/// </summary>
		/// <value></value>
		/// <returns>Faktor, um den sich das How verkleinert</returns>
		public double TrendScaleWithDown
		{
			get
			{
				return this.AxTrendViewer1.ScaleWidthFactor;
			}
			set
			{
				// Subtracts from the current factor, so 1.1 set with 0.1 becomes 1.0.
				this.AxTrendViewer1.ScaleWidthFactor = this.AxTrendViewer1.ScaleWidthFactor - value;
			}
		}

		/// <summary>
		/// Enthaelt den Skalierungsfaktor des TrendViewers um die Schriftgroesse zu erhoehen.
		/// </summary>
		/// <value></value>
		/// <returns>Skalierungsfaktor, um den sich die die Schriftgroesse erhoeht.</returns>
		public double TrendCharUp
		{
			get
			{
				return this.AxTrendViewer1.FontScaleFactor;
			}
			set
			{
				// Clears FixedFont, adds the step to FontScaleFactor and redraws; 1.0 plus 0.1
				// gives 1.1.
				this.AxTrendViewer1.FixedFont = false;
				this.AxTrendViewer1.FontScaleFactor = this.AxTrendViewer1.FontScaleFactor + value;
				this.AxTrendViewer1.Refresh();
			}
		}

		/// <summary>
		/// Enthaelt den Skalierungsfaktor des TrendViewers um die Schriftgroesse zu verkleinern.
		/// </summary>
		/// <value></value>
		/// <returns>Skalierungsfaktor, um den sich die die Schriftgroesse verkleinert.</returns>
		public double TrendCharDown
		{
			get
			{
				return this.AxTrendViewer1.FontScaleFactor;
			}
			set
			{
				this.AxTrendViewer1.FixedFont = false;
				// Same as TrendCharUp but subtracting the step, so 1.1 minus 0.1 gives 1.0.
				this.AxTrendViewer1.FontScaleFactor = this.AxTrendViewer1.FontScaleFactor - value;
				this.AxTrendViewer1.Refresh();
			}
		}
    
		/// <summary>
		/// Enthaelt den Modus ob ein oder mehr X-Skalen angezeigt werden. Und ob mehre X-Achsen die gleichen Skalen haben.
		/// </summary>
		/// <value></value>
		/// <returns>SharedMode, ausgewaehlter Modus.</returns>
		public int TrendIdenticalXData
		{
			get
			{
				TalneFen.TVXScale xscale;
				// Uses x-scale 0's Shared value. With 0, AddCurvePoints stamps every curve with
				// the x value. With any other value, it stamps only curve 0.
				xscale = (TalneFen.TVXScale) this.AxTrendViewer1.get_XScale((Int16) 0);
				return xscale.Shared;
			}
			set
			{
				TalneFen.TVXScale xscale;
				xscale = (TalneFen.TVXScale) this.AxTrendViewer1.get_XScale((Int16) 0);
				xscale.Shared = value;
			}
		}

		/// <summary>
		/// Enthaelt den Status der SaveSetting-Button.
		/// </summary>
		/// <value></value>
		/// <returns>true, bei SaveSetting-Button gedrueckt. false, bei SaveSetting-Button nicht gedrueckt.</returns>
		public bool SaveSettingEnabled
		{
			get
			{
				// Pushed state of the toolbar's save-setting button, read by the host.
				return this.ctl_ToolBar1.BtnSaveSettingPushed;
			}
		}

		/// <summary>
		/// Enthaelt den Status der RangeCatch-Button.
		/// </summary>
		/// <value></value>
		/// <returns>true, bei RangeCatch-Button gedrueckt. false, bei RangeCatch-Button nicht gedrueckt.</returns>
		public bool UpdateRangeAndUnitEnabled
		{
			get
			{
				// True while range catch is pushed. SetTrendYScaleParameter then also copies
				// actual ranges, and UpdateGridUnitColumn locks the unit column.
				return this.ctl_ToolBar1.BtnRangeCatchPushed;
			}
		}
		#endregion

		/// <summary>
		/// Erzeugt den Kopf der Datentabelle.
		/// </summary>
		private void CreateFlexGridHeader()
		{
			// Creates eCount + 1 = 13 columns so every enum value is a valid index. UpdateLanguage
			// later overwrites the visible header texts with translations.
			this.c1FlexGrid1.Cols.Count = (Int32) eFlexGridHeader.eCount + 1;
			// Hidden diverse columns (for storage)
			this.c1FlexGrid1[0, 0] = flexGridHeader[0];	// Parameter
			this.c1FlexGrid1[0, (Int32) eFlexGridHeader.eScaleID]	= flexGridHeader[(Int32) eFlexGridHeader.eScaleID];			// ScaleID 
			this.c1FlexGrid1[0, (Int32) eFlexGridHeader.eCurveID]	= flexGridHeader[(Int32) eFlexGridHeader.eCurveID];			// CurveID 
			// Visible columns: header text
			this.c1FlexGrid1[0, (Int32)eFlexGridHeader.eName]	    = flexGridHeader[(Int32) eFlexGridHeader.eName];			// Name (Skalen, Kurvenname) 
			this.c1FlexGrid1[0, (Int32)eFlexGridHeader.eValue]	    = flexGridHeader[(Int32) eFlexGridHeader.eValue];			// Value momentaner Wert der Kurve 
			this.c1FlexGrid1[0, (Int32)eFlexGridHeader.eUnit]	      = flexGridHeader[(Int32) eFlexGridHeader.eUnit];			// Einheit 
			this.c1FlexGrid1[0, (Int32)eFlexGridHeader.eAuxLines]	  = flexGridHeader[(Int32) eFlexGridHeader.eAuxLines];		// Hilfslinie bei analogen Kurven 
			this.c1FlexGrid1[0, (Int32)eFlexGridHeader.eThick]	    = flexGridHeader[(Int32) eFlexGridHeader.eThick];			// Fette Kurvendarstellung 
			this.c1FlexGrid1[0, (Int32)eFlexGridHeader.eBinary]	    = flexGridHeader[(Int32) eFlexGridHeader.eBinary];		  // Binaere Darstellung 
			this.c1FlexGrid1[0, (Int32)eFlexGridHeader.eArchive]	  = flexGridHeader[(Int32) eFlexGridHeader.eArchive];		// Archiv  
			this.c1FlexGrid1[0, (Int32)eFlexGridHeader.eColor]	    = flexGridHeader[(Int32) eFlexGridHeader.eColor];			// Farbe  
			this.c1FlexGrid1[0, (Int32)eFlexGridHeader.ePosition]   = flexGridHeader[(Int32) eFlexGridHeader.ePosition];		  // Position 

		}

		/// <summary>
		/// Set the position of the RulerBar in the grid.
		/// </summary>
		/// <param name="aScaleId">Scale id of the RulerBar.</param>
		/// <param name="aPosition">Position of the RulerBar.</param>
		private void SetGridRulerPos(Int32 aScaleId, string aPosition)
		{
			// Writes the text into the position column of every row on the given scale, so all
			// curves of one scale show the same ruler value. Rows whose curve or scale id cell is
			// empty are skipped, and row 0 is the header.
			for(int row=1;row< this.c1FlexGrid1.Rows.Count;row++)
			{
				object curve = this.c1FlexGrid1[row, (Int32) eFlexGridHeader.eCurveID];
				object scaleId = this.c1FlexGrid1[row, (Int32) eFlexGridHeader.eScaleID];
				if( curve!=null && scaleId!=null )
				{
					if((Int32)scaleId == aScaleId)
					{
						this.c1FlexGrid1[row, (Int32) eFlexGridHeader.ePosition] = aPosition;
					}
				}
			}
		}
		/// <summary>
		/// Setzten den Text einer Spalte im Grid.
		/// </summary>
		/// <param name="aCurveId">Curvenid des Grid.</param>
		/// <param name="aColumn">Spalte.</param>
		/// <param name="aText">Text der Spalte.</param>
		private void SetGridText(Int32 aCurveId, eFlexGridHeader aColumn, string aText)
		{
			// Starts at row 1 to skip the header and writes to every row carrying the curve id,
			// not just the first one found.
			for(int row=1; row< this.c1FlexGrid1.Rows.Count; row++)
			{
				object curve = this.c1FlexGrid1[row, (Int32) eFlexGridHeader.eCurveID];
				if(curve!=null && (Int32) curve == aCurveId)
				{
					this.c1FlexGrid1[row, (Int32) aColumn] = aText;
				}
			}
		}

		/// <summary>
		/// Set the value of given curve in the grid.
		/// </summary>
		/// <param name="aCurveId">Curve id of the curve.</param>
		/// <param name="aYvalue">Value of the curve.</param>
		private void SetGridYValue(Int32 aCurveId, double aYvalue)
		{
			// Uses a fixed pattern, whereas SetGridCurveValue formats with the curve's own
			// DisplayFormat.
			string strYvalue = aYvalue.ToString("0.#,#");
			SetGridText(aCurveId, eFlexGridHeader.eValue, strYvalue);
		}

		/// <summary>
		/// Prufung ob die angeforderte Zelle mit der ausgewaehlten ist Kompatible ist.
		/// </summary>
		/// <param name="aRow">Die Zellen die geprueft werden soll</param>
		/// <returns>true, bei Kompatibilitaet. false, bei Inkompatiblitaet.</returns>
		private bool DragDropCheck(int aRow)
		{
			// Takes the unit of the row under the cursor, which is the scale's unit for a scale
			// row (curve id -1) or the row's unit cell otherwise. It compares that with the unit
			// of the dragged row m_ActRow. DragOver allows the drop only if both share a base unit
			// in the unit tables.
			string baseUnitFrom = string.Empty;
			CYScaleClass yscaleClass;
			if( (Int32) this.c1FlexGrid1[aRow, (Int32)eFlexGridHeader.eCurveID] == -1)
			{
				yscaleClass = GetYScaleClass((Int32) this.c1FlexGrid1[aRow, (Int32)eFlexGridHeader.eScaleID]);
				baseUnitFrom = yscaleClass.Unit;
			}
			else
			{
				baseUnitFrom = (string) this.c1FlexGrid1[aRow, (Int32)eFlexGridHeader.eUnit];
			}
			string baseUnitTo = (string) this.c1FlexGrid1[m_ActRow, (Int32)eFlexGridHeader.eUnit];
			return m_UnitTables.IsSameBaseUnit(baseUnitFrom, baseUnitTo);
		}

		private void SplitTextAndUnit(string textWithUnit, ref string aText, ref string aUnit)
		{
			// Reverses BuildScaleText: "Pressure [bar]" gives aText "Pressure " (trailing space
			// kept) and aUnit "bar". A null text, or one without "[", leaves both references
			// untouched, so callers pre-fill defaults.
			if(textWithUnit==null)return;
			int startUnit = textWithUnit.IndexOf("[");
			if(startUnit>=0)
			{
				aText = textWithUnit.Substring(0, startUnit);
				aUnit = textWithUnit.Substring(startUnit+1);
				aUnit = aUnit.Replace("]", "");
				aUnit = aUnit.Trim();
			}
		}

		private string GetUnitListStyleName(int curveId)
		{
			// One unit combo style per curve; curve 3 gets "Unit_Curve_3". InitFlexGrid creates
			// it, and UpdateFlexGrid finds it again by this name.
			return cCellStyleUnitCurve + curveId.ToString();
		}

		private string GetYScalePositions()
		{
			// Serialises each y-scale in list order as six ';'-separated fields: group, row, col,
			// size, actual min, actual max. Two scales give twelve fields, such as
			// "0;0;1;0.5;0;100;1;0;0;0.5;-5;5". Numbers use the current culture, which
			// SetYScalePositions also parses with.
			string aYPositions = string.Empty;
			foreach(CYScaleClass yscaleClass in m_TrendClassListTrend.YScaleList)
			{
				TalneFen.TVYScale yscale = yscaleClass.TrendScale;
				TalneFen.TVPosition yscalePos = (TalneFen.TVPosition) yscale.Position;
				TalneFen.TVRange range = (TalneFen.TVRange) yscale.Range;

				if (aYPositions.Length == 0)
				{
					aYPositions += yscalePos.group.ToString();
				}
				else
				{
					aYPositions += ";" + yscalePos.group.ToString();
				}
				aYPositions += ";" + yscalePos.row.ToString();
				aYPositions += ";" + yscalePos.col.ToString();
				aYPositions += ";" + yscalePos.size.ToString();
				aYPositions += ";" + range.ActualMin;
				aYPositions += ";" + range.ActualMax;
			}
			return aYPositions;
		}

		private void SetYScalePositions(string aYPositions)
		{
			// Walks the y-scales in the same order as GetYScalePositions and advances six fields
			// per scale, even for binary scales, which it leaves untouched; this keeps each scale
			// on its own slot. SetPosition receives group, col, row, size in that argument order.
			short group, row, col;
			double size;
			int posIndex = 0;
			foreach(CYScaleClass yscaleClass in m_TrendClassListTrend.YScaleList)
			{
				TalneFen.TVYScale yscale = yscaleClass.TrendScale;
				TalneFen.TVRange range = (TalneFen.TVRange) yscale.Range;
				if (!yscaleClass.Binary)
				{
					TalneFen.TVPosition yscalePos = (TalneFen.TVPosition) yscale.Position;
					string dividerString = ";";
					char[] divider = dividerString.ToCharArray();
					string[] axesProperty = aYPositions.Split(divider);
					// Fields posIndex through posIndex+5 must exist. A string with only six fields
					// therefore sets the first scale, and every later scale is skipped.
					if (axesProperty.Length < (posIndex + 6))
					{
						continue;
					}
					group = Convert.ToInt16(axesProperty[posIndex + 0]);
					row = Convert.ToInt16(axesProperty[posIndex + 1]);
					col = Convert.ToInt16(axesProperty[posIndex + 2]);
					size = Convert.ToDouble(axesProperty[posIndex + 3]);
					yscalePos.SetPosition(group, col, row, size);
					range.ActualMin = Convert.ToDouble(axesProperty[posIndex + 4]);
					range.ActualMax =  Convert.ToDouble(axesProperty[posIndex + 5]);
				}
				posIndex+=6;
			}
		}

		/// <summary>
		/// Writes two ';'-separated fields per y-scale: the lower and upper auxiliary line of the
		/// curve that GetCurve returns for the scale's id. Two scales give something like
		/// "10;90;0;5", and SetYScaleAuxRanges reads the pairs back in the same order.
		/// </summary>
		private string GetYScaleAuxRanges()
		{
			string aYScaleAuxRanges = string.Empty;
			foreach(CYScaleClass yscaleClass in m_TrendClassListTrend.YScaleList)
			{
				CCurveClass curveClass = m_TrendClassListTrend.GetCurve(yscaleClass.ScaleId);
				TalneFen.TVCurve curve = curveClass.TrendCurve;
				double min = 0.0;
				double max = 0.0;
				//get aux line range
				min = curve.get_AuxValue(0);
				max = curve.get_AuxValue(1);
				if (aYScaleAuxRanges.Length == 0)
				{
					aYScaleAuxRanges += min.ToString();
				}
				else
				{
					aYScaleAuxRanges += ";" + min.ToString();
				}
				aYScaleAuxRanges += ";" + max.ToString();
			}
			return aYScaleAuxRanges;
		}

		private void SetYScaleAuxRanges(string aYScaleAuxRanges)
		{
			// Advances two fields per scale, binary or not, so later pairs stay aligned. A binary
			// scale's pair is read past and ignored, and a scale whose pair is missing is skipped.
			int axesPropertyIndex = 0;
			double min = 0.0;
			double max = 0.0;
			foreach(CYScaleClass yscaleClass in m_TrendClassListTrend.YScaleList)
			{
				if (!yscaleClass.Binary)
				{
					string dividerString = ";";
					char[] divider = dividerString.ToCharArray();
					string[] axesProperty = aYScaleAuxRanges.Split(divider);
					if (axesProperty.Length < (axesPropertyIndex + 2))
					{
						continue;
					}
					min = Convert.ToDouble(axesProperty[axesPropertyIndex + 0]);
					max = Convert.ToDouble(axesProperty[axesPropertyIndex + 1]);
					CCurveClass curveClass = m_TrendClassListTrend.GetCurve(yscaleClass.ScaleId);
					TalneFen.TVCurve curve = curveClass.TrendCurve;
					curve.set_AuxValue(0, min);
					curve.set_AuxValue(1, max);
				}
				axesPropertyIndex+=2;
			}
		}

		private void SetToolbarButtons(string aPropertyValue)
		{
			// An empty setting keeps the current visibility and only lays the toolbar out again.
			if (aPropertyValue.Length == 0)
			{
				this.ctl_ToolBar1.RePosition();
				return;
			}
			string dividerString = ",";
			char[] divider = dividerString.ToCharArray();
			string[] toolbarButtonArray = aPropertyValue.Split(divider);
			int buttonNr;
			bool buttonVisible;
			// Each comma-separated entry is a 1-based button number, positive for visible and
			// negative for hidden. Numbers 1..buttonCnt address ctl_ToolBar buttons, the next
			// buttonPosCnt address archive buttons, and the next curveButtonCnt address cycle-time
			// buttons. With, say, 12 toolbar and 4 archive values, "3" shows toolbar button 2 and
			// "-14" hides archive position 1. Numbers past the last range are ignored. A
			// non-numeric entry throws after earlier entries have already been applied.
			int buttonCnt = Enum.GetValues(typeof(ctl_ToolBar.eButtonClick)).Length;
			int buttonPosCnt = Enum.GetValues(typeof(ctl_Archive.eButtonsPosition)).Length;
			int curveButtonCnt = Enum.GetValues(typeof(ctl_CycleTime.eButton)).Length;
			int buttonPosMaxNr = buttonCnt + buttonPosCnt;
			int curveButtonMaxNr = buttonPosMaxNr + curveButtonCnt;
			foreach(string toolbarButton in toolbarButtonArray)
			{
				buttonNr =  Convert.ToInt32(toolbarButton);
				buttonVisible = (buttonNr>0);
				buttonNr = Math.Abs(buttonNr);
				if (buttonNr <= buttonCnt)
				{
					//ctl_ToolBar buttons
					ctl_ToolBar.eButtonClick toolbarButtonIndex = (ctl_ToolBar.eButtonClick)(byte)(buttonNr - 1);
					this.ctl_ToolBar1.SetButtonVisible(toolbarButtonIndex, buttonVisible);
				}
				else if (buttonNr <= buttonPosMaxNr)
				{
					//ctl_Archive buttons
					ctl_Archive.eButtonsPosition toolbarButtonIndex = (ctl_Archive.eButtonsPosition)(buttonNr - buttonCnt - 1);
					this.ctl_Archive1.SetButtonVisible(toolbarButtonIndex, buttonVisible);
				}
				else if (buttonNr <= curveButtonMaxNr)
				{
					//ctl_CycleTime buttons
					ctl_CycleTime.eButton toolbarButtonIndex = (ctl_CycleTime.eButton)(buttonNr - buttonPosMaxNr - 1);
					this.ctl_ToolBar1.SetButtonVisible(toolbarButtonIndex, buttonVisible);
					// Showing or hiding the cycle-time button also switches m_InternCyclicRefresh,
					// which decides which AddCurvePointsBy… feed is used.
					if (toolbarButtonIndex == ctl_CycleTime.eButton.eCycleTime)
					{
						m_InternCyclicRefresh = buttonVisible;
					}
				}
			}
			// The toolbar is laid out again once, after all visibility changes.
			this.ctl_ToolBar1.RePosition();
		}

		private string GetToolbarButtons()
		{
			// Produces the format SetToolbarButtons reads. It lists every number from 1 to the sum
			// of the three enum sizes, prefixing hidden buttons with '-', such as "1,-2,3,…".
			// Loading the string back restores the same visibility.
			string result = "";
			int buttonCnt = Enum.GetValues(typeof(ctl_ToolBar.eButtonClick)).Length;
			int buttonPosCnt = Enum.GetValues(typeof(ctl_Archive.eButtonsPosition)).Length;
			int curveButtonCnt = Enum.GetValues(typeof(ctl_CycleTime.eButton)).Length;
			int buttonPosMaxNr = buttonCnt + buttonPosCnt;
			int curveButtonMaxNr = buttonPosMaxNr + curveButtonCnt;
			int maxButtonNr = curveButtonMaxNr;
			for (int buttonNr = 1; buttonNr <= maxButtonNr; buttonNr++)
			{
				if (buttonNr <= buttonCnt)
				{
					if(result.Length > 0)
						result +=",";
					ctl_ToolBar.eButtonClick toolbarButtonIndex = (ctl_ToolBar.eButtonClick)(byte)(buttonNr - 1);
					bool value = this.ctl_ToolBar1.GetButtonVisible(toolbarButtonIndex);
					if( value==false )result += "-";
					result += buttonNr.ToString();
				}
				else if (buttonNr <= buttonPosMaxNr)
				{
					if(result.Length > 0)
						result +=",";
					ctl_Archive.eButtonsPosition toolbarButtonIndex = (ctl_Archive.eButtonsPosition)(buttonNr - buttonCnt - 1);
					bool value = this.ctl_Archive1.GetButtonVisible(toolbarButtonIndex);
					if( value==false )result += "-";
					result += buttonNr.ToString();
				}
				else if (buttonNr <= curveButtonMaxNr)
				{
					if(result.Length > 0)
						result +=",";
					ctl_CycleTime.eButton toolbarButtonIndex = (ctl_CycleTime.eButton)(buttonNr - buttonPosMaxNr - 1);
					bool value = this.ctl_ToolBar1.GetButtonVisible(toolbarButtonIndex);
					if( value==false )result += "-";
					result += buttonNr.ToString();
				}
			}
			return result;
		}

		/// <summary>
		/// Pixel height from the top of the first visible row, header included, to the bottom of
		/// the last visible row. It is 0 when there are no rows or none is visible. With a 17-pixel
		/// header and three visible 17-pixel rows it returns 68.
		/// </summary>
		private int GetFlexGridVisibleRowsHeight()
		{
			C1.Win.C1FlexGrid.RowCollection rows = this.c1FlexGrid1.Rows;
			if (rows == null)
			{
				return 0;
			}
			if (rows.Count <= 0)
			{
				return 0;
			}
			int visibleYStart = 0;
			int visibleYEnd = 0;
			for (int firstVisiblRow = 0; firstVisiblRow < rows.Count; firstVisiblRow++)
			{
				if(rows[firstVisiblRow].Visible)
				{
					visibleYStart = rows[firstVisiblRow].Top;
					break;
				}
			}
			for (int lastVisiblRow = rows.Count - 1; lastVisiblRow >= 0; lastVisiblRow--)
			{
				if (rows[lastVisiblRow].Visible)
				{
					visibleYEnd = rows[lastVisiblRow].Bottom;
					break;
				}
			}
			return visibleYEnd-visibleYStart;
		}

    /// <summary>
    /// Pass-throughs for the host: the cycle time lives in the toolbar, and the other flags live in
    /// the viewer properties above.
    /// </summary>
    public void SetCycleTime(Int32 nValue)
    {
      ctl_ToolBar1.SetCycleTime(nValue);
    }

    public Int32 GetCycleTime()
    {
      return ctl_ToolBar1.GetCycleTime();
    }

    public void SetTrendToolTip(bool nValue)
    {
      this.TrendToolTip=nValue;
    }

    public void SetTrendDockingScales(bool nValue)
    {
      this.TrendDockingScales=nValue;
    }

    public void SetTrendRuler(bool nValue)
    {
      this.TrendRuler=nValue;
    }

    /// <summary>
    /// Maps the toolbar's bool to the viewer's Shared mode as 1 or 0. GetIdenticalXScales reads any
    /// nonzero value back as true.
    /// </summary>
    public void SetIdenticalXScales(bool nValue)
    {
      if(nValue)
				this.TrendIdenticalXData = 1 ;
      else
        this.TrendIdenticalXData = 0 ;
    }

    public bool GetIdenticalXScales()
    {
			if(this.TrendIdenticalXData ==  0)
				return false;
			else
				return true;
    }

		/// <summary>
		/// Set the text of a axe.
		/// </summary>
		/// <param name="aId">Id of the axe.</param>
		public void SetYScaleText(int aId)
		{
			// Builds the "name [unit]" label from the model. The scale id must exist, because
			// GetYScaleClass returns null otherwise.
			CYScaleClass yscaleClass = GetYScaleClass(aId);
			TalneFen.TVYScale yscale = yscaleClass.TrendScale;
			string yscaleFullText = BuildScaleText(yscaleClass.GetName(), yscaleClass.Unit);
			yscale.Text = yscaleFullText;
		}

		/// <summary>
		/// Set the visibility of a axe.
		/// </summary>
		/// <param name="aId">Id of the axe.</param>
		public void SetYScaleVisible(int aId)
		{
			CYScaleClass yscaleClass = GetYScaleClass(aId);
			TalneFen.TVYScale yscale = yscaleClass.TrendScale;
			// Visible and Enabled both follow the model's Visible flag together.
			yscale.Visible = yscaleClass.Visible==true?1:0;
			yscale.Enabled = yscaleClass.Visible==true?1:0;
		}

		/// <summary>
		/// Set the text of a axe.
		/// </summary>
		/// <param name="aId">Id of the axe.</param>
		public void SetXScaleText(short aId, string strName)
		{
			TalneFen.TVXScale xscale;
			// aId is the viewer's x-scale index; this control itself only passes 0.
			xscale = (TalneFen.TVXScale) this.AxTrendViewer1.get_XScale(aId);
			xscale.Text = strName;
		}

		public void RefreshScaleRange(CYScaleClass scaleClass)
		{
			// Copies only the data limits Min and Max and leaves the actual viewed range alone.
			// AfterEdit calls this when a scale stops being binary.
			TalneFen.TVYScale yscale = scaleClass.TrendScale;
			TalneFen.TVRange range = (TalneFen.TVRange) yscale.Range;
			range.Min = scaleClass.MinDataRange;
			range.Max = scaleClass.MaxDataRange;
		}

		public void UpdateLanguage(string langId)
		{
			// Without a language table nothing changes. Otherwise it switches the table's
			// language, then relabels the grid and x-scale, the toolbar and the archive control.
			if(m_LanguageTable==null)return;
			m_LanguageTable.SetLanguage(langId);

			this.UpdateLanguage();
			this.ctl_ToolBar1.UpdateLanguage(m_LanguageTable);
			this.ctl_Archive1.SetLanguage(langId);
		}

		private void UpdateLanguageGridHeaderTooltip(int aColumnIndex, string aLanguageKey)
		{
			// Stores the translated tooltip in the header cell's own style UserData, where
			// c1FlexGrid1_MouseMove reads it. StyleNew gives the header cell its own style, so
			// each column keeps its own text.
			C1.Win.C1FlexGrid.CellRange range = this.c1FlexGrid1.GetCellRange(0, aColumnIndex);//select header column style
			C1.Win.C1FlexGrid.CellStyle style = range.StyleNew;
			if(style!=null)
			{
				style.UserData = m_LanguageTable.GetRefName(aLanguageKey);//set tooltip information in style
				this.c1FlexGrid1.SetCellStyle(0, aColumnIndex, style);
			}
		}

		public void UpdateLanguage()
		{
			// Header texts and tooltips are looked up by column index, so gridLanguageKeys and
			// gridLanguageTooltipKeys must stay in eFlexGridHeader order. The hidden id columns
			// receive no text.
			if(m_LanguageTable!=null)
			{
				//column header
				this.c1FlexGrid1[0, (Int32) eFlexGridHeader.eEmpty]	    = m_LanguageTable.GetRefName(gridLanguageKeys[(Int32) eFlexGridHeader.eEmpty]);				// Parameter 
				this.c1FlexGrid1[0, (Int32) eFlexGridHeader.eName]	    = m_LanguageTable.GetRefName(gridLanguageKeys[(Int32) eFlexGridHeader.eName]);				// Name (Skalen, Kurvenname) 
				this.c1FlexGrid1[0, (Int32) eFlexGridHeader.eValue]	    = m_LanguageTable.GetRefName(gridLanguageKeys[(Int32) eFlexGridHeader.eValue]);				// Value momentaner Wert der Kurve 
				this.c1FlexGrid1[0, (Int32) eFlexGridHeader.eUnit]	    = m_LanguageTable.GetRefName(gridLanguageKeys[(Int32) eFlexGridHeader.eUnit]);				// Einheit 
				this.c1FlexGrid1[0, (Int32) eFlexGridHeader.eAuxLines]	= m_LanguageTable.GetRefName(gridLanguageKeys[(Int32) eFlexGridHeader.eAuxLines]);		  // Hilfslinie bei analogen Kurven 
				this.c1FlexGrid1[0, (Int32) eFlexGridHeader.eThick]	    = m_LanguageTable.GetRefName(gridLanguageKeys[(Int32) eFlexGridHeader.eThick]);				// Fette Kurvendarstellung 
				this.c1FlexGrid1[0, (Int32) eFlexGridHeader.eBinary]	  = m_LanguageTable.GetRefName(gridLanguageKeys[(Int32) eFlexGridHeader.eBinary]);			  // Binaere Darstellung 
				this.c1FlexGrid1[0, (Int32) eFlexGridHeader.eArchive]	  = m_LanguageTable.GetRefName(gridLanguageKeys[(Int32) eFlexGridHeader.eArchive]);			// Archiv  
				this.c1FlexGrid1[0, (Int32) eFlexGridHeader.eColor]	    = m_LanguageTable.GetRefName(gridLanguageKeys[(Int32) eFlexGridHeader.eColor]);			  // Farbe  
				this.c1FlexGrid1[0, (Int32) eFlexGridHeader.ePosition]	= m_LanguageTable.GetRefName(gridLanguageKeys[(Int32) eFlexGridHeader.ePosition]);		// Position  


				this.UpdateLanguageGridHeaderTooltip((Int32) eFlexGridHeader.eEmpty,	gridLanguageTooltipKeys[(Int32) eFlexGridHeader.eEmpty]);
				this.UpdateLanguageGridHeaderTooltip((Int32) eFlexGridHeader.eName,		gridLanguageTooltipKeys[(Int32) eFlexGridHeader.eName]);
				this.UpdateLanguageGridHeaderTooltip((Int32) eFlexGridHeader.eValue,	gridLanguageTooltipKeys[(Int32) eFlexGridHeader.eValue]);
				this.UpdateLanguageGridHeaderTooltip((Int32) eFlexGridHeader.eUnit,	  gridLanguageTooltipKeys[(Int32) eFlexGridHeader.eUnit]);
				this.UpdateLanguageGridHeaderTooltip((Int32) eFlexGridHeader.eAuxLines,	gridLanguageTooltipKeys[(Int32) eFlexGridHeader.eAuxLines]);
				this.UpdateLanguageGridHeaderTooltip((Int32) eFlexGridHeader.eThick,	gridLanguageTooltipKeys[(Int32) eFlexGridHeader.eThick]);
				this.UpdateLanguageGridHeaderTooltip((Int32) eFlexGridHeader.eBinary,	gridLanguageTooltipKeys[(Int32) eFlexGridHeader.eBinary]);
				this.UpdateLanguageGridHeaderTooltip((Int32) eFlexGridHeader.eArchive,gridLanguageTooltipKeys[(Int32) eFlexGridHeader.eArchive]);
				this.UpdateLanguageGridHeaderTooltip((Int32) eFlexGridHeader.eColor,	gridLanguageTooltipKeys[(Int32) eFlexGridHeader.eColor]);
				this.UpdateLanguageGridHeaderTooltip((Int32) eFlexGridHeader.ePosition,	gridLanguageTooltipKeys[(Int32) eFlexGridHeader.ePosition]);

				// Translated headers change text widths, so the columns are autosized and the
				// width snapshot is retaken. PerformLayout then runs c1FlexGrid1_Layout, which
				// stretches them to the grid width again.
				this.c1FlexGrid1.AutoSizeCols();
				int index = 0;
				foreach(C1.Win.C1FlexGrid.Column orginalColumn in this.c1FlexGrid1.Cols)
				{
					m_OrginalGridColSize[index] = orginalColumn.WidthDisplay;
					index++;
				}
				this.c1FlexGrid1.PerformLayout();


				// In XY mode the x-scale label carries the configured axis name and unit from
				// SetTrendXScaleParameter, so it is not replaced by the translated label.
				if(!m_bXYCurve)
						SetXScaleText((Int16) 0, this.m_LanguageTable.GetRefName(trendLanguageKeys[(Int32) eTrend.eXScaleText]));// Name at XScale
			}
		}

		/// <summary>
		/// Inserts CurvePoints from DtmCommunicationsRead event into trendviewer only while there is a DtmCommunicationsRead running and not after there is a right CVTV-function working
		/// </summary>
		/// <param name="a_RawDatas">RawDatas</param>
		public void AddCurvePointsByUpdateToEvent(CRawDatas a_RawDatas)
		{
			// Used only while the internal cyclic refresh is off and the host's current action is
			// the trend. AddCurvePointsByReadAsyncDone covers the opposite refresh state, so a
			// reading enters through at most one of the two.
			if (this.m_InternCyclicRefresh==true)
				return;
			if(this.m_Env.CurrentAction != TCurrentAction.eTrend)
				return;
			AddCurvePoints(a_RawDatas);
		}
		/// <summary>
		/// Inserts CurvePoints from DtmCommunicationsReadAsyncDone event into trendviewer only while there is a DtmCommunicationsReadAsyncDone running and not after there is a right CVTV-function working
		/// </summary>
		/// <param name="a_RawDatas">RawDatas</param>
		public void AddCurvePointsByReadAsyncDone(CRawDatas a_RawDatas)
		{
			if (this.m_InternCyclicRefresh==false)
				return;
			AddCurvePoints(a_RawDatas);
		}

		/// <summary>
		/// Insert the actual XY-value into the trendviewer and archive if necessary.
		/// </summary>
		/// <param name="a_RawDatas">RawData from the PLC</param>
		private void AddCurvePoints(CRawDatas a_RawDatas)
		{
			// Recording-state filter. With display-only-while-recording, every state except
			// Recording drops the point. Otherwise only a paused (Breaked) recording drops it.
			if (m_DisplayCurvesWhileRecording)
			{
				if (this.ctl_Archive1.RecordState!=ctl_Archive.eRecordStates.Recording)return;
			}
			else
			{
				if (this.ctl_Archive1.RecordState==ctl_Archive.eRecordStates.Breaked)return;
			}
			try
			{
				// Archive row layout: slot 0 holds x, then two slots per curve in list order
				// (value, state). Three curves give 7 slots, with curve 2 in slots 5 and 6. A
				// non-archived curve gets an empty value slot and a null state slot.
				string[] curveValues = new string[a_RawDatas.CurveCount*2+1];//Make a field to contain all Values of trendviewer and archiv files.
				//process one Curve
				double dTimeStamp = 0.0;
				if(!m_bXYCurve)
				{
					// In time mode x is the current UTC time as an OLE date for the viewer, while
					// the archive gets the local time as text.
					DateTime time = DateTime.UtcNow;
					curveValues[0] = time.ToLocalTime().ToString();
					dTimeStamp = time.ToOADate();//Update TimeStamp (Xvalue) from all curves.
				}
				else
				{
					// In XY mode x is the raw value at index -1 times its conversion factor, such
					// as 250 × 0.1 = 25.0. The same number is archived as text.
					dTimeStamp = a_RawDatas.GetCurveValue(-1)*a_RawDatas.GetCurveConvFactor(-1);// GetCurveValue(-1) for Xvalue of the XY-Curve
					curveValues[0]=dTimeStamp.ToString();
				}
				int archiveIndex = 0;
  			    for (short curveIndex = 0; curveIndex < a_RawDatas.CurveCount; curveIndex++)
				{
					// Raw data curve i is paired with model curve i through GetCurve(i).
					CCurveClass curveClass = m_TrendClassListTrend.GetCurve((int)curveIndex);
					TalneFen.TVCurve curve = curveClass.TrendCurve;
					TalneFen.TVData trendData = (TalneFen.TVData) curve.Data;
					double yConversionFactor = a_RawDatas.GetCurveConvFactor(curveIndex);
					double actualRawValue = a_RawDatas.GetCurveValue(curveIndex)*yConversionFactor;
					// Writing yValue hands the scaled reading to the viewer. SetGridCurveValue
					// later reads it back for the value column.
					trendData.yValue = actualRawValue;
					// The archive gets the value after the viewer's gain and offset: 2.0 with gain
					// 10 and offset 5 is stored as 25, together with the viewer's state.
					if (curveClass.Archive)
					{
						//save all value of the archiv marked curves
						curveValues[archiveIndex+1] = GetUnitConvertedValue(actualRawValue, trendData.YGain, trendData.YOffset).ToString();
						curveValues[archiveIndex+2] = trendData.State.ToString();
					}
					else
					{
						curveValues[archiveIndex+1] = string.Empty;
					}
					// With separate x data (0), each curve gets the x value. With shared x data,
					// only curve 0 does.
					int sharedMode = this.TrendIdenticalXData;
					if(sharedMode == 0)
					{
						trendData.xValue = dTimeStamp;
					}
					else if (curveIndex == 0)
					{
						trendData.xValue = dTimeStamp;
					}
					archiveIndex = archiveIndex+2;
				}
				// The grid values are refreshed only after the archive call succeeds. Any
				// exception in this block is logged and the reading is dropped.
				ctl_Archive1.SaveCurvePointsSet(curveValues, false);
				this.SetGridCurveValues();
			}
			catch (Exception ex)
			{
				CTraceLog.TraceErrorException(ex);
			}
		}

		/// <summary>
		/// Lets the archive control store its settings under aId.
		/// </summary>
		public void SaveArchiveSettings(Int32 aId)
		{
			ctl_Archive1.SaveSettings(aId);
		}

		/// <summary>
		/// Writes every point still held in the viewer's buffers to the archive, one row per buffer
		/// position, up to the longest archived curve. For A (archived, 5 points), B (not archived)
		/// and C (archived, 8 points), it writes 8 rows of 7 slots. x goes in slot 0, A in slots
		/// 1–2 and C in slots 5–6, while B's slots stay null.
		/// </summary>
		public void SaveArchiveBuffer()
		{
			try
			{
				int maxCurvePointsSetCount = 0;
				int curveCount = 0;
				foreach(CCurveClass curveClass in this.m_TrendClassListTrend.CurveList)
				{
					TalneFen.TVCurve curve = curveClass.TrendCurve;
					TalneFen.TVData curveData = (TalneFen.TVData) curve.Data;
					if (curveClass.Archive)
					{
						curveCount++;
					}
					if (curveClass.Archive && curveData.GetYDataCount()>maxCurvePointsSetCount)
					{
						maxCurvePointsSetCount = curveData.GetYDataCount();
					}
				}
				string[] curveValues = new string[(this.m_TrendClassListTrend.CurveList.Count*2)+1];
				curveValues[0] = string.Empty;
				//process remaining curvepoints
				for (int buffPosition = 0; buffPosition < maxCurvePointsSetCount; buffPosition++)
				{
					// The row's x value comes from the first archived curve reached at this
					// position and is reused for the rest of the row.
					curveValues[0] = string.Empty;
					int archiveIndex = 0;
					foreach(CCurveClass curveClass in this.m_TrendClassListTrend.CurveList)
					{
						if (curveClass.Archive)
						{
							TalneFen.TVCurve curve = curveClass.TrendCurve;
							TalneFen.TVData curveData = (TalneFen.TVData) curve.Data;
							object xDataArray = null;
							object xStateArray = null;
							if (curveValues[0] == string.Empty)
							{
								curveData.GetXData(buffPosition, ref xDataArray, 1);
								double[] xData = (double[]) xDataArray;
								string timeStamp = string.Empty;
								if(xData != null && xData.Length > 0)
								{
									if(m_bXYCurve==false)
									{
										// In time mode, buffered x values are UTC OLE dates and
										// are written as local time text, matching what
										// AddCurvePoints archives.
										DateTime time = DateTime.FromOADate(xData[0]);
										timeStamp = time.ToLocalTime().ToString();
									}
									else
										timeStamp = xData[0].ToString();
								}
								curveValues[0] = timeStamp;
							}
							xDataArray = null;
							xStateArray = null;
							curveData.GetYData(buffPosition, ref xDataArray, ref xStateArray, 1, 1);
							double[] yData = (double[]) xDataArray;
							int[] yState = (int[]) xStateArray;
							if(yData != null && yData.Length > 0)
							{
								curveValues[archiveIndex+1] = GetUnitConvertedValue(yData[0], curveData.YGain, curveData.YOffset).ToString();
							}
							else
							{
								curveValues[archiveIndex+1] = "0";
							}
							if(yState != null && yState.Length > 0)
							{
								curveValues[archiveIndex+2] = yState[0].ToString();
							}
							else
							{
								curveValues[archiveIndex+2] = "0";
							}
						}
						archiveIndex += 2;
					}
					ctl_Archive1.SaveCurvePointsSet(curveValues, true);
				}
			}
			catch (Exception ex)
			{
				CTraceLog.TraceErrorException(ex);
			}
		}

		/// <summary>
		/// Set followmode of the XScale
		/// </summary>
		/// <param name="aFollowMode"></param>
		private void SetFollowMode(bool aFollowMode)
		{
			// In XY mode x comes from the raw data, so follow mode on x-scale 0 is left unchanged.
			if (m_bXYCurve)return;
			TalneFen.TVXScale xscale =  (TalneFen.TVXScale) this.AxTrendViewer1.get_XScale((Int16) 0);
			xscale.FollowMode = aFollowMode ? 1 : 0;
		}

		/// <summary>
		/// Initialize the XScale rangeset
		/// </summary>
		public void InitXScale()
		{
			if(m_bXYCurve )return;
			TalneFen.TVXScale xscale =  (TalneFen.TVXScale) this.AxTrendViewer1.get_XScale((Int16) 0);
			// Centres the visible x range on now with one minute either side, in the same UTC OLE
			// date form as stamped points. At 12:00 UTC it shows 11:59 to 12:01.
			DateTime now = DateTime.UtcNow;
			//XScale ActualMax for init after deleting all curves
			TalneFen.TVRange xscaleRangeValues = (TalneFen.TVRange) xscale.Range;
			xscaleRangeValues.ActualMax = now.AddMinutes(1).ToOADate();
			xscaleRangeValues.ActualMin = now.AddMinutes(-1).ToOADate();
		}

		/// <summary>
		/// Enables or disables the cyclic refresh controls in the toolbar and the archive together.
		/// </summary>
		public void SetCyclicRefreshEnabled(bool aEnabled)
		{
			this.ctl_ToolBar1.SetCyclicRefreshEnabled(aEnabled);
			this.ctl_Archive1.SetCyclicRefreshEnabled(aEnabled);
		}

		// stellt den zyklischen Modus zum drucken oder anzeigen der Werte in und Aus
		public void SetCyclicRefresh(bool aStart)
		{
			// Follow mode and the toolbar state change first, then the host is told.
			// CyclicRefreshStarted or CyclicRefreshStopped is invoked directly, so a handler must
			// be attached.
			SetFollowMode(aStart);
			this.ctl_ToolBar1.SetCyclicRefresh(aStart);
			if (aStart)
			{
				this.CyclicRefreshStarted(this, new EventArgs());
			}
			else
			{
				this.CyclicRefreshStopped(this, new EventArgs() );
			}
		}

    /// <summary>
    /// Raises updateDataEvent for any subscribers, passing on the caller's sender and arguments.
    /// </summary>
    public void PerformUpdateDataFromExternalControl(object sender, EventArgs e)
    {
      if (this.updateDataEvent != null)
      {
        this.updateDataEvent(sender, e);
      }
    }

    public bool GetCyclicRefreshEnabled(ICommunication aCommunication)
    {
      // Cyclic refresh needs a communication object. When recording drives the refresh, it is also
      // reported unavailable while recording.
      bool enabled = (aCommunication != null);
      if (this.m_RecordingInvokesCyclicRefresh)
      {
        enabled = enabled && (this.ctl_Archive1.RecordState != ctl_Archive.eRecordStates.Recording);
      }
      return enabled;
    }

    private void ctl_DtmTrend_Load(object sender, System.EventArgs e)
    {
      // Manual modes leave starting a drag and accepting a drop to BeforeMouseDown, DragOver and
      // DragDrop.
      this.c1FlexGrid1.DragMode = C1.Win.C1FlexGrid.DragModeEnum.Manual;
      this.c1FlexGrid1.DropMode = C1.Win.C1FlexGrid.DropModeEnum.Manual;
    }

    #region Ctl events

    // called after DTM grid updates are initiated
    public event MIDETRA.DTM.PrivateFunctions.UpdateDataEventHandler updateDataEvent;
		/// <summary>
		/// Host-facing events. CloseEvent, UpdateEvent, SaveSettingsEvent, UpdateGridRow,
		/// UpdateFromEvent, UpdateToEvent and the cyclic refresh pair are invoked without a null
		/// check. The host must therefore subscribe to them before the actions that raise them.
		/// </summary>
		public event RENLENIX.PrivateFunction.Trending.Trend.ctl_DtmTrend.ComboBoxesEnterDelegate ComboBoxesEnter;
		public event RENLENIX.PrivateFunction.Trending.Trend.ctl_DtmTrend.ComboBoxesDelegate ComboBoxesChanged;
		public event RENLENIX.PrivateFunction.Trending.Trend.ctl_DtmTrend.UpdateGridRowDelegate UpdateGridRow;
		public event RENLENIX.PrivateFunction.Trending.Trend.ctl_DtmTrend.CloseDelegate CloseEvent;
    public event UpdateFromDelegate UpdateFromEvent;
    public event UpdateToDelegate UpdateToEvent;

    public event System.EventHandler CyclicRefreshStarted;
		public event System.EventHandler CyclicRefreshStopped;

		public event RENLENIX.PrivateFunction.Trending.Trend.ctl_DtmTrend.UpdateDelegate UpdateEvent;
		public event RENLENIX.PrivateFunction.Trending.Trend.ctl_DtmTrend.SaveSettingsDelegate SaveSettingsEvent;

		// ------------- events archive -----------------
		private void ctl_Archive1_SendErrorMessage(string aStrErrMessage, string aStringCaption)
		{
      // Archive error texts are shown only when an environment is present.
      if (this.m_Env != null)
      {
        this.m_Env.ShowMessage(aStrErrMessage, aStringCaption, MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1);
      }
		}
		
		private void ctl_Archive1_ArchiveBuffer()
		{
			// The archive asks for the viewer's buffered points, and SaveArchiveBuffer sends them
			// row by row.
			SaveArchiveBuffer();
		}

		private void ctl_Archive1_RecordingStarted(object sender, System.EventArgs e)
		{
			// With display-only-while-recording, old curve data is deleted and the x range is
			// reset, so the plot starts empty when recording begins.
			if (m_DisplayCurvesWhileRecording && ctl_Archive1.RecordState == ctl_Archive.eRecordStates.Recording)
			{
				DeleteCurves();
				//XScale ActualMax for init after deleting all curves
				InitXScale();
			}
			// When recording drives refresh, refresh starts and its toggle is disabled;
			// RecordingStopped reverses both.
			if (m_RecordingInvokesCyclicRefresh)
			{
				SetCyclicRefresh(true);
				SetCyclicRefreshEnabled(false);
			}
			// Range catch is disabled while recording, and UpdateGridUnitColumn then locks and
			// greys the unit column.
			this.ctl_ToolBar1.BtnRangeCatchEnable = false;
			UpdateGridUnitColumn();
		}
		
		private void ctl_Archive1_RecordingStopped(object sender, System.EventArgs e)
		{
			if (m_RecordingInvokesCyclicRefresh)
			{
				SetCyclicRefresh(false);
				SetCyclicRefreshEnabled(true);
			}
			this.ctl_ToolBar1.BtnRangeCatchEnable = true;
			UpdateGridUnitColumn();
		}
		
		private void ctl_Archive1_RecordingBreaked(object sender, System.EventArgs e)
		{
		}
		
		private void ctl_Archive1_AutoArchiveButtonClick(object sender, System.Windows.Forms.ToolBarButtonClickEventArgs e)
		{
			// A pushed auto-archive button disables range catch and, through UpdateGridUnitColumn,
			// locks the unit column.
			this.ctl_ToolBar1.BtnRangeCatchEnable = !e.Button.Pushed;
			UpdateGridUnitColumn();
		}

    // ------------- events ToolBar -------------------
    public void ctl_ToolBar1_ButtonsClick(ctl_ToolBar.eButtonClick nButton, bool nValue)
    {
      // Range catch first refreshes the unit column's edit state, then asks the host for new
      // ranges through UpdateEvent. The font and scale width buttons step by 0.1 through the
      // additive properties. Toggle buttons pass their pushed state nValue.
      switch (nButton)
      {
        case ctl_ToolBar.eButtonClick.eRangeCatch:
          this.UpdateGridUnitColumn();
          this.TrendViewerRangeCatch();
          break;
        case ctl_ToolBar.eButtonClick.eMeaCatch:
          this.TrendViewerMeaCatch();
          break;
        case ctl_ToolBar.eButtonClick.eCharUp:
          this.TrendCharUp = 0.1;
          break;
        case ctl_ToolBar.eButtonClick.eCharDown:
          this.TrendCharDown = 0.1;
          break;
        case ctl_ToolBar.eButtonClick.eScaleWithUp:
          this.TrendScaleWithUp = 0.1;
          break;
        case ctl_ToolBar.eButtonClick.eScaleWithDown:
          this.TrendScaleWithDown = 0.1;
          break;
        case ctl_ToolBar.eButtonClick.eToolTip:
          this.SetTrendToolTip(nValue);
          break;
        case ctl_ToolBar.eButtonClick.eRuler:
          this.SetTrendRuler(nValue);
          break;
        case ctl_ToolBar.eButtonClick.eScalePos:
          this.SetTrendDockingScales(nValue);
          break;
        case ctl_ToolBar.eButtonClick.eXYScale:
          SetIdenticalXScales(nValue);
          break;
        case ctl_ToolBar.eButtonClick.eDeleteCurves:
          this.DeleteCurves();
          break;
        case ctl_ToolBar.eButtonClick.eSaveSetting:
          this.SaveSettingsEvent();
          break;
        case ctl_ToolBar.eButtonClick.eSeparator:
          break;
      }
    }

    private void ctl_ToolBar1_ComboBoxEnter(object sender, System.EventArgs e)
    {
        if (this.ComboBoxesEnter != null)
        {
            this.ComboBoxesEnter(sender, e);
        }
    }

		public void ComboBoxValueChanged(RENLENIX.PrivateFunction.Trending.Core.ctl_CycleTime.eComboBoxes aComboBox, int aValue)
		{
      if (this.ComboBoxesChanged != null)
      {
        this.ComboBoxesChanged(aComboBox, aValue);
      }
		}

		/// <summary>
		/// Turns follow mode on, forwards the event to the host with the toolbar as sender, then
		/// tells the archive control.
		/// </summary>
		public void ctl_ToolBar1_CyclicRefreshStarted(object sender, EventArgs e)
		{
			this.SetFollowMode(true);
			this.CyclicRefreshStarted(sender, e);
			this.ctl_Archive1.SetCyclicRefresh(true);
		}

		public void ctl_ToolBar1_CyclicRefreshStopped(object sender, EventArgs e)
		{
			this.SetFollowMode(false);
			this.CyclicRefreshStopped(sender, e);
			this.ctl_Archive1.SetCyclicRefresh(false);
		}

		// --------------------- TrendViewer events --------------------
		/// <summary>
		/// Event from trendviewer:  Position of a y-scale changed.
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private void AxTrendViewer1_YScalePosChanged(object sender, AxTalneFen._DDtmTrendViewer31Events_YScalePosChangedEvent e)
		{
			// The identical-x-scales button stays enabled only while no visible and enabled
			// y-scale sits in position group 0 or 1; a single such scale disables it.
			bool XYEnabled = true;
			for(short i=0; i< this.AxTrendViewer1.YScales; i++)
			{
				TalneFen.TVYScale yscale = (TalneFen.TVYScale) this.AxTrendViewer1.get_YScale(i);
				if (yscale.Enabled != 0 && yscale.Visible != 0)
				{
					TalneFen.TVPosition pos = (TalneFen.TVPosition) yscale.Position;
					if (pos.group == 0 || pos.group == 1)
					{
						XYEnabled = false;
					}
				}
			}
			this.ctl_ToolBar1.BtnXYScaleEnabled = XYEnabled;
		}

		/// <summary>
		/// Event from trendviewer: constellation of a curve changed.
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private void AxTrendViewer1_CurveChangedEvent(object sender, AxTalneFen._DDtmTrendViewer31Events_CurveChangedEvent e)
		{
			// Finds the changed curve's y-scale by viewer index and makes the scale's visibility
			// follow the curve's, then redisplays all grid values.
			TalneFen.TVCurve curve = (TalneFen.TVCurve) e.pCurve;
			TalneFen.TVYScale newYScale = (TalneFen.TVYScale) curve.YScale;
			TalneFen.TVYScale yscale;
			foreach (CYScaleClass yscaleClass in this.m_TrendClassListTrend.YScaleList)
			{
				yscale = yscaleClass.TrendScale;
				if (yscale.index == newYScale.index)
				{
					yscaleClass.Visible = (curve.Visible==0?0:1)!=0;
					this.SetYScaleVisible(yscaleClass.ScaleId);
				}
			}	
			this.SetGridCurveValues();
		}

		// --------------------- FlexGrid events --------------------
		/// <summary>
		/// Event from Grid -> BeforeEdit
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private void c1FlexGrid1_BeforeEdit(object sender, C1.Win.C1FlexGrid.RowColEventArgs e)
		{
			// The header row is never edited, and neither is the first column, which shows the
			// scale name.
			if(e.Row<1)
      {
        e.Cancel=true;
        return;
      }

			C1.Win.C1FlexGrid.Row row = this.c1FlexGrid1.Rows[e.Row];
			this.GetDataFromRow(row);
			if(e.Col == (Int32) eFlexGridHeader.eEmpty)
				e.Cancel=true;
		}

		/// <summary>
		/// Event from Grid -> AfterEdit
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private void c1FlexGrid1_AfterEdit(object sender, C1.Win.C1FlexGrid.RowColEventArgs e)
		{
			// Each edit first sends the edited row to the host through UpdateGridRow; the
			// column-specific follow-ups come after.
			C1.Win.C1FlexGrid.Row row = this.c1FlexGrid1.Rows[e.Row];
			// Eintrag in Tabelletyp zurückschreiben
			CGridRow dataRow = this.GetDataFromRow(row);
      this.UpdateGridRow(dataRow);
			// update other parameter with the same unit
			if (e.Col == (Int32) eFlexGridHeader.eUnit)
			{
				// A unit change applies to the whole scale. Other curve rows on the same scale
				// take the new unit and are sent to the host. Every curve row, on any scale, gets
				// its gain and offset recomputed and its value redisplayed. Then the scale label
				// is rebuilt and the host is asked to update.
				for(int rowIndex=1; rowIndex < this.c1FlexGrid1.Rows.Count; rowIndex++)
				{
					if ((int) this.c1FlexGrid1[rowIndex, (Int32) eFlexGridHeader.eCurveID] != -1)
					{
						if((int) this.c1FlexGrid1[rowIndex, (Int32) eFlexGridHeader.eScaleID] == dataRow.ScaleId && rowIndex != e.Row)
						{
							row = this.c1FlexGrid1.Rows[rowIndex];
							row[(Int32) eFlexGridHeader.eUnit] = dataRow.Unit;
							CGridRow tempDataRow = this.GetDataFromRow(row);
							this.UpdateGridRow(tempDataRow);
						}
						CCurveClass curveClass = m_TrendClassListTrend.GetCurve((int) this.c1FlexGrid1[rowIndex, (Int32) eFlexGridHeader.eCurveID]);
						m_TrendClassListTrend.UpdateGain(curveClass);
						m_TrendClassListTrend.UpdateOffset(curveClass);
						this.SetGridCurveValue(curveClass);
					}
				}
        this.SetYScaleText(dataRow.ScaleId);
        this.UpdateEvent();
      }

			// update other parameter with the same format binary yes/no
			if (e.Col == (Int32) eFlexGridHeader.eBinary)
			{
				// The binary flag is shared per scale in the same way. Switching it off restores
				// the scale's data range in the viewer through RefreshScaleRange.
				for(int rowIndex=1; rowIndex < this.c1FlexGrid1.Rows.Count; rowIndex++)
				{
					if (rowIndex != e.Row && (int) this.c1FlexGrid1[rowIndex, (Int32) eFlexGridHeader.eCurveID] != -1)
					{
						if((int) this.c1FlexGrid1[rowIndex, (Int32) eFlexGridHeader.eScaleID] == dataRow.ScaleId)
						{
							row = this.c1FlexGrid1.Rows[rowIndex];
							row[(Int32) eFlexGridHeader.eBinary] = dataRow.Binary;
							CGridRow tempDataRow = this.GetDataFromRow(row);
							this.UpdateGridRow(tempDataRow);
						}
					}
				}
				if(dataRow.Binary == false)
				{
					RefreshScaleRange(GetYScaleClass(dataRow.ScaleId));
				}
			}

			// update the name of the y-scale if the name of a parameter has changed
			if (e.Col == (Int32) eFlexGridHeader.eName)
			{
        this.SetYScaleText(dataRow.ScaleId);
			}
			this.c1FlexGrid1.Select(-1, -1);
		}

		/// <summary>
		/// Event from Grid -> CellButtonClick
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private void c1FlexGrid1_CellButtonClick(object sender, C1.Win.C1FlexGrid.RowColEventArgs e)
		{
			// Only the colour column has a cell button. It opens a colour drop-down for that cell
			// and stores the row so formColor_Closed can write the choice back.
			if (e.Col == (Int32) eFlexGridHeader.eColor)
			{
				CColorDropDownTrend formColor = new CColorDropDownTrend(this.c1FlexGrid1, e.Row, e.Col);
				formColor.Closed += new EventHandler(this.formColor_Closed);
				m_ActRow = e.Row;
				formColor.Show();
			}
		}
		
		/// <summary>
		/// Event from formColor -> Closed
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private void formColor_Closed(object sender, EventArgs e)
		{
			// Reads the row again once the drop-down closes. GetDataFromRow takes the colour from
			// the cell style's ForeColor.
			System.Diagnostics.Trace.WriteLine("Entering f_Closed");
			C1.Win.C1FlexGrid.Row row = this.c1FlexGrid1.Rows[m_ActRow];
			this.c1FlexGrid1.Refresh();
			// Eintrag in Tabelletyp zurückschreiben
			CGridRow dataRow = this.GetDataFromRow(row);
      this.UpdateGridRow(dataRow);
			this.c1FlexGrid1.Select(-1, -1);
		}

		#region  TrendViewer events

		/// <summary>
		/// Event from trendviewer:  When time ruler value has changed.
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private void AxTrendViewer1_RulerPosChanged(object sender, AxTalneFen._DDtmTrendViewer31Events_RulerPosChangedEvent e)
		{
			// If GetPosition returns nonzero, m_vertRuler is reset. It is set again only when the
			// position is not (-1, -1) and the ruler's ViewType is 1. A zero result keeps the
			// previous ruler. Position texts and curve values are refreshed in either case.
			System.Diagnostics.Trace.WriteLine("Entering RulerPosChanged");
			TalneFen.TVRuler ruler = (TalneFen.TVRuler) e.pRuler;
			object group = null;
			object position = null;
			int posStatus = ruler.GetPosition(ref group, ref position);
			if(posStatus != 0)
			{
				this.m_vertRuler = null;
				int pos = (int) group;
				int index = (int) position;
				if( pos != -1 || index != -1)
				{
					if(ruler.ViewType == 1)//if ruler is vertical
					{
						this.m_vertRuler = ruler;
					}
				}
			}
			this.SetGridRulerPosValues(ruler);
			this.SetGridCurveValues();
		}

		/// <summary>
		/// Event from trendviewer: 
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private void AxTrendViewer1_YScActualRangeChanging(object sender, AxTalneFen._DDtmTrendViewer31Events_YScActualRangeChangingEvent e)
		{
			// While a scale's visible range changes, only that scale's position text is
			// recomputed, because values outside the actual range are shown as 0.
			TalneFen.TVRuler ruler = (TalneFen.TVRuler) this.AxTrendViewer1.Ruler;
			TalneFen.TVYScale yscale = (TalneFen.TVYScale) e.pYScale;
			TalneFen.TVYScale curveYScale;
			foreach (CYScaleClass yscaleClass in this.m_TrendClassListTrend.YScaleList)
			{
				curveYScale = yscaleClass.TrendScale;
				if (curveYScale.index == yscale.index)
				{
					this.SetGridRulerPosValue(ruler, yscaleClass);
				}
			}
		}

		private void SetGridRulerPosValue(TalneFen.TVRuler aTrendRuler, CYScaleClass aYscaleClass)
		{
			// Reads the ruler's value on this scale only when ViewType is 2. Otherwise, or when
			// the value lies outside the scale's actual range, 0 is shown; with a range of 0..100,
			// a reading of 120 shows 0. A null ruler, as InitFlexGrid passes, sets every scale's
			// text to 0.
			double actValue = 0.0;
			bool ruleron = false;
			if( aTrendRuler != null )
			{
				ruleron = aTrendRuler.ViewType == 2;
			}
			TalneFen.TVYScale yscale = aYscaleClass.TrendScale;
			if(yscale != null)
			{
				if(ruleron)
					actValue = aTrendRuler.GetScValue(yscale, 0);
				TalneFen.TVRange range = (TalneFen.TVRange) yscale.Range;
				if(actValue < range.ActualMin || actValue > range.ActualMax)
					actValue = 0.0;
			}
			string strRulerValue = actValue.ToString("0.#,#");
			SetGridRulerPos(aYscaleClass.ScaleId, strRulerValue);
		}

		private void SetGridRulerPosValues(TalneFen.TVRuler aTrendRuler)
		{
			foreach (CYScaleClass yscaleClass in this.m_TrendClassListTrend.YScaleList)
			{
				SetGridRulerPosValue(aTrendRuler, yscaleClass);
			}
		}

		private void SetGridCurveValues()
		{
			foreach (CCurveClass curveClass in this.m_TrendClassListTrend.CurveList)
			{
				SetGridCurveValue(curveClass);
			}
		}

		private void SetGridCurveValue(CCurveClass aCurveClass)
		{
			TalneFen.TVCurve curve = aCurveClass.TrendCurve;
			TalneFen.TVData trendData = (TalneFen.TVData) curve.Data;
			double yValue = trendData.yValue;
			SetGridCurveValue(aCurveClass, yValue);
		}

		private void SetGridCurveValue(CCurveClass aCurveClass, double aYvalue)
		{
			// With a vertical ruler stored, the value shown is interpolated at the ruler instead
			// of the latest reading, and it is 0 if interpolation fails. The number is formatted
			// through CAnsiCFormatter with the curve's DisplayFormat.
			if(this.m_vertRuler!=null)
			{
				TalneFen.TVCurve curve = aCurveClass.TrendCurve;
				double calculatedYValue = 0.0;
				CalcInterpolateYValueAtRuler(curve, this.m_vertRuler, ref calculatedYValue);
				aYvalue = calculatedYValue;
			}
			string displayFormat = aCurveClass.DisplayFormat;
			string strYvalue = CAnsiCFormatter.formatString(displayFormat, aYvalue);
			SetGridText(aCurveClass.CurveId, eFlexGridHeader.eValue, strYvalue);
		}

		/// <summary>
		/// Event from trendviewer:  When bar position of a x-scale has changed.
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private void AxTrendViewer1_ClickEvent(object sender, System.EventArgs e)
		{
			// Only traces the ruler's value on x-scale 0.
			TalneFen.TVRuler ruler =  (TalneFen.TVRuler) this.AxTrendViewer1.Ruler;
			TalneFen.TVXScale xscale =  (TalneFen.TVXScale ) this.AxTrendViewer1.get_XScale((Int16)0);
			double rulerpos = ruler.GetScValue(xscale, 0);
			System.Diagnostics.Trace.WriteLine(rulerpos);
		}
		
		/// <summary>
		/// Event from trendviewer:  When the auxiliary lines of a curve have changed.
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private void AxTrendViewer1_CurveAuxChanged(object sender, AxTalneFen._DDtmTrendViewer31Events_CurveAuxChangedEvent e)
		{
		}
		#endregion  TrendViewer events

		#region Grid Events

		/// <summary>
		/// Event from Grid -> OwnerDrawCell
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private void c1FlexGrid1_OwnerDrawCell(object sender, C1.Win.C1FlexGrid.OwnerDrawCellEventArgs e)
		{
			// Only rows with a scale id are custom drawn, and only in the colour column; all other
			// cells are left to the grid.
			if (e.Row <= 0)
			{
				return;
			}
			object scaleId = this.c1FlexGrid1[e.Row, (Int32) eFlexGridHeader.eScaleID];
			if (scaleId == null)
			{
				return;
			}

			if (e.Col == (Int32) eFlexGridHeader.eColor)
			{
				Rectangle r = e.Bounds;
				r.Width = this.c1FlexGrid1.Cols[e.Col].WidthDisplay;
				e.DrawCell(C1.Win.C1FlexGrid.DrawCellFlags.Background | C1.Win.C1FlexGrid.DrawCellFlags.Border);	// keep background and border
				// get cell style
				C1.Win.C1FlexGrid.CellStyle colorCellStyle = this.c1FlexGrid1.GetCellStyle(e.Row, e.Col);
				if (colorCellStyle == null)
				{
					return;
				}
				// Paints a swatch in the style's ForeColor. The rectangle takes the column's
				// display width, and Inflate(-2, -7) trims 2 pixels on each side and 7 at top and
				// bottom, so an 80×17 cell gives a 76×3 swatch.
				SolidBrush brush = new SolidBrush(colorCellStyle.ForeColor);
				r.Inflate(-2, -7);
				e.Graphics.FillRectangle(brush, r);
				e.DrawCell(C1.Win.C1FlexGrid.DrawCellFlags.Content);
			}
		}

		/// <summary>
		/// Event from Grid -> DragOver
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private void c1FlexGrid1_DragOver(object sender, DragEventArgs e)
		{
			C1.Win.C1FlexGrid.C1FlexGrid grid = sender as C1.Win.C1FlexGrid.C1FlexGrid;
			Point p = grid.PointToClient(new Point(e.X, e.Y));
			C1.Win.C1FlexGrid.HitTestInfo hti = grid.HitTest(p.X, p.Y);

			// The header row and rows with a different base unit refuse the drop. A move is
			// granted only for a string payload from this grid's own drag.
			if (hti.Row < 1)
			{
				e.Effect = System.Windows.Forms.DragDropEffects.None;
				return;
			}

			bool compatible = this.DragDropCheck(hti.Row);
			if (!compatible)
			{
				e.Effect = System.Windows.Forms.DragDropEffects.None;
				return;
			}

			if (m_TmpGrid != null && m_TmpGrid.Equals(sender) && e.Data.GetDataPresent(typeof(string)))
			{
				e.Effect = System.Windows.Forms.DragDropEffects.Move;
			}
		}

		/// <summary>
		/// Event from Grid -> BeforeMouseDown
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private void c1FlexGrid1_BeforeMouseDown(object sender, C1.Win.C1FlexGrid.BeforeMouseDownEventArgs e)
		{
			C1.Win.C1FlexGrid.C1FlexGrid grid = sender as C1.Win.C1FlexGrid.C1FlexGrid;
			C1.Win.C1FlexGrid.HitTestInfo hti = grid.HitTest(e.X, e.Y);
			// Every mouse down records the row for later handlers. A press on the row header of a
			// curve row (curve id not -1) selects the whole row and starts a move drag carrying
			// the grid's Clip text. DoDragDrop returns only after the drop, and m_TmpGrid is
			// cleared then.
			this.m_ActRow = hti.Row;//Row of clicked scale at trendCtl
			if (m_ActRow < 1)return;
			int curve = (int) grid[hti.Row, (Int32) eFlexGridHeader.eCurveID];
			if (hti.Type == C1.Win.C1FlexGrid.HitTestTypeEnum.RowHeader && curve != -1)
			{
				// select the row
				int sourceRow = hti.Row;
				grid.Select(sourceRow, 0, sourceRow, grid.Cols.Count - 1, false);
				m_TmpGrid = grid;
				grid.DoDragDrop(grid.Clip, DragDropEffects.Move);
				m_TmpGrid = null;
			}
		}

		/// <summary>
		/// Event from Grid -> DragDrop
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private void c1FlexGrid1_DragDrop(object sender, DragEventArgs e)
		{
			// Moves the pressed row m_ActRow to the row under the cursor. When moving upward,
			// destRow is incremented, so dropping row 5 onto row 2 places it at row 3. The moved
			// row then takes column 1, the scale id, from the row reached through its Node. It
			// also takes that scale's binary flag and unit into columns 8 (eBinary) and 4 (eUnit).
			// The host receives the moved row and the node row before and after the move, and both
			// scales' visibility is refreshed.
			C1.Win.C1FlexGrid.C1FlexGrid grid = sender as C1.Win.C1FlexGrid.C1FlexGrid;
			Point p = ((System.Windows.Forms.Control) grid).PointToClient(new Point(e.X, e.Y));
			C1.Win.C1FlexGrid.HitTestInfo hti = grid.HitTest(p.X, p.Y);
			int destRow = hti.Row;
			C1.Win.C1FlexGrid.Row sourceRow	= this.c1FlexGrid1.Rows[this.m_ActRow];
			C1.Win.C1FlexGrid.Row sourceRow2 = sourceRow.Node.Row;
			CGridRow sourceTemp2 = this.GetDataFromRow(sourceRow2);
			if (destRow < this.m_ActRow)
				destRow++;
			sourceRow.Move(destRow);
      C1.Win.C1FlexGrid.Row sourceRowTemp = sourceRow.Node.Row;
			sourceRow[1] = sourceRowTemp[1];
			CGridRow sourceTemp = this.GetDataFromRow(sourceRowTemp);

			CGridRow destTemp = this.GetDataFromRow(sourceRow);
			{
				CYScaleClass scaleClass = m_TrendClassListTrend.GetTrendYScale(sourceTemp.ScaleId);				 
				destTemp.Binary = scaleClass.Binary;
				sourceRow[8]    = destTemp.Binary;
				sourceRow[4]    = scaleClass.Unit;
				destTemp.Unit	= scaleClass.Unit;
      }
      this.UpdateGridRow(destTemp);
      this.UpdateGridRow(sourceTemp);
			this.SetYScaleVisible(sourceTemp.ScaleId);		 
			this.UpdateGridRow(sourceTemp2);
			this.SetYScaleVisible(sourceTemp2.ScaleId);
			this.c1FlexGrid1.Select(-1, -1);
		}

		/// <summary>
		/// Event from Grid -> MouseMove
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private void c1FlexGrid1_MouseMove(object sender, MouseEventArgs e)
		{
			// The condition holds only for row 0, the header, and only while viewer tooltips are
			// on. There, the header's stored tooltip is set when it differs from the current one.
			// Anywhere else the tooltip is cleared.
			int row = this.c1FlexGrid1.MouseRow;
			int col = this.c1FlexGrid1.MouseCol;
			if (row <= 0 && row >= 0 && this.TrendToolTip)//tooltip for grid
			{
				C1.Win.C1FlexGrid.CellStyle style = this.c1FlexGrid1.GetCellStyle(row,col);
				if (style!=null && style.UserData!=null)
				{
					string toolTip = (string) style.UserData;
					if (toolTip!=this.toolTip1.GetToolTip(this.c1FlexGrid1))
					{
						this.toolTip1.SetToolTip(this.c1FlexGrid1, toolTip);
					}
				}
			}
			else
			{
				this.toolTip1.SetToolTip(this.c1FlexGrid1, "");
			}
		}

		#endregion  Grid events

		#region  Form events

		/// <summary>
		/// Event from Grid -> Layout
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private void c1FlexGrid1_Layout(object sender, LayoutEventArgs e)
		{
			// Nothing is resized until InitFlexGrid captures original widths. Each visible column
			// gets its share of the summed original widths, hidden columns included in the sum,
			// times the client width. Originals of 50, 100 and 50 (total 200) at 400 pixels become
			// 100, 200 and 100. The last visible column is then stretched to the client edge,
			// absorbing rounding and the hidden columns' share.
			if (this.m_OrginalGridColSize == null)
			{
				return;
			}
			int orginalWidth = 0;
			foreach (int originalCol in this.m_OrginalGridColSize)
			{
				orginalWidth += originalCol;
			}
			int index = 0;
			C1.Win.C1FlexGrid.ColumnCollection cols = this.c1FlexGrid1.Cols;
			C1.Win.C1FlexGrid.Column lastVisibleColumn = null; 
			foreach(C1.Win.C1FlexGrid.Column column in cols)
			{
				if(column.Visible)
				{
					double quot = ((double) (this.m_OrginalGridColSize[index]))/(double) orginalWidth; 
					column.WidthDisplay = (int)(this.c1FlexGrid1.ClientSize.Width*quot);
					lastVisibleColumn = column;
				}
				index++;
			}
			if (lastVisibleColumn!= null)
			{
				lastVisibleColumn.WidthDisplay = this.c1FlexGrid1.ClientRectangle.Right - lastVisibleColumn.Left;
			}
		}

		/// <summary>
		/// Event from frmMain -> SplitterMoved
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private void splitTrend_SplitterMoved(object sender, SplitterEventArgs e)
		{
			// If the rows need less height than the grid now has, the legend panel shrinks to the
			// rows' height plus its frame, so no empty band remains below the last row. For
			// example, 68 pixels of rows with a 2-pixel frame give a 70-pixel client height.
			int visibleYHeight = GetFlexGridVisibleRowsHeight();
			if (visibleYHeight < this.c1FlexGrid1.ClientSize.Height)
			{
				int frameHeight = this.pnlLegende.ClientSize.Height - this.c1FlexGrid1.ClientSize.Height;
				this.pnlLegende.ClientSize = new Size(this.pnlLegende.ClientSize.Width, visibleYHeight + frameHeight);
				this.pnlLegende.Invalidate(true);
			}
		}

		/// <summary>
		/// Event from frmMain -> MouseDown
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private void splitTrend_MouseDown(object sender, MouseEventArgs e)
		{
			// Before a drag, MinExtra is set so the legend can grow at most to the height of its
			// visible rows, with a floor of 25 pixels. With a 286-pixel viewer, a 102-pixel
			// legend, 68 pixels of rows, a 4-pixel splitter and no frame, it is 388 − 72 = 316.
			int visibleYHeight = GetFlexGridVisibleRowsHeight();
			int frameHeight = this.pnlLegende.ClientSize.Height - this.c1FlexGrid1.ClientSize.Height;

			int newExtra = this.pnlTrendViewer.Height + this.pnlLegende.Height - (visibleYHeight + this.splitTrend.Height + frameHeight);
			if (newExtra < 25)
			{
				newExtra = 25;
			}
			this.splitTrend.MinExtra = newExtra;
		}
		#endregion  Form events

		/// <summary>
		/// Die Hintergrundfarbe von dem Trend und von dem Grid anpassen.
		/// </summary>
		public override System.Drawing.Color BackColor
		{
			get	{return base.BackColor;}
			set
			{
				// Applies the colour to the viewer's control and trend backgrounds and to the
				// grid. UpdateGridUnitColumn also uses it for the editable unit column.
				base.BackColor = value;
				this.AxTrendViewer1.CtlBackColor = this.BackColor;
				this.AxTrendViewer1.TrendBackColor = this.BackColor;
				this.c1FlexGrid1.BackColor = this.BackColor;
			}
		}

		private string BuildScaleText(string aName, string aUnit)
		{
			// "Pressure" and "bar" give "Pressure [bar]", and SplitTextAndUnit splits this form
			// apart again.
			return aName + " [" + aUnit + "]";
		}

		/// <summary>
		/// Timestamp of a point of a curve.
		/// </summary>
		/// <param name="aTrendData">TrendViewer data object.</param>
		/// <param name="aPos">Savepoint in the curvedata buffer.</param>
		/// <param name="aXValue">X-Value of the curve.</param>
		/// <returns>true, by succeeded else false.</returns>
		private bool TryGetOneXData(TalneFen.TVData aTrendData, int aPos, ref double aXValue)
		{
			// Asks the viewer for one x value at aPos. A null array, or any exception (which is
			// logged), returns false and leaves aXValue unchanged.
			try
			{
				object xArray = null;
				aTrendData.GetXData(aPos, ref xArray, 1);
				if(xArray == null)
				{
					return false;
				}
				else
				{
					aXValue = ((double[])(xArray))[0];
					return true;
				}
			}
			catch (Exception ex)
			{
				CTraceLog.TraceErrorException(ex);
				return false;
			}
		}

		/// <summary>
		/// Calculates converted unit value.
		/// </summary>
		/// <param name="trendViewerDataValue">The curve point saved in TrendVieWer.</param>
		/// <param name="trendViewerDataGain">The gain of the curve saved in TrendVieWer.</param>
		/// <param name="trendViewerDataOffset">The offset of the curve saved in TrendVieWer.</param>
		/// <returns>The formula is for calculating of the offset [y = a*x + b]</returns>
		private double GetUnitConvertedValue(double trendViewerDataValue, double trendViewerDataGain, double trendViewerDataOffset)
		{
			// Linear conversion y = value × gain + offset, so 2.0 with gain 10 and offset 5 gives
			// 25.
			return ((trendViewerDataValue * trendViewerDataGain) + trendViewerDataOffset);
		}

		/// <summary>
		/// Value of a point of a curve.
		/// </summary>
		/// <param name="aTrendData">TrendViewer data object.</param>
		/// <param name="aPos">Savepoint in the curvedata buffer.</param>
		/// <param name="aYValue">Y-Value of the curve.</param>
		/// <returns>true, by succeeded else false.</returns>
		private bool TryGetOneYData(TalneFen.TVData aTrendData, int aPos, ref double aYValue)
		{
			// Returns the y value at aPos after gain and offset, so interpolation works in the
			// same units the archive stores. Null data or an exception returns false.
			try
			{
				object yArray = null;
				object yState = null;
				aTrendData.GetYData(aPos, ref yArray, ref yState, 0, 1);
				if(yArray == null)
				{
					return false;
				}
				aYValue = ((double[])(yArray))[0];
				aYValue = GetUnitConvertedValue(aYValue, aTrendData.YGain, aTrendData.YOffset);
				return true;
			}
			catch (Exception ex)
			{
				CTraceLog.TraceErrorException(ex);
				return false;
			}
		}

		/// <summary>
		/// Calculate point at ruler x-position.
		/// </summary>
		/// <param name="pCurve">curve object in TrendViewer</param>
		/// <param name="aTrendRuler">TrendRuler object in TrendViewer</param>
		/// <param name="pValue">ref to the calculated curvepoint</param>
		/// <returns>true, if successfull</returns>
		private bool CalcInterpolateYValueAtRuler(TalneFen.TVCurve pCurve, TalneFen.TVRuler aTrendRuler, ref double pValue) 
		{
			// Uses the index FindFirstXValue returns for the ruler's x position and interpolates
			// with the point before it. An index below 1 has no earlier point and fails. An index
			// past the end is clamped to the last point.
			TalneFen.TVData trEarray = (TalneFen.TVData) pCurve.Data;
			TalneFen.TVXScale xs = (TalneFen.TVXScale) pCurve.XScale;
			double rulerpos = aTrendRuler.GetScValue(xs, -1);

			int index = trEarray.FindFirstXValue(rulerpos, -1);
			if (index < 1) 
				return false;

			if (index >= trEarray.GetXDataCount()) 
				index = (int) trEarray.GetXDataCount() -1;

			trEarray.GetYDataCount();
		
			double x1 = 0.0;
			if(!this.TryGetOneXData(trEarray, index-1, ref x1))return false;
			double y1 = 0.0;
			if(!this.TryGetOneYData(trEarray, index-1, ref y1))return false;
			double x2 = 0.0;
			if(!this.TryGetOneXData(trEarray, index, ref x2))return false;
			double y2 = 0.0;
			if(!this.TryGetOneYData(trEarray, index, ref y2))return false;

			// Two points at the same x give their average: y1 = 4 and y2 = 8 give 6.
			if (x1 == x2)
			{
				if(y2 > y1) 
				{
					pValue = y2 - ((y2- y1) / 2);
					return true;
				}
				else
				{
					pValue = y1 -((y1- y2) / 2);
					return true;
				}
			}
			if (y2 == y1)
			{
				pValue = y1;
				return true;
			}

			// Evaluates the line through both points at the ruler. Points (10, 2) and (20, 6) give
			// slope 0.4 and intercept −2, so x = 15 yields 4. With a clamped index, the ruler may
			// lie past x2, and the line is extended there.
			double nSteigung = (y2-y1)/(x2-x1);
			double nZero = y1 - nSteigung*x1;
			pValue =  nSteigung * (double) rulerpos + nZero;
			return true;
		}

		/// <summary>
		/// Sets the back color of all cells of a grid column.
		/// </summary>
		/// <param name="aColumIndex">Index of the column.</param>
		/// <param name="aColor">Back color.</param>
		private void SetGridColumnBackColor(int aColumIndex, Color aColor)
		{
			// Starts below the fixed header rows. A cell that already has a style has that style
			// changed; a cell without one first gets its own through StyleNew.
			int rowCount = this.c1FlexGrid1.Rows.Count;
			for (int row = this.c1FlexGrid1.Rows.Fixed; row < rowCount; row++)
			{
				C1.Win.C1FlexGrid.CellStyle style = this.c1FlexGrid1.GetCellStyle(row, aColumIndex);
				if (style == null)
				{
					style = this.c1FlexGrid1.GetCellRange(row, aColumIndex).StyleNew;
				}
				if (style != null)
				{
					style.BackColor = aColor;
				}
			}
		}

		/// <summary>
		/// Sets the border color of all cells of a grid column.
		/// </summary>
		/// <param name="aColumIndex">Index of the column.</param>
		/// <param name="aColor">Border color.</param>
		private void SetGridColumnBorderColor(int aColumIndex, Color aColor)
		{
			// Same walk as SetGridColumnBackColor, but it sets the border colour.
			int rowCount = this.c1FlexGrid1.Rows.Count;
			for (int row = this.c1FlexGrid1.Rows.Fixed; row < rowCount; row++)
			{
				C1.Win.C1FlexGrid.CellStyle style = this.c1FlexGrid1.GetCellStyle(row, aColumIndex);
				if (style == null)
				{
					style = this.c1FlexGrid1.GetCellRange(row, aColumIndex).StyleNew;
				}
				if (style != null)
				{
					style.Border.Color = aColor;
				}
			}
		}

		/// <summary>
		/// Updatet die Kurven / Achsenaenderungen im Grid.
		/// </summary>
		private void UpdateGridUnitColumn()
		{
			// The unit column is editable only while range catch is neither pushed nor disabled.
			// Editable cells get the control's BackColor and a Control border. Locked cells get a
			// Control background and a ControlDark border.
			bool enabled = !this.ctl_ToolBar1.BtnRangeCatchPushed && this.ctl_ToolBar1.BtnRangeCatchEnable;
			this.c1FlexGrid1.Cols[(Int32) eFlexGridHeader.eUnit].AllowEditing = enabled;

			// set background and border color of the unit column
			Color bkColor = enabled ? this.BackColor : SystemColors.Control;
			SetGridColumnBackColor((Int32) eFlexGridHeader.eUnit, bkColor);
			bkColor = enabled ? SystemColors.Control : SystemColors.ControlDark;
			SetGridColumnBorderColor((Int32) eFlexGridHeader.eUnit, bkColor);
		}

		/// <summary>
		/// Es wurde ein Close ausgeloest.
		/// </summary>
		public bool Close()
		{
			// The host is notified first, then the control disposes itself, then the language
			// table's database is closed. The method always returns true.
			this.CloseEvent();
      this.Dispose(true);
			if(m_LanguageTable!=null)
				m_LanguageTable.CloseDB();
			return true;
		}

		public void SetLanguage(string a_strLanguage)
		{
			UpdateLanguage(a_strLanguage);
		}

		/// <summary>
		/// Update form with data from an external control.
		/// </summary>
		/// <param name="a_parameters"></param>
		/// <param name="a_env"></param>
		public void UpdateDataFromExternalControl(IFunctionArgument[] a_parameters, IAppEnvironment a_env)
		{
			this.UpdateFromEvent(a_parameters, a_env);
		}

    public void UpdateDataToExternalControl(IFunctionArgument[] a_parameters, IAppEnvironment a_env)
    {
      // Losing the communication object stops a running or paused recording. The refresh toggles
      // are then enabled or disabled from GetCyclicRefreshEnabled before the host handles the
      // data.
      if(a_env.Communication == null && this.ctl_Archive1.RecordState != ctl_Archive.eRecordStates.Stopped )
      {
        this.ctl_Archive1.RecordState = ctl_Archive.eRecordStates.Stopped;
      }
      //button handling
      bool cyclicRefreshEnabled = this.GetCyclicRefreshEnabled(a_env.Communication);
      this.SetCyclicRefreshEnabled(cyclicRefreshEnabled);
      //cyclic data mode
      this.UpdateToEvent(a_parameters, a_env);
    }

		/// <summary>
		/// Look for a curve by its curve id.
		/// </summary>
		/// <param name="aId">Actual curve id.</param>
		/// <returns>Curve with the given curve id.</returns>
		public CCurveClass GetCurveClass(int aId)
		{
			//Look for the one curve which matches the given Id
			foreach (CCurveClass curveClass in m_TrendClassListTrend.CurveList)
			{
				// Linear search that returns the first curve with the id, or null. Callers that
				// dereference the result need an existing id.
				if (curveClass.CurveId == aId)
				{
					return curveClass;
				}
			}
			return null;
		}

		/// <summary>
		/// Look for an axe by its scale id.
		/// </summary>
		/// <param name="aId">Actual curve id.</param>
		/// <returns>Axe with the given curve id.</returns>
		public CYScaleClass GetYScaleClass(int aId)
		{
			//Look for the one curve which matches the given Id
			foreach (CYScaleClass yscaleClass in m_TrendClassListTrend.YScaleList)
			{
				// Same first-match search over the y-scales, returning null when none matches.
				if (yscaleClass.ScaleId == aId)
				{
					return yscaleClass;
				}
			}
			return null;
		}

		/// <summary>
		/// Look for an axe by its scale id.
		/// </summary>
		/// <param name="aId">Actual curve id.</param>
		/// <returns>Axe with the given curve id.</returns>
		public CXScaleClass GetXScaleClass(int aId)
		{
			//Look for the one curve which matches the given Id
			foreach (CXScaleClass xscaleClass in m_TrendClassListTrend.XScaleList)
			{
				// Same search over the x-scales; this control itself only asks for id 0.
				if (xscaleClass.ScaleId == aId)
				{
					return xscaleClass;
				}
			}
			return null;
		}

		/// <summary>
		/// Read one row from FlexGrid.
		/// </summary>
		/// <param name="dataRow">Readed FlexGrid row.</param>
		public CGridRow GetDataFromRow(C1.Win.C1FlexGrid.Row dataRow)
		{
			// Builds a CGridRow snapshot. Only curve rows (curve id not -1) fill unit, flags,
			// colour and archive; scale rows carry just ids and name. The colour is the colour
			// cell style's ForeColor in Win32 0x00BBGGRR form, which InitFlexGrid converts back
			// with FromWin32.
			CGridRow curveScale = new CGridRow();
			if ((int) dataRow[(Int32) eFlexGridHeader.eCurveID] != -1)
			{
				curveScale.Unit = (string) (dataRow[(Int32) eFlexGridHeader.eUnit]); 
				curveScale.Binary = (bool) dataRow[(Int32) eFlexGridHeader.eBinary]; 
				curveScale.Thick = (bool) dataRow[(Int32) eFlexGridHeader.eThick]; 
				curveScale.AuxLines = (bool) dataRow[(Int32) eFlexGridHeader.eAuxLines]; 
				C1.Win.C1FlexGrid.CellRange range = this.c1FlexGrid1.GetCellRange(((C1.Win.C1FlexGrid.RowCol) dataRow).Index,  (Int32) eFlexGridHeader.eColor);
				C1.Win.C1FlexGrid.CellStyle style = range.Style;
				curveScale.Color = (UInt32) System.Drawing.ColorTranslator.ToWin32(style.ForeColor);
				curveScale.Archive = (bool) dataRow[(Int32) eFlexGridHeader.eArchive];
			}
		
			curveScale.ScaleId = (Int32) dataRow[(Int32) eFlexGridHeader.eScaleID];
			curveScale.CurveId = (Int32) dataRow[(Int32) eFlexGridHeader.eCurveID];
			curveScale.Name = (string) dataRow[(Int32) eFlexGridHeader.eName];
			return curveScale;
		}

		/// <summary>
		/// Read scale data from FlexGrid.
		/// </summary>
		/// <param name="dataRow">Readed FlexGrid row.</param>
		/// <returns>Axe with the given position.</returns>
		public CYScaleClass GetScaleDataFromRow(C1.Win.C1FlexGrid.Row dataRow)
		{
			// Only the name is taken from the row; everything else keeps the defaults of a new
			// CYScaleClass.
			CYScaleClass yScaleClass = new CYScaleClass();
			yScaleClass.Name = (string) dataRow[(Int32) eFlexGridHeader.eName];
			return yScaleClass;
		}

		/// <summary>
		/// Read data range from trend viewer.
		/// </summary>
		/// <param name="scale">id of the axis (or the curve)</param>
		public void TrendViewerDataRange(short scale, double min, double max)
		{
			// Stores new data limits in the model only when either one differs. The scale id must
			// exist.
			CYScaleClass yScaleClass = GetYScaleClass(scale);
			if (yScaleClass.MinDataRange != min || yScaleClass.MaxDataRange != max)
			{
				yScaleClass.MinDataRange = min;
				yScaleClass.MaxDataRange = max;
			}
		}

		/// <summary>
		/// Read actual range from trend viewer.
		/// </summary>
		/// <param name="scale">id of the axis (or the curve)</param>
		public void TrendViewerActRange(short scale, double min, double max)
		{
			CYScaleClass yScaleClass = GetYScaleClass(scale);
			if (yScaleClass.MinActRange != min || yScaleClass.MaxActRange != max)
			{
				yScaleClass.MinActRange = min;
				yScaleClass.MaxActRange = max;
			}
		}
		
		/// <summary>
		/// Read auxiliary range from trend viewer.
		/// </summary>
		/// <param name="curve">id of the curve</param>
		public void TrendViewerAuxRange(short curve, double min, double max)
		{
			// Auxiliary limits are stored per curve, found with GetCurve.
			CCurveClass curveClass = m_TrendClassListTrend.GetCurve(curve);
			if (curveClass.MinAuxRange != min || curveClass.MaxAuxRange != max)
			{
				curveClass.MinAuxRange = min;
				curveClass.MaxAuxRange = max;
			}
		}
		
		/// <summary>
		/// Read data range from trend viewer.
		/// </summary>
		/// <param name="scale">id of the axis (or the curve)</param>
		public void TrendViewerDataXRange(double min, double max)
		{
			// Both x-range setters always target x-scale 0.
			CXScaleClass xScaleClass = GetXScaleClass(0);
			if (xScaleClass.MinDataRange != min || xScaleClass.MaxDataRange != max)
			{
				xScaleClass.MinDataRange = min;
				xScaleClass.MaxDataRange = max;
			}
		}

		/// <summary>
		/// Read actual range from trend viewer.
		/// </summary>
		/// <param name="scale">id of the axis (or the curve)</param>
		public void TrendViewerActXRange(double min, double max)
		{
			CXScaleClass xScaleClass = GetXScaleClass(0);
			if (xScaleClass.MinActRange != min || xScaleClass.MaxActRange != max)
			{
				xScaleClass.MinActRange = min;
				xScaleClass.MaxActRange = max;
			}
		}

    public void TrendViewerRangeCatch()
		{
			// Range catch itself is left to the host through UpdateEvent.
			this.UpdateEvent();
    }

		/// <summary>
		/// With Restart of TWE Messdaten erfassen anwaehlbar
		/// </summary>
		public void TrendViewerMeaCatch()
		{
			// Calls Capture on every curve's viewer object.
			foreach (CCurveClass curveClass in m_TrendClassListTrend.CurveList)
			{
				TalneFen.TVCurve curve = curveClass.TrendCurve;
				curve.Capture();
			}
		}

		/// <summary>
		/// Delete all curves from the trend (marks them deleted).
		/// </summary>
		public void DeleteCurves()
		{
			// Clears the buffered data of every curve that has both a viewer curve and a data
			// object, redisplays its value cell, then redraws the viewer once.
			foreach (CCurveClass curveClass in m_TrendClassListTrend.CurveList)
			{
				TalneFen.TVCurve curve = curveClass.TrendCurve;
				if(curve != null)
				{
					TalneFen.TVData trendData = (TalneFen.TVData) curve.Data;
					if (trendData != null)
					{
						trendData.DeleteData();
						SetGridCurveValue(curveClass);
					}
				}
			}
			this.AxTrendViewer1.Refresh();
		}

    public void SetTrendCurveParameter(Int32 aId)
		{
			// Pushes model settings onto the viewer curve. Binary curves use type 4 and others 0.
			// Both auxiliary lines share one visibility flag and take the model's aux limits.
			// Thick lines are 3 wide and others 1. The curve id must exist.
			CCurveClass curveClass = GetCurveClass(aId);
			TalneFen.TVCurve curve = curveClass.TrendCurve;
			curve.Type = (short) ((curveClass.Binary == true) ? 4 : 0);
			short aux = (short) ((curveClass.AuxLines == true) ? 1 : 0);
			curve.set_AuxVisible((short) 0, aux);
			curve.set_AuxVisible((short) 1, aux);
			curve.set_AuxValue((short) 0, curveClass.MinAuxRange);
			curve.set_AuxValue((short) 1, curveClass.MaxAuxRange);
			TalneFen.TVLineStyle lineStyle = (TalneFen.TVLineStyle)curve.LineStyle;
			lineStyle.width = (short) ((curveClass.Thick == true) ? 3 : 1);
			lineStyle.Color = curveClass.Color;
			curve.Text = curveClass.Name;
		}

		public void SetTrendCurveVisibility(Int32 aId, bool aVisible)
		{
			// Unlike SetTrendCurveParameter, a missing curve or viewer curve is silently ignored.
			CCurveClass curveClass = GetCurveClass(aId);
			if(curveClass == null)
				return;
			TalneFen.TVCurve curve = curveClass.TrendCurve;
			if(curve == null)
				return;
			curve.Visible = aVisible == true ? 1 : 0;
			curve.Enabled = aVisible == true ? 1 : 0;
		}

    public void SetTrendYScaleParameter(Int32 aId, bool aInit)
    {
      // Data limits (Min, Max, DataMin, DataMax) are always copied from the model. ForeColor is
      // first set from ScaleColor and then from Color, so Color is what remains.
      CYScaleClass yscaleClass = GetYScaleClass(aId);
			TalneFen.TVYScale yscale = yscaleClass.TrendScale;
      yscale.Visible = yscaleClass.Visible==true?1:0;
      yscale.Enabled = yscaleClass.Visible==true?1:0;
      yscale.ForeColor = yscaleClass.ScaleColor;
      TalneFen.TVRange range = ((TalneFen.TVRange) (yscale.Range));
      range.DataMin = yscaleClass.MinDataRange;
      range.Min = yscaleClass.MinDataRange;
      range.DataMax = yscaleClass.MaxDataRange;
      range.Max = yscaleClass.MaxDataRange;
      // to prevent contraction of the viewed range at each actual-catch
      if (this.ctl_ToolBar1.BtnRangeCatchPushed || aInit)
      {
				range.ActualMin = yscaleClass.MinActRange;
				range.ActualMax = yscaleClass.MaxActRange;
      }
			string yscaleFullText = BuildScaleText(yscaleClass.GetName(), yscaleClass.Unit);
			yscale.Text = yscaleFullText;
			yscale.ForeColor = yscaleClass.Color;
		}

		public void SetTrendXScaleParameter(Int32 aId)
		{
			// Called here only in XY mode. x-scale 0 gets type 0, visibility, actual and data
			// ranges and a "name [unit]" label, which SplitTextAndUnit later reads back for the
			// archive's x column.
			CXScaleClass xscaleClass = GetXScaleClass(aId);
			TalneFen.TVXScale xscale = xscaleClass.TrendScale;
			xscale.Type = (Int16) 0;
			xscale.Visible = xscaleClass.Visible==true?1:0;
			xscale.Enabled = xscaleClass.Visible==true?1:0;
			xscale.ForeColor = xscaleClass.ScaleColor;
			TalneFen.TVRange range = ((TalneFen.TVRange) (xscale.Range));
			range.ActualMin = xscaleClass.MinActRange;
			range.DataMin = xscaleClass.MinDataRange;
			range.Min = xscaleClass.MinDataRange;
			range.ActualMax = xscaleClass.MaxActRange;
			range.DataMax = xscaleClass.MaxDataRange;
			range.Max = xscaleClass.MaxDataRange;
			string xscaleFullText = BuildScaleText(xscaleClass.GetName(), xscaleClass.Unit);
			xscale.Text = xscaleFullText;
			xscale.ForeColor = xscaleClass.Color;
		}
    /// <summary>
    /// Does nothing without a model. m_bXYCurve is set first because follow mode, the x-scale reset
    /// and the x-scale parameters below all check it.
    /// </summary>
    public void InitTrendCtl(String[] aTrendPropertyNames, String[] aTrendPropertyValues,Int32 aId, bool bXYCurve)
		{
			if(m_TrendClassListTrend==null)
			{
				return;
			}
      m_bXYCurve = bXYCurve;
			// Trendviewer adjustment follows.
      // 1) prepare an equal setting, specifically the X axis
				this.SetIdenticalXScales(true);
      // 2) disable all curves (they will be enabled later... )
			for(short i=0; i< this.AxTrendViewer1.Curves; i++)
			{
				TalneFen.TVCurve curve = (TalneFen.TVCurve) this.AxTrendViewer1.get_Curve(i);
				curve.Visible = 0;
				curve.Enabled = 0;				
			}
			for(short i=0; i< AxTrendViewer1.YScales; i++)
			{
				TalneFen.TVYScale yscale = (TalneFen.TVYScale) this.AxTrendViewer1.get_YScale(i);
				yscale.Visible = 0;
				yscale.Enabled = 0;
			}
			// Saved settings are applied after the defaults and hiding above, so a stored XYScale
			// overrides the shared default. They are applied before follow mode, so a
			// ToolbarButtons entry has already set m_InternCyclicRefresh.
			SetTrendDataFromString(aTrendPropertyNames, aTrendPropertyValues);
			foreach (CYScaleClass yScaleClass in m_TrendClassListTrend.YScaleList)
			{
				// Scales are set with aInit true, so their actual ranges come from the model
				// whatever the range catch state.
				SetTrendYScaleParameter(yScaleClass.ScaleId, true);
			}
			foreach (CCurveClass curveClass in m_TrendClassListTrend.CurveList)
			{
        // 3) in the next position the actual curve will be taken
        SetTrendCurveParameter(curveClass.CurveId);
        // 4) now only the curve will be enabled which are really needed
        SetTrendCurveVisibility(curveClass.CurveId, true);
			}
			{
				TalneFen.TVXScale xscale = (TalneFen.TVXScale) this.AxTrendViewer1.get_XScale((Int16) 0);
				xscale.FollowModeButton = 1;
				// Follow mode starts only when points come from UpdateTo events, that is, when the
				// internal cyclic refresh is off.
				this.SetFollowMode(!m_InternCyclicRefresh);
				this.InitXScale();
				if (m_bXYCurve)
					SetTrendXScaleParameter(0);
				this.AxTrendViewer1.HorizontalScText = true;
				this.AxTrendViewer1.OverviewBars = false;
				this.AxTrendViewer1.StripChartsStyle = (Int16) 3;
			}
		}

		public void InitToolBarButtons()
		{
			//ruler
			TalneFen.TVRuler ruler =  (TalneFen.TVRuler) this.AxTrendViewer1.Ruler;
			// Aligns the toolbar's pushed states with the viewer after configuration; here any
			// nonzero ruler visibility counts as on. The archive buttons start in the stopped
			// state.
			bool isRulerOn = ruler.Visible != 0;
			this.ctl_ToolBar1.BtnRulerPushed = isRulerOn;

			//tool tip
			this.ctl_ToolBar1.BtnToolTipPushed = this.AxTrendViewer1.DataWindows;
			//docking scales
			this.ctl_ToolBar1.BtnScalePosPushed = this.TrendDockingScales;
			//y axis common scale
			this.ctl_ToolBar1.BtnXYScalePushed = this.GetIdenticalXScales();
			//Archiv
			this.ctl_Archive1.BtnStopEnabled = false;
			this.ctl_Archive1.BtnBreakEnabled = false;
			this.ctl_Archive1.BtnStartEnabled = true;
			this.ctl_Archive1.BtnSettingsEnabled = true;
		}

    public void UpdateTrendCtl(String[] aTrendPropertyNames, String[] aTrendPropertyValues,Int32 aId, bool bXYCurve)
		{
			if(m_TrendClassListTrend==null)
			{
				return;
			}
			// Re-applies scale settings with aInit false, so actual ranges change only while range
			// catch is pushed. The XY x-scale is refreshed as well.
			foreach (CYScaleClass yScaleClass in m_TrendClassListTrend.YScaleList)
			{
				SetTrendYScaleParameter(yScaleClass.ScaleId, false);
			}
			if (m_bXYCurve)
				SetTrendXScaleParameter(0);
		}

		public string[] GetStringFromTrendData(Int32 aId, String[] aPropertyNames)
		{
			// Returns one value string per requested name, in the same order. A null name array
			// shows a warning and returns null.
			if ((aPropertyNames == null))
			{
				//Do not write values so we get defaults
				if(m_Env != null)
				{
          m_Env.ShowMessage(m_LanguageTable.GetRefName("GuiMsgConfigSaveNoDataErr"), m_Env.VersionInformationName, MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1);
				}
				return null;
			}

			int propertyCount = (Int32) aPropertyNames.Length;
			string[] propertyValues = new string[propertyCount];
        
			//Export the data for all properties requested
			string currentPropertyName = string.Empty;
			string currentPropertyValue = string.Empty;
			for (Int32 i = 0; i < propertyCount; i += 1)
			{
				try
				{
					currentPropertyName = aPropertyNames[i];
					currentPropertyValue = string.Empty;

					// An unknown name throws, is logged and reported, and leaves its slot null.
					// BarColor and ActualScaleRanges yield empty strings. Factors use the
					// invariant culture so SetTrendDataFromString parses them in any locale. Flags
					// use bool.ToString ("True"/"False"), which Convert.ToBoolean reads back.
					switch (currentPropertyName)
					{
						case cCfg_Id:
							//Id
							currentPropertyValue = m_TrendClassListTrend.Id.ToString();
							break;
						case cCfg_ToolTip:
							//ToolTip
							currentPropertyValue = TrendToolTip.ToString();
							break;
						case cCfg_ScaleWithFactor:
							//ScaleWithFactor
							currentPropertyValue = this.AxTrendViewer1.ScaleWidthFactor.ToString(CultureInfo.InvariantCulture);
							break;
						case cCfg_FontScaleFactor:
							//FontScaleFactor
							currentPropertyValue = this.AxTrendViewer1.FontScaleFactor.ToString(CultureInfo.InvariantCulture);
							break;
						case cCfg_BarColor:
							//BarColor
							break;
						case cCfg_Ruler:
							//Ruler
							currentPropertyValue = TrendRuler.ToString();
							break;
						case cCfg_DockingScale:
							//DockingScale
							currentPropertyValue = TrendDockingScales.ToString();
							break;
						case cCfg_XYScale:
							//XYScale
							currentPropertyValue = GetIdenticalXScales().ToString();
							break;
						case cCfg_YScalePositions:
							//YScalePositions
							currentPropertyValue = GetYScalePositions().ToString();
							break;
						case cCfg_YScaleAuxRanges:
							//YScaleAuxRanges
							currentPropertyValue = GetYScaleAuxRanges().ToString();
							break;
						case cCfg_CycleTime:
							//CycleTime
							currentPropertyValue = ctl_ToolBar1.GetCycleTime().ToString();
							break;
						case cCfg_ActualScaleRanges:
							//ActualScaleRanges
							break;
						case cCfg_CycleTimeRange:
							//CycleTimeRange
							currentPropertyValue = ctl_ToolBar1.GetCycleTimeRange();
							break;
						case cCfg_CurveButtons:
							//CurveButtons
							currentPropertyValue = System.Convert.ToString(this.AxTrendViewer1.CurveButtons);
							break;
						case cCfg_ToolbarButtons:
							// ToolbarButtons
							currentPropertyValue = GetToolbarButtons();
							break;
						case cCfg_DisplayCurvesWhileRecording:
							// DisplayCurvesWhileRecord
							currentPropertyValue = m_DisplayCurvesWhileRecording.ToString();
							break;
						default:
							throw new System.ApplicationException(m_LanguageTable.GetRefName("GuiMsgConfigPropertyInvalidErr"));
					}
					propertyValues[i] = currentPropertyValue;
				}
				catch (System.Exception ex)
				{
					CTraceLog.TraceErrorException(ex);
					if(m_Env != null)
					{
						string strMessage = m_LanguageTable.GetRefName("GuiMsgConfigPropertyErr");
						strMessage = string.Format( strMessage, currentPropertyName, currentPropertyValue, ((ex).GetType()).ToString() + ": " + ex.Message);
						m_Env.ShowMessage( strMessage, m_Env.VersionInformationName, MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1);
					}
				}
			}
			return propertyValues;
		}

		/// <summary>
		/// Sets the property values
		/// </summary>
		/// <param name="aPropertyNames">Names of the properties that are to be set</param>
		/// <param name="aPropertyValues">Values of the properties that are to be set</param>
		public void SetTrendDataFromString(String[] aPropertyNames, String[] aPropertyValues)
		{
			// Pairs names and values by index, and a null array shows a warning and keeps the
			// current settings. Each entry is applied in its own try, so one bad value is logged
			// and reported without stopping the rest. A value array shorter than the name array
			// fails only the extra entries.
			if ((aPropertyNames == null) || (aPropertyValues == null))
			{
				//Do not reload values so we keep defaults
				if(m_Env!=null)
				{
					m_Env.ShowMessage(m_LanguageTable.GetRefName("GuiMsgConfigLoadNoDataErr"), m_Env.VersionInformationName, MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1);
				}
				return;
			}

			//Set every value by the Switch statement. If a property is invalid, it is ignored.
			string aPropName = string.Empty;
			string aPropValue = string.Empty;
			for (int i = 0; i < aPropertyNames.Length; i++)
			{
				try
				{
					aPropName = aPropertyNames[i];
					aPropValue = aPropertyValues[i];

					switch (aPropName)
					{
						case cCfg_Id:
							//Id
							break;
						case cCfg_ToolTip:
							//ToolTip
							TrendToolTip = System.Convert.ToBoolean(aPropValue);
							break;
						// Commas become dots before invariant parsing, so "1,5" and "1.5" both
						// give 1.5; the font factor below is parsed the same way.
						case cCfg_ScaleWithFactor:
							//ScaleWithFactor
							double scaleWidthFactor = System.Convert.ToDouble(aPropValue.Replace(",", "."), CultureInfo.InvariantCulture);
							this.AxTrendViewer1.ScaleWidthFactor = scaleWidthFactor;
							break;
						case cCfg_FontScaleFactor:
							//FontScaleFactor
							double FontScaleFactor = System.Convert.ToDouble(aPropValue.Replace(",", "."), CultureInfo.InvariantCulture);
							this.AxTrendViewer1.FontScaleFactor = FontScaleFactor;
							break;
						case cCfg_BarColor:
							//BarColor
							break;
						case cCfg_Ruler:
							//Ruler
							TrendRuler = System.Convert.ToBoolean(aPropValue);
							break;
						case cCfg_DockingScale:
							//DockingScale
							TrendDockingScales = System.Convert.ToBoolean(aPropValue);
							break;
						case cCfg_XYScale:
							//XYScale
							SetIdenticalXScales(System.Convert.ToBoolean(aPropValue));
							break;
						case cCfg_YScalePositions:
							//YScalePositions
							SetYScalePositions(aPropValue);
							break;
						case cCfg_YScaleAuxRanges:
							//YScaleAuxRanges
							SetYScaleAuxRanges(aPropValue);
							break;
						case cCfg_CycleTime:
							//CycleTime
							this.ctl_ToolBar1.SetCycleTime(System.Convert.ToInt32(aPropValue));
							break;
						case cCfg_ActualScaleRanges:
							//ActualScaleRanges
							break;
						case cCfg_CycleTimeRange:
							//CycleTimeRange
							ctl_ToolBar1.SetCycleTimeRange(aPropValue);
							break;
						case cCfg_CurveButtons:
							//CurveButtons
							this.AxTrendViewer1.CurveButtons = System.Convert.ToInt16(aPropValue);
							break;
						case cCfg_ToolbarButtons:
							// ToolbarButtons
							SetToolbarButtons(aPropValue);
							break;
						case cCfg_DisplayCurvesWhileRecording:
							// DisplayCurvesWhileRecord
							m_DisplayCurvesWhileRecording = System.Convert.ToBoolean(aPropValue);
							break;
						default:
							throw new System.ApplicationException(m_LanguageTable.GetRefName("GuiMsgConfigPropertyInvalidErr"));
					}
				}
				catch (System.Exception ex)
				{
					CTraceLog.TraceErrorException(ex);
					if(m_Env != null)
					{
						string strMessage = m_LanguageTable.GetRefName("GuiMsgConfigPropertyErr");
						strMessage = string.Format(strMessage, aPropName, aPropValue, ((ex).GetType()).ToString() + ": " + ex.Message);
						m_Env.ShowMessage(strMessage, m_Env.VersionInformationName, MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1);
					}
				}
			}
		}


		/// <summary>
		/// Reads from the Archive Setup File and saves the value for the individual attributes within the internal parameters
		/// </summary>
		///  <param name="aId">Set Id for settings .ini</param>
		public void InitArchiveCtrl(Int32 aId, string aStrAppPath)
		{
			// The archive is initialised with m_bXYCurve, so InitTrendCtl must have run first to
			// set it.
			ctl_Archive1.Initialize(aStrAppPath, m_bXYCurve, m_Env);
			if(m_TrendClassListTrend!=null)
			{
				// Column descriptors come in triples of name, unit and type. There is one triple
				// for x, then a value triple and a status triple per curve, giving 3 + 6n entries;
				// two curves give 15.
				int firstColCount = 3;
				if (m_bXYCurve)
					firstColCount = 3;
				string[] columnsArray = new string[firstColCount + m_TrendClassListTrend.CurveList.Count * 3 * 2];

				int columnIndex = 0;
				if(m_LanguageTable!=null)
				{
					if( m_bXYCurve )
					{
						TalneFen.TVXScale xscale =  (TalneFen.TVXScale ) AxTrendViewer1.get_XScale((Int16)0);
						string dataColumnText = "X-Scale";
						string unitColumnText = string.Empty;
						// In XY mode the x column is named from the x-scale label, so "Position
						// [mm]" gives the name "Position " and the unit "mm". Without brackets,
						// "X-Scale" and an empty unit remain.
						SplitTextAndUnit(xscale.Text, ref dataColumnText, ref unitColumnText);
						columnsArray[columnIndex] = dataColumnText;
						columnsArray[columnIndex + 1] = unitColumnText;
						columnsArray[columnIndex + 2] = "FLOAT";
					}
					else
					{
						columnsArray[columnIndex] = ctl_Archive.strLangTimeStampKey;
						columnsArray[columnIndex + 1] = "";
						columnsArray[columnIndex + 2] = "VARCHAR(20)";
					}
				}
				// Without a language table the first triple stays null, but the curve columns
				// still start at index 3.
				columnIndex += 3;

				//process one curve
				for (int curveIndex = 0; curveIndex < m_TrendClassListTrend.CurveList.Count; curveIndex++)
				{
					CCurveClass curveClass = m_TrendClassListTrend.GetCurve(curveIndex);
					columnsArray[columnIndex] = curveClass.Name;
					columnsArray[columnIndex + 1] = curveClass.Unit;
					columnsArray[columnIndex + 2] = "FLOAT";
					columnsArray[columnIndex + 3] = ctl_Archive.strLangStatusKey + " " + curveClass.Name;
					columnsArray[columnIndex + 4] = "";
					columnsArray[columnIndex + 5] = "INT";
					columnIndex += 6;
				}
				ctl_Archive1.InitializeSettingGrid(columnsArray);
			}
			// Settings for aId are loaded after the column layout has been handed over.
			ctl_Archive1.InitializeSettings(aId);
		}
		
		/// <summary>
		/// Reads from the Archive Setup File and updates the merging
		/// </summary>
		///  <param name="aId">Set Id for settings .ini</param>
		public void UpdateArchiveCtrl(Int32 aId, string aStrAppPath)
		{
			// Builds the same column list as InitArchiveCtrl and passes it to UpdateSettingGrid,
			// without re-initialising the archive or reloading its settings.
			if(m_TrendClassListTrend!=null)
			{
				int firstColCount = 3;
				if (m_bXYCurve)
					firstColCount = 3;
				string[] columnsArray = new string[firstColCount + m_TrendClassListTrend.CurveList.Count * 3 * 2];

				int columnIndex = 0;
				if(m_LanguageTable!=null)
				{
					if( m_bXYCurve )
					{
						TalneFen.TVXScale xscale = (TalneFen.TVXScale) AxTrendViewer1.get_XScale((Int16) 0);
						string dataColumnText = "X-Scale";
						string unitColumnText = string.Empty;
						SplitTextAndUnit(xscale.Text, ref dataColumnText, ref unitColumnText);
						columnsArray[columnIndex] = dataColumnText;
						columnsArray[columnIndex + 1] = unitColumnText;
						columnsArray[columnIndex + 2] = "FLOAT";
					}
					else
					{
						columnsArray[columnIndex] = ctl_Archive.strLangTimeStampKey;
						columnsArray[columnIndex + 1] = "";
						columnsArray[columnIndex + 2] = "VARCHAR(20)";
					}
				}
				columnIndex += 3;

				//process one curve
				for (int curveIndex = 0; curveIndex < m_TrendClassListTrend.CurveList.Count; curveIndex++)
				{
					CCurveClass curveClass = m_TrendClassListTrend.GetCurve(curveIndex);
					columnsArray[columnIndex] = curveClass.Name;
					columnsArray[columnIndex + 1] = curveClass.Unit;
					columnsArray[columnIndex + 2] = "FLOAT";
					columnsArray[columnIndex + 3] = ctl_Archive.strLangStatusKey + " " + curveClass.Name;
					columnsArray[columnIndex + 4] = "";
					columnsArray[columnIndex + 5] = "INT";
					columnIndex = columnIndex + 6;
				}
				ctl_Archive1.UpdateSettingGrid(columnsArray);
			}
		}


		/// <summary>
		/// Every Axis is processed within the CCurveClass object to the FlexGrid
		/// </summary>
		/// <param name="aTrendListTrend">Reference to the CTrendClassListTrend object holding all curves and axis</param>
		public void InitFlexGrid(CTrendClassListTrend aTrendListTrend, CDtmUnitTables unitTables)
		{
			// Replaces the model and unit tables and clears the grid back to its header row. It
			// then creates one "Trend_<colour name>" style per palette colour, so each curve's
			// colour cell can use the style matching its colour.
			m_TrendClassListTrend = aTrendListTrend;
			m_UnitTables = unitTables;
			this.c1FlexGrid1.Clear();
			// Creation of a flexgrid table.
			this.c1FlexGrid1.Rows.Count = 1;
			this.c1FlexGrid1.BorderStyle = C1.Win.C1FlexGrid.Util.BaseControls.BorderStyleEnum.None;
			CreateFlexGridHeader();
			int nR = 1;
			Color colorValue;
			// loop through all available colors an create a cell style for each of them
			C1.Win.C1FlexGrid.CellStyle colorCellStyle;
			CTrendColors temp = new CTrendColors();
			foreach (Color aColor in temp)
			{
				string styleName = "Trend_" + aColor.Name;
				colorCellStyle = this.c1FlexGrid1.Styles.Add(styleName);
				colorCellStyle.ForeColor = aColor;
				colorCellStyle.ComboList = "...";
			}

			CYScaleClass yscaleClass;
			string unitStyleName;
			C1.Win.C1FlexGrid.CellRange rngValueStyle;
			string curveStyleName;
			CGridRow curveScale;
			foreach (CCurveClass curveClass in aTrendListTrend.CurveList)
			{
				// One row per curve. Column 0 shows the scale's name, and the hidden columns keep
				// the scale and curve ids. Flag cells get the shared "bool" style, and the unit
				// cell gets a per-curve combo list from the unit tables for the curve's unit.
				this.c1FlexGrid1.Rows.Add();
				yscaleClass = m_TrendClassListTrend.GetTrendYScale(curveClass.ScaleId);
				this.c1FlexGrid1[nR, (Int32) eFlexGridHeader.eEmpty]	    = yscaleClass.GetName();
				this.c1FlexGrid1[nR, (Int32) eFlexGridHeader.eScaleID]	    = curveClass.ScaleId;
				this.c1FlexGrid1[nR, (Int32) eFlexGridHeader.eCurveID]	    = curveClass.CurveId;
				this.c1FlexGrid1[nR, (Int32) eFlexGridHeader.eName]	    = curveClass.Name;
				this.c1FlexGrid1[nR, (Int32) eFlexGridHeader.eValue]	    = "";
				this.c1FlexGrid1[nR, (Int32) eFlexGridHeader.eUnit]	    = curveClass.Unit; //ComboListe
				this.c1FlexGrid1[nR, (Int32) eFlexGridHeader.eAuxLines]	= curveClass.AuxLines;
				this.c1FlexGrid1[nR, (Int32) eFlexGridHeader.eBinary]	  = curveClass.Binary;
				this.c1FlexGrid1[nR, (Int32) eFlexGridHeader.eColor]	    = "";
				this.c1FlexGrid1[nR, (Int32) eFlexGridHeader.eThick]	    = curveClass.Thick;
				this.c1FlexGrid1[nR, (Int32) eFlexGridHeader.eArchive]	  = curveClass.Archive;

				colorCellStyle = this.c1FlexGrid1.Styles.Add("bool");
				colorCellStyle.DataType = typeof(bool);
				colorCellStyle.ImageAlign = C1.Win.C1FlexGrid.ImageAlignEnum.CenterCenter;
				colorCellStyle.TextAlign = C1.Win.C1FlexGrid.TextAlignEnum.CenterCenter;

				unitStyleName = GetUnitListStyleName(curveClass.CurveId);
				colorCellStyle = this.c1FlexGrid1.Styles.Add(unitStyleName);
				colorCellStyle.DataType = typeof(string);
				colorCellStyle.ComboList = m_UnitTables.GetComboListString(curveClass.Unit);

				//set ColumnStyle
				rngValueStyle = this.c1FlexGrid1.GetCellRange(nR, (Int32) eFlexGridHeader.eAuxLines);
				rngValueStyle.Style = this.c1FlexGrid1.Styles["bool"];

				rngValueStyle = this.c1FlexGrid1.GetCellRange(nR, (Int32) eFlexGridHeader.eThick);
				rngValueStyle.Style = this.c1FlexGrid1.Styles["bool"];

				rngValueStyle = this.c1FlexGrid1.GetCellRange(nR, (Int32) eFlexGridHeader.eBinary);
				rngValueStyle.Style = this.c1FlexGrid1.Styles["bool"];

				// The curve's Win32 colour is turned back into a Color to find its palette style
				// by name.
				colorValue = System.Drawing.ColorTranslator.FromWin32((Int32)curveClass.GetColor());
				curveStyleName = "Trend_" + colorValue.Name;
				rngValueStyle = this.c1FlexGrid1.GetCellRange(nR, (Int32) eFlexGridHeader.eColor);
				rngValueStyle.Style = this.c1FlexGrid1.Styles[curveStyleName];

				rngValueStyle = this.c1FlexGrid1.GetCellRange(nR, (Int32) eFlexGridHeader.eArchive);
				rngValueStyle.Style = this.c1FlexGrid1.Styles["bool"];

				rngValueStyle = this.c1FlexGrid1.GetCellRange(nR, (Int32) eFlexGridHeader.eUnit);
				rngValueStyle.Style = this.c1FlexGrid1.Styles[unitStyleName];

				curveScale = this.GetDataFromRow(c1FlexGrid1.Rows[nR]);
				// Each new row is sent to the host once, just as after an edit.
				this.UpdateGridRow(curveScale);
				nR += 1;
			}

			// The ids, eCount and the binary flag are hidden, while aux lines stay visible. Value
			// and position are read-only and drawn in control colours.
			this.c1FlexGrid1.Cols[(Int32) eFlexGridHeader.eCurveID].Visible = false;
			this.c1FlexGrid1.Cols[(Int32) eFlexGridHeader.eScaleID].Visible = false;
			this.c1FlexGrid1.Cols[(Int32) eFlexGridHeader.eCount].Visible = false;
			this.c1FlexGrid1.Cols[(Int32) eFlexGridHeader.eBinary].Visible = false;
			this.c1FlexGrid1.Cols[(Int32) eFlexGridHeader.eAuxLines].Visible = true;

			//change colors of the value cell area
			this.c1FlexGrid1.Cols[(Int32) eFlexGridHeader.eValue].AllowEditing = false;
			SetGridColumnBackColor((Int32) eFlexGridHeader.eValue, SystemColors.Control);
			SetGridColumnBorderColor((Int32) eFlexGridHeader.eValue, SystemColors.ControlDark);

			//change colors of the ePosition (Position) area
			this.c1FlexGrid1.Cols[(Int32) eFlexGridHeader.ePosition].AllowEditing = false;
			SetGridColumnBackColor((Int32) eFlexGridHeader.ePosition, SystemColors.Control);
			SetGridColumnBorderColor((Int32) eFlexGridHeader.ePosition, SystemColors.ControlDark);

			this.c1FlexGrid1.DrawMode = C1.Win.C1FlexGrid.DrawModeEnum.OwnerDraw;
			// Sorting by column 1, the scale id, groups curves of the same scale together. The
			// user cannot re-sort or resize columns and can only drag rows.
			this.c1FlexGrid1.Sort(C1.Win.C1FlexGrid.SortFlags.Ascending | C1.Win.C1FlexGrid.SortFlags.IgnoreCase, 1); // flexgrid sorting
			this.c1FlexGrid1.Subtotal(C1.Win.C1FlexGrid.AggregateEnum.Clear);
			//turn off the column resizing
			this.c1FlexGrid1.AllowResizing = C1.Win.C1FlexGrid.AllowResizingEnum.None;
			//turn off the flexgrids built-in sorting
			this.c1FlexGrid1.AllowSorting = C1.Win.C1FlexGrid.AllowSortingEnum.None;
			//allow dragging of rows
			this.c1FlexGrid1.AllowDragging = C1.Win.C1FlexGrid.AllowDraggingEnum.Rows;

			this.c1FlexGrid1.AutoSizeCols();
			this.c1FlexGrid1.Refresh();

			//set curve values
			SetGridCurveValues();
			//set yScale values
			SetGridRulerPosValues(null);
			//Make a copy of the original grid layout (for keeping relative column size on form resizing)
			m_OrginalGridColSize = new int[this.c1FlexGrid1.Cols.Count];
			// The widths after AutoSizeCols become the reference that c1FlexGrid1_Layout scales
			// from.
			int index = 0;
			foreach(C1.Win.C1FlexGrid.Column orginalColumn in this.c1FlexGrid1.Cols)
			{
				m_OrginalGridColSize[index] = orginalColumn.WidthDisplay;
				index++;
			}
			// Finally the legend panel is shrunk to its rows, as in splitTrend_SplitterMoved.
			int visibleYHeight = GetFlexGridVisibleRowsHeight();
			if (visibleYHeight < this.c1FlexGrid1.ClientSize.Height)
			{
				int frameHeight = this.pnlLegende.ClientSize.Height - this.c1FlexGrid1.ClientSize.Height;
				this.pnlLegende.ClientSize = new Size(this.pnlLegende.ClientSize.Width, visibleYHeight + frameHeight);
				this.pnlLegende.Invalidate(true);
			}
		}
		
		/// <summary>
		/// Update the FlexGrid
		/// </summary>
		public void UpdateFlexGrid()
		{
			// Brings the unit column in line with the model. For each curve row whose cell differs
			// from the curve's unit, it updates the cell, the curve's unit combo list and its
			// value text. Rows with a negative or empty curve id are skipped.
			int rowMax = this.c1FlexGrid1.Rows.Count;
			for (int i = 1; i < rowMax; i++)
			{
				object curveId = this.c1FlexGrid1[i, (Int32) eFlexGridHeader.eCurveID];
				if (curveId != null)
				{
					Int32 curveIndex = (Int32) curveId;
					if (curveIndex >= 0)
					{
						//Adopt to new column structure
						CCurveClass curveClass = m_TrendClassListTrend.GetCurve(curveIndex);
						if (curveClass != null)
						{
							string oldCol7 = (string) (this.c1FlexGrid1[i, (Int32) eFlexGridHeader.eUnit]);
							if (!string.Equals(oldCol7 , curveClass.Unit))
							{
								this.c1FlexGrid1[i, (Int32) eFlexGridHeader.eUnit] = curveClass.Unit;
								string unitStyleName = GetUnitListStyleName(curveClass.CurveId);
								C1.Win.C1FlexGrid.CellStyle colorCellStyle = this.c1FlexGrid1.Styles[unitStyleName];
								string comboListItems = m_UnitTables.GetComboListString(curveClass.Unit);
								colorCellStyle.ComboList = comboListItems;

								SetGridCurveValue(curveClass);
							}
						}
					}
				}
			}
		}

    #endregion


  }
}
