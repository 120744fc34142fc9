/*
 * Provides a Windows Forms toolbar control for archiving recorded curve data, with buttons for
 * start, break, stop, auto archive, archive all and settings. Initialize creates a CSV archive
 * backend, opens the settings database, and builds the language table, the settings form and the
 * settings object, then switches the control into auto-archive mode. Each toolbar click is
 * dispatched by the button's index to a handler. Those handlers change RecordState, and its setter
 * updates button states and the two-second blink timer. The host calls SaveCurvePointsSet, which
 * checks the mode and recording state before writing through whichever CArchive subclass is
 * active. Archive, settings and dialog work relies on objects that only Initialize creates, so it
 * must be called first.
 */
using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;
using RENLENIX.PrivateFunction.Core;
using MIDETRA.DTM.PrivateFunctions;
using MIDETRA.DTM.Model.DataModel;
namespace RENLENIX.PrivateFunction.Archive
{
	/// <summary>
	/// Summary description for ctl_Archive.
	/// </summary>
	public class ctl_Archive : System.Windows.Forms.UserControl
	{
		#region private fields

		/// <summary>
		/// Created in the constructor with a 5000 ms auto-pop, a 500 ms initial delay and a 10 ms
		/// reshow delay.
		/// </summary>
		private ToolTip m_ToolTip;
		/// <summary>
		/// Passed to CDatabase in Initialize along with DATABASEVERSION and the application path.
		/// </summary>
		private const string DATABASENAME							= "DTMArchiveModel.xml";
		private const string DATABASEVERSION 			      = "1.0.0";
        /// <summary>
        /// Passed to CLanguageTable in Initialize as its file name argument.
        /// </summary>
        private const string LANGUAGE_TABLE_FILENAME    = "DtmArchiveModel_";


		#endregion

    #region public constants


    /// <summary>
    /// Concatenating an enum with a string uses the member name, so this key is "%eTimeStamp%" and
    /// the status key below is "%eState%".
    /// </summary>
    public static readonly String strLangTimeStampKey = "%" + eArchiveText.eTimeStamp + "%";
    public static readonly String strLangStatusKey = "%" + eArchiveText.eState + "%";
    #endregion

    #region public Enums

    public enum eArchiveText
    {
      eTimeStamp = 0,
      eState = 1,
    };
    #endregion

    #region Delegate
    /// <summary>
    /// Raised by the archive-all handler once the archive is ready to write. It is invoked without
    /// a null check, so the host must subscribe before that button is used.
    /// </summary>
    public delegate void ArchiveBufferDelegate();
    public event ArchiveBufferDelegate ArchiveBuffer;
    /// <summary>
    /// Forwards errors reported by the active archive backend to the host, which must subscribe
    /// because the event is raised without a null check.
    /// </summary>
    public delegate void SendErrorMessageDelegate(String aStrErrMessage, String aStringCaption);
    public event SendErrorMessageDelegate SendErrorMessage;
    #endregion

    #region Button
    /// <summary>
    /// The three recording events and AutoArchiveButtonClick are raised from toolBar1_ButtonClick
    /// without null checks, so each one needs a subscriber.
    /// </summary>
    public event EventHandler RecordingStarted;
    public event EventHandler RecordingBreaked;
    public event EventHandler RecordingStopped;
    public event ToolBarButtonClickEventHandler AutoArchiveButtonClick;
    #endregion

    /// <summary>
    /// Indexed by eButtons, not by toolbar position. For example, eButtons.eArchiveAll is 2 and
    /// selects "GuiArchiveBtArchiveAll". The empty entries belong to the separator and eStart1,
    /// which SetLanguageText never reads.
    /// </summary>
    private string[] languageKeys = {"", "GuiArchiveBtStart", "GuiArchiveBtArchiveAll", "GuiArchiveBtBreak", "GuiArchiveBtStop", "GuiArchiveBtSettings", "", "GuiArchiveBtAutoArchive"};
  	private System.Windows.Forms.ToolBar toolBar1;
	private System.Windows.Forms.ImageList imageList1;
  private ToolBarButton m_BtnSeparator;
	private ToolBarButton m_BtnStart;
  private ToolBarButton m_BtnBreak;
	private ToolBarButton m_BtnStop;
	private ToolBarButton m_BtnSettings;
	private ToolBarButton m_BtnArchiveAll;
	private ToolBarButton m_BtnAutoArchive;
  /// <summary>
  /// Ticks every 2000 ms and swaps the auto-archive button between image 0 and image 1. It is
  /// switched on by the recording start state and by pushing auto archive, and switched off by
  /// break, stop or releasing auto archive.
  /// </summary>
  private System.Windows.Forms.Timer timer1;
  private IContainer components;

		#region private variables
		public enum eRecordStates
		{
			eRecStop = 0,
			eRecBreak,
			eRecStart,
			/// <summary>
			/// These aliases share values with the e-prefixed names, so Recording and eRecStart
			/// compare equal.
			/// </summary>
			Stopped = eRecStop,
			Breaked = eRecBreak,
			Recording = eRecStart
		};
    //member variables for state of ctl_Archive
    private eRecordStates m_State							= eRecordStates.eRecStop;

		private CSettings					m_Settings								= null;										//contains all settings
		private Cfrm_Settings 		m_FrmSettings 						= null;										//settings form
    private CDatabase					m_Database				        = null;										//database
    private CDataTable				m_DataTable							  = null;										//table manager for the database
		private CArchive					m_Archive 					   	  = null;										//Archive controller (ogg/xcl)
		private CLanguageTable		m_LanguageTable					  = null;										//Language controller
    /// <summary>
    /// Holds which of the two blink images the timer will show next: 0 selects image 0, and 1
    /// selects image 1.
    /// </summary>
    private int               m_ButtonFace                  = 0;                      //bt_archive_none or bt_archive_actual
    /// <summary>
    /// Only the CSV backend receives this flag, when SetArchiveCtrl constructs it.
    /// </summary>
    private bool              m_bXYCurve                    = false;
    private bool              m_AutoArchiving               = false;
    #endregion
    #region private fields
    /// <summary>
    /// Gives the index into languageKeys for each button; this order is unrelated to where the
    /// button sits on the toolbar.
    /// </summary>
    public enum eButtons
    {
      eSeparator = 0,
      eStart,
      eArchiveAll,
      eBreak,
      eStop,
      eSettings,
      eStart1,
      eAutoArchive
    };

    /// <summary>
    /// PostInitialize adds the buttons in this value order, so each value equals the button's index
    /// in toolBar1.Buttons. SetButtonVisible, GetButtonVisible and toolBar1_ButtonClick depend on
    /// that match, so reordering these members moves the buttons and changes the dispatch.
    /// </summary>
    public enum eButtonsPosition
    {
      eSeparatorPos = 0,
      eStartPos,
      eBreakPos,
      eStopPos,
      eAutoArchivePos,
      eArchiveAllPos,
      eSettingsPos
    };
    #endregion
    #region Property BtnStartEnabled
    public bool BtnStartEnabled
		{
      set { m_BtnStart.Enabled = value; }
      get { return m_BtnStart.Enabled; }
		}
    #endregion
    #region Property BtnStopEnabled
    public bool BtnStopEnabled
		{
      set { m_BtnStop.Enabled = value; }
      get { return m_BtnStop.Enabled; }
		}
    #endregion
    #region Property BtnBreakEnabled
    public bool BtnBreakEnabled
	  {
      set { m_BtnBreak.Enabled = value; }
      get { return m_BtnBreak.Enabled; }
	  }
    #endregion
    #region Property BtnSettingsEnabled
    public bool BtnSettingsEnabled
	  {
      set { m_BtnSettings.Enabled = value; }
      get { return m_BtnSettings.Enabled; }
	  }
    #endregion
    #region Property RecordState
    /// <summary>
    /// The setter reapplies the button states and timer state on every assignment, even if the
    /// value has not changed.
    /// </summary>
    public eRecordStates RecordState
		{
			get
			{
				return m_State;
			}
			set
			{
				m_State = value;
				OnRecordStateChanged(value);
			}
		}
    #endregion
    #region Property AutoArchiving
    /// <summary>
    /// The setter toggles which buttons are visible: manual mode shows start, break and stop, while
    /// auto mode shows only the auto-archive button.
    /// </summary>
    public bool AutoArchiving
		{
			get
			{
				return m_AutoArchiving;
			}
			set
			{
        m_AutoArchiving = value;
			  OnAutoArchivingChanged(value);
			}
		}
    #endregion
    #region private IAppEnvironment
    private IAppEnvironment m_Env = null;
    #endregion
    #region Constructor
		public ctl_Archive()
		{
			// This call is required by the Windows.Forms Designer.
			InitializeComponent();
      // Must follow InitializeComponent, because it adds buttons to toolBar1, which is created
      // there.
      PostInitialize();
      m_ToolTip = new ToolTip();
      m_ToolTip.AutoPopDelay = 5000;
      m_ToolTip.InitialDelay = 500;
      m_ToolTip.ReshowDelay = 10;
		}
    #endregion
    #region Dispose
    protected override void Dispose( bool disposing )
		{
			if( disposing )
			{
				if(components != null)
				{
					components.Dispose();
				}
        #region dispose LanguageTable 
        // Closes the language table and the database that Initialize opened; before Initialize
        // both fields are null and are skipped.
        if (m_LanguageTable != null)
        {
          m_LanguageTable.CloseDB();
        }
        #endregion

        #region dispose DataBase
        if (m_Database != null)
          m_Database.CloseDatabase();
        #endregion

        #region dispose Timer
        timer1.Enabled = false;
        #endregion

        // Detaches this control's handlers from the current archive; only the archive in m_Archive
        // at disposal time is handled here.
        if (m_Archive != null)
        {
		      m_Archive.SendErrorMessage -= new RENLENIX.PrivateFunction.Archive.CArchive.SendErrorMessageDelegate(m_Archive_SendErrorMessage);
		      m_Archive.SendShowMessage -= new RENLENIX.PrivateFunction.Archive.CArchive.SendShowMessageDelegate(m_Archive_SendShowMessage);
        }
			  m_Env = null;
			}

			base.Dispose( disposing );
		}
    #endregion
		#region Designer generierter Code 
		/// <summary>
		/// Erforderliche Methode für die Designerunterstützung. Der Inhalt der Methode kann nicht
		/// mit dem Code-Editor geändert werden.
		/// </summary>
		private void InitializeComponent()
		{
      this.components = new System.ComponentModel.Container();
      System.Resources.ResourceManager resources = new System.Resources.ResourceManager(typeof(ctl_Archive));
      this.toolBar1 = new System.Windows.Forms.ToolBar();
      this.imageList1 = new System.Windows.Forms.ImageList(this.components);
      this.timer1 = new System.Windows.Forms.Timer(this.components);
      this.SuspendLayout();
      // 
      // toolBar1
      // 
      this.toolBar1.Appearance = System.Windows.Forms.ToolBarAppearance.Flat;
      this.toolBar1.DropDownArrows = true;
      this.toolBar1.ImageList = this.imageList1;
      this.toolBar1.Location = new System.Drawing.Point(0, 0);
      this.toolBar1.Name = "toolBar1";
      this.toolBar1.ShowToolTips = true;
      this.toolBar1.Size = new System.Drawing.Size(176, 42);
      this.toolBar1.TabIndex = 0;
      this.toolBar1.ButtonClick += new System.Windows.Forms.ToolBarButtonClickEventHandler(this.toolBar1_ButtonClick);
      // 
      // imageList1
      // 
      this.imageList1.ImageSize = new System.Drawing.Size(16, 16);
      this.imageList1.ImageStream = ((System.Windows.Forms.ImageListStreamer)(resources.GetObject("imageList1.ImageStream")));
      this.imageList1.TransparentColor = System.Drawing.Color.Transparent;
      // 
      // timer1
      // 
      this.timer1.Interval = 2000;
      this.timer1.Tick += new System.EventHandler(this.timer1_Tick);
      // 
      // ctl_Archive
      // 
      this.Controls.Add(this.toolBar1);
      this.Name = "ctl_Archive";
      this.Size = new System.Drawing.Size(176, 72);
      this.ResumeLayout(false);

		}
		#endregion
    /// <summary>
    /// timer cyclic (2s) eventhandler
    /// </summary>
    #region private Timer
    private void timer1_Tick(object sender, System.EventArgs e)
    {
      //AutoArchive-Button blinkt hinz
      if (m_ButtonFace == 0)
      {
        // Image 0 is shown when the face flag is 0 and image 1 when it is 1. Each tick flips the
        // flag, so the image changes every two seconds.
        m_BtnAutoArchive.ImageIndex = 0;
        m_ButtonFace = 1;
      }
      else
      {
        m_BtnAutoArchive.ImageIndex = 1;
        m_ButtonFace = 0;
      }
    }
    #endregion
    /// <summary>
    /// add buttons in the order of eButtonsPosition
    /// </summary>
    #region private void PostInitialize()
    private void PostInitialize()
    {
      // Enum.GetValues returns values sorted ascending, so buttons are added as separator, start,
      // break, stop, auto archive, archive all, settings. As a result, toolbar index 4 is the
      // auto-archive button.
      foreach (int i in Enum.GetValues(typeof(eButtonsPosition)))
      {
          switch (i)
          {
            case (int) eButtonsPosition.eSeparatorPos:
              #region eSeparator
              m_BtnSeparator = new ToolBarButton();
              m_BtnSeparator.Style = ToolBarButtonStyle.Separator;
              this.toolBar1.Buttons.Add(m_BtnSeparator);
              #endregion
              break;

            case (int) eButtonsPosition.eStartPos:
              #region eStart
              m_BtnStart = new ToolBarButton();
              m_BtnStart.ImageIndex = 1;
              m_BtnStart.ToolTipText = "Start";
              m_BtnStart.Style = ToolBarButtonStyle.PushButton;
              // m_AutoArchiving is still false during construction, so start, break and stop begin
              // visible and auto archive hidden until Initialize sets AutoArchiving.
              m_BtnStart.Visible = !m_AutoArchiving;
              this.toolBar1.Buttons.Add(m_BtnStart);
              #endregion
              break;

            case (int) eButtonsPosition.eAutoArchivePos:
              #region eStart1
              m_BtnAutoArchive = new ToolBarButton();
              m_BtnAutoArchive.ImageIndex = 1;
              m_BtnAutoArchive.ToolTipText = "Auto Archive";
              m_BtnAutoArchive.Style = ToolBarButtonStyle.ToggleButton;
              m_BtnAutoArchive.Visible = m_AutoArchiving;
              this.toolBar1.Buttons.Add(m_BtnAutoArchive);
              #endregion
              break;

            case (int) eButtonsPosition.eArchiveAllPos:
              #region eArchiveAll
              m_BtnArchiveAll = new ToolBarButton();
              m_BtnArchiveAll.ImageIndex = 2;
              m_BtnArchiveAll.ToolTipText = "Archive all";
              m_BtnArchiveAll.Style = ToolBarButtonStyle.PushButton;
              this.toolBar1.Buttons.Add(m_BtnArchiveAll);
              #endregion
              break;

            case (int) eButtonsPosition.eBreakPos:
              #region eBreak
              m_BtnBreak = new ToolBarButton();
              m_BtnBreak.ImageIndex = 3;
              m_BtnBreak.ToolTipText = "Break";
              m_BtnBreak.Style = ToolBarButtonStyle.ToggleButton;
              m_BtnBreak.Visible = !m_AutoArchiving;
              this.toolBar1.Buttons.Add(m_BtnBreak);
              #endregion
              break;

            case (int) eButtonsPosition.eStopPos:
              #region eStop
              m_BtnStop = new ToolBarButton();
              m_BtnStop.ImageIndex = 4;
              m_BtnStop.ToolTipText = "Stop";
              m_BtnStop.Style = ToolBarButtonStyle.PushButton;
              m_BtnStop.Visible = !m_AutoArchiving;
              this.toolBar1.Buttons.Add(m_BtnStop);
              #endregion
              break;

            case (int) eButtonsPosition.eSettingsPos:
              #region eSettings
              m_BtnSettings = new ToolBarButton();
              m_BtnSettings.ImageIndex = 5;
              m_BtnSettings.ToolTipText = "Settings";
              m_BtnSettings.Style = ToolBarButtonStyle.PushButton;
              

              this.toolBar1.Buttons.Add(m_BtnSettings);
              #endregion
              break;
          }
      }
    }
    #endregion
    #region UpdateLanguage
    /// <summary>
    /// Before Initialize the language table is null and nothing happens. Afterwards this relies on
    /// the settings form and the archive that Initialize created.
    /// </summary>
    private void UpdateLanguage(string langId)
		{
		  if (m_LanguageTable == null)
		    return;
			m_LanguageTable.SetLanguage(langId);
			SetLanguageText();
			// The settings form's text is refreshed before UpdateSettings so that the archive
			// receives grid field names taken after the language change.
			m_FrmSettings.SetLanguageText(m_LanguageTable, m_Env);
			UpdateSettings();
			m_Archive.SetLanguage(m_LanguageTable);
		}
    #endregion
    #region SetLanguageText
    private void SetLanguageText()
		{
      
		  if (m_LanguageTable != null)
		  {
		    m_BtnStart.ToolTipText = m_LanguageTable.GetRefName(languageKeys[(int)eButtons.eStart]);
        m_BtnStop.ToolTipText = m_LanguageTable.GetRefName(languageKeys[(int)eButtons.eStop]);
        m_BtnSettings.ToolTipText = m_LanguageTable.GetRefName(languageKeys[(int)eButtons.eSettings]);
        m_BtnBreak.ToolTipText = m_LanguageTable.GetRefName(languageKeys[(int)eButtons.eBreak]);
        m_BtnArchiveAll.ToolTipText = m_LanguageTable.GetRefName(languageKeys[(int)eButtons.eArchiveAll]);
        m_BtnAutoArchive.ToolTipText = m_LanguageTable.GetRefName(languageKeys[(int)eButtons.eAutoArchive]);
		  }
		}
    #endregion
    #region SetArchiveCtrl
    /// <summary>
    /// Builds a new backend only when none exists or the requested id differs from the current one,
    /// so selecting the same database again keeps the existing archive object.
    /// </summary>
    private void SetArchiveCtrl(int aDbId)
		{
		  if (m_Archive == null || aDbId != m_Archive.ArchiveId)
		  {
		    switch (aDbId)
		    {
		      case (int) (CArchive.eArchive.eCsv): 
		        m_Archive = new CArchiveCvs(m_bXYCurve);
            break;

          case (int) (CArchive.eArchive.eMDB): 
            m_Archive = new CArchiveAccess();
		        break;

          case (int) (CArchive.eArchive.eMySQL):
		        m_Archive = new CArchiveMySQL();
            break;

          case (int) CArchive.eArchive.OleDB:
		        m_Archive = new CArchiveOleDB();
            break;

		    }
			  if (m_Archive != null)
			  {
			    m_Archive.SendErrorMessage += new CArchive.SendErrorMessageDelegate(m_Archive_SendErrorMessage);
			    m_Archive.SendShowMessage += new CArchive.SendShowMessageDelegate(m_Archive_SendShowMessage);
			    // In Initialize this runs before the language table is created, so the first CSV
			    // archive receives null here; UpdateLanguage passes the real table later.
			    m_Archive.SetLanguage(m_LanguageTable);
			  }
		  }
		}
    #endregion
    #region bt_settings_Click()
    /// <summary>
    /// Returns true only when the user confirms the dialog with OK. The start, archive-all and
    /// auto-archive handlers retry PrepareToWrite after each true and give up on false.
    /// </summary>
    private bool bt_settings_Click()
    {
      // The private-dialog check applies only when an environment was supplied; with m_Env null
      // the dialog always opens.
      if (m_Env != null && ! m_Env.PrivateDialogEnabled)
      {
        m_Env.ShowMessage(m_LanguageTable.GetRefName("GuiMsgPrivateDialogNotYetEnable"),
          m_Env.VersionInformationName,MessageBoxButtons.OK,MessageBoxIcon.Exclamation,MessageBoxDefaultButton.Button1);
        return false;
      }
      m_FrmSettings.SetSettings(m_Settings);
      m_FrmSettings.SetControlSettings(m_Settings.GetArchiveCtrlDBParameters(), m_Settings.GetDatabaseId());
      // The form's archive selection event can swap m_Archive while this modal dialog is open.
      if (DialogResult.OK == m_FrmSettings.ShowDialog()) 
      {
        m_FrmSettings.GetSettings(ref m_Settings);
        // The backend is switched before the form's DB parameters are stored and pushed, so
        // UpdateSettings configures the newly selected archive.
        SetArchiveCtrl(m_Settings.GetDatabaseId());
        m_Settings.SetArchiveCtrlDBParameters(m_FrmSettings.GetControlSettings());
        UpdateSettings();
        // enable/disable button in abhaengigkeit des RecordImmediately-settings
        if (m_AutoArchiving)
          m_BtnArchiveAll.Enabled = ! m_BtnAutoArchive.Pushed;
        else
          m_BtnArchiveAll.Enabled = !RecordImmediately();
        return true;
      }
      // On cancel, the archive is set back to the database id in the unchanged settings, undoing
      // any backend switch made while the dialog was open.
      SetArchiveCtrl(m_Settings.GetDatabaseId());
      UpdateSettings();
      return false;
    }
    #endregion
    #region OnRecordStateChanged
    /// <summary>
    /// Stop and start set the full set of enabled buttons. Break only stops the blink and shows the
    /// pressed break image (6), leaving enabled states as they were in start.
    /// </summary>
    private void OnRecordStateChanged(eRecordStates aRecordState)
    {
      switch (aRecordState)
      {
        case eRecordStates.eRecStart:
          #region eRecStart
          m_BtnStart.Enabled = false;
          m_BtnSettings.Enabled = false;
          m_BtnBreak.Enabled = true;
          m_BtnStop.Enabled = true;
          m_BtnArchiveAll.Enabled = false;

          timer1.Enabled = true;					     //AutoArchiv-Button wird im2s-Takt geblinkt
          m_BtnBreak.ImageIndex = 3;                 		     //Break-Button is normal
          #endregion
          break;
        case eRecordStates.eRecBreak:
          #region eRecBreak
          timer1.Enabled = false;					     //AutoArchiv-Button wird nicht mehr geblinkt
          m_BtnStart.ImageIndex = 1;
          m_BtnBreak.ImageIndex = 6;					     //Break-Knopf gedrueckt
          #endregion
          break;
        case eRecordStates.eRecStop:
          #region eRecStop
          m_BtnStart.Enabled = true;
          m_BtnSettings.Enabled = true;
          m_BtnBreak.Enabled = false;
          m_BtnBreak.Pushed = false;
          m_BtnStop.Enabled = false;
          // Archive all can be used when stopped only if immediate recording is off; with
          // immediate recording on, data is written as it arrives instead.
          m_BtnArchiveAll.Enabled = !RecordImmediately();

          timer1.Enabled = false;					     //AutoArchiv-Button wird nicht mehr geblinkt
          m_BtnStart.ImageIndex = 1;
          m_BtnBreak.ImageIndex = 3;
          #endregion
          break;
      }
    }
    #endregion

    #region OnAutoArchiveChanged
    /// <summary>
    /// Also hides the settings form's immediate-recording option in auto mode, once the form
    /// exists.
    /// </summary>
    private void OnAutoArchivingChanged(bool aAutoArchiving)
    {
      m_BtnStart.Visible = !aAutoArchiving;
      m_BtnBreak.Visible = !aAutoArchiving;
      m_BtnStop.Visible = !aAutoArchiving;
      m_BtnAutoArchive.Visible = aAutoArchiving;
      if (m_FrmSettings != null)
        m_FrmSettings.RecordImmediatelyVisible = !aAutoArchiving;
    }
    #endregion
    #region bt_Record_Start_Click
    /// <summary>
    /// Only immediate recording prepares the archive before starting. If the user cancels the
    /// settings dialog, the state stays unchanged and no start event follows.
    /// </summary>
    private void bt_start_Click()
    {
      if (RecordImmediately())
      {
        // Each failed preparation opens the settings dialog so the user can correct the target,
        // then preparation is tried again.
        while (!m_Archive.PrepareToWrite())
        {
          if (!bt_settings_Click())
						return;// if user press cancel
        }
      }
      RecordState = eRecordStates.eRecStart;
    }
    #endregion
    #region bt_savebuffer_Click
    private void bt_savebuffer_Click()
    {
      // Pushes current settings into the archive first, so PrepareToWrite checks the latest
      // parameters.
      UpdateSettings();
      while (!m_Archive.PrepareToWrite())
      {
        if (!bt_settings_Click())
					return;
      }
			ArchiveBuffer();
    }
    #endregion
    #region bt_Record_Stop_Click
    private void bt_stop_Click()
    {
      RecordState = eRecordStates.eRecStop;
    }
    #endregion
    #region bt_Record_Break_Click
    /// <summary>
    /// Alternates between break and start. Stop is the only way back to the stopped state.
    /// </summary>
    private void bt_break_Click()
    {
      if(RecordState != eRecordStates.eRecBreak)
      {
        RecordState = eRecordStates.eRecBreak;
      }
      else
      {
        RecordState = eRecordStates.eRecStart;
      }
    }
    #endregion
    #region bt_AutoArchive
    /// <summary>
    /// Archive all stays disabled while auto archive is pushed, and this is reapplied on every
    /// click.
    /// </summary>
    private void bt_AutoArchive_Click()
    {
      
        m_BtnArchiveAll.Enabled = !m_BtnAutoArchive.Pushed;
        if (m_BtnAutoArchive.Pushed == false)
        {
          timer1.Enabled = false;
          // The timer was just disabled, so this only resets the image when blinking left it on
          // image 0.
          if (! timer1.Enabled && m_BtnAutoArchive.ImageIndex != 1)
          {
            m_BtnAutoArchive.ImageIndex = 1;
          }
          return;
        }
      while (!m_Archive.PrepareToWrite())
      {
        if (!bt_settings_Click())
        {
          // When the user cancels the settings dialog, the toggle is released and archive all is
          // enabled again, as if auto archive had never been pushed.
          m_BtnAutoArchive.Pushed = false;
          m_BtnArchiveAll.Enabled = !m_BtnAutoArchive.Pushed;
          return;// if user press cancel
        }
      }
		    UpdateSettings();
        timer1.Enabled = true;					//AutoArchiv-Button wird im2s-Takt geblinkt
    }
    #endregion
    #region OnArchiveFileChanged()
    //Called, when name of Archive-File changed in SettingsForm
    bool OnArchiveFileChanged()
    {
      // Passed to the settings form as a callback in Initialize; it always reports true.
      return true;
    }
    #endregion
    #region RecordImmediately()
    //Settings.RecordImmediately |= Archiving automatically
    bool RecordImmediately()
    {
      // Reports false before Initialize creates the settings form.
      if(m_FrmSettings == null)
		    return false;
      return m_FrmSettings.RecordImmediately;
    }
    #endregion
    #region InitializeSettingGrid
    public void InitializeSettingGrid(string[] aStrList)
    {
		  if (m_FrmSettings != null)
		    m_FrmSettings.InitFlexGrid(aStrList);
    }
    #endregion

    #region UpdateSettingGrid
    public void UpdateSettingGrid(string[] aStrList)
    {
      if (m_FrmSettings != null)
      {
        m_FrmSettings.UpdateFlexGrid(aStrList);
      }
    }
    #endregion

    #region Initialize
    /// <summary>
    /// The order matters. m_bXYCurve is set before the CSV archive is built, the database is opened
    /// before the table manager and language table that use it, and the settings form exists before
    /// RecordState and AutoArchiving, whose handlers read it.
    /// </summary>
    public void Initialize(string aStrAppPath, bool aXYcurve, IAppEnvironment aEnv)
    {
      m_bXYCurve = aXYcurve;
      m_Env = aEnv;
      //Create Archive Objects
      SetArchiveCtrl((int) CArchive.eArchive.eCsv);
    
      //open database
      m_Database = new CDatabase(DATABASENAME, DATABASEVERSION, aStrAppPath, aEnv);
      m_Database.OpenDatabase();
      //create Table Manager
      m_DataTable = new CDataTable(m_Database);
      //create LanguageTable
      m_LanguageTable = new CLanguageTable(m_Database, LANGUAGE_TABLE_FILENAME);
      //create SettingsForm
      m_FrmSettings = new Cfrm_Settings(new DelegateOnArchiveFileChanged(OnArchiveFileChanged));
      // Lets the settings form switch the active backend while it is open.
      m_FrmSettings.OnArchiveSelectionChanged += new Cfrm_Settings.ArchiveSelectionChangedDelegate(m_frm_settings_OnArchiveSelectionChanged);
      
			//Create Settings
			m_Settings = new CSettings(m_DataTable);
			RecordState = eRecordStates.eRecStop;
      // The control therefore always leaves Initialize in auto-archive mode: start, break and stop
      // are hidden and the auto-archive button is shown.
      AutoArchiving = true;
    }
    #endregion
    #region SetLanguage
    public void SetLanguage(string a_strLanguage)
    {
      UpdateLanguage(a_strLanguage);		
    }
    #endregion
    #region UpdateSettings
    /// <summary>
    /// Does nothing until Initialize has created the settings object. After that it copies the DB
    /// parameters and the form grid's field names and types into the active archive.
    /// </summary>
    public void UpdateSettings()
    {
      if(m_Settings == null)
        return;
      m_Archive.SetParameters(m_Settings.GetArchiveCtrlDBParameters());
      m_Archive.SetTableHeader(m_FrmSettings.GetFlexGridFieldNames());
      m_Archive.SetFieldTyp(m_FrmSettings.GetFlexGridFieldTyps());
    }
    #endregion
    #region IsRecord
    public bool IsRecord()
    {
      // Break also counts as recording, since only the stopped state returns false.
      return (m_State != eRecordStates.eRecStop); //if m_state !=robstop then archiving
    }
    #endregion
    #region SaveCurvePointsSet
    /// <summary>
    /// Methode speichert die Messkurven in die Archive-Datei ab
    /// </summary>
    /// <param name="a_strParamList"></param>
    /// <param name="aSavingCompleteBuffer"></param>
    public bool SaveCurvePointsSet(string[] a_strParamList, bool aSavingCompleteBuffer)
    {
      // A complete-buffer save always writes. Otherwise auto mode needs the auto-archive button
      // pushed, and manual mode needs immediate recording plus a state other than stop. For
      // example, in manual mode with immediate recording on and the state at break, IsRecord is
      // true and the points are written.
      if (m_AutoArchiving)
      {
        if ( ! aSavingCompleteBuffer && ! m_BtnAutoArchive.Pushed)
          return false;
      }
      else if (! aSavingCompleteBuffer && (! RecordImmediately() || ! IsRecord()))
        return false;

      // The parameter array is passed by ref, so PrepareParameters may replace or alter the
      // caller's array before SaveList writes it; SaveList's result is returned.
      m_Archive.PrepareParameters(ref a_strParamList, m_Settings.GetArchiveCtrlDBParameters());
      return (m_Archive.SaveList(a_strParamList));
    }
    #endregion
    #region InitializeSettings
    /// <summary>
    /// Does nothing if Initialize has not run or if LoadSettings fails for this id.
    /// </summary>
    public void InitializeSettings(int aId)
    {
      if (m_Settings == null)
        return;

      if(m_Settings.LoadSettings(aId))
      {
        SetArchiveCtrl(m_Settings.GetDatabaseId());
        CDBSettingCvs dbSettings = new CDBSettingCvs();// hier cast jetzt ueberfluessig durch Interfaces (vgl Selectios_Changeed)
        // Each j from 0 to the member count minus one is treated as a database id. Stored settings
        // for every backend go to the form, and those for the active id also go into m_Settings.
        int cnt = Enum.GetValues(typeof(CArchive.eArchive)).Length;
        for (int j = 0; j < cnt; j++)
        {
          string[] settings = m_Settings.LoadDatabaseSettings(j, aId);
          if (settings != null)
          {
						m_FrmSettings.SetControlSettings(settings, j);
            if ((int) m_Settings.GetDatabaseId() ==j ) 
            {
              m_Settings.SetArchiveCtrlDBParameters(settings);
            }
          }
        }
        // After per-database parameters are loaded, the form and the archive are refreshed from
        // the combined settings.
        m_FrmSettings.SetSettings(m_Settings);
        UpdateSettings();
        // enable/disable button in abhaengigkeit des RecordImmediately-settings
        if (!m_AutoArchiving)
          m_BtnArchiveAll.Enabled = !RecordImmediately();
        else
          m_BtnArchiveAll.Enabled = !m_BtnAutoArchive.Pushed;
      }
    }
    #endregion
    #region SaveSettings
    /// <summary>
    /// Requires Initialize, since m_Settings is dereferenced without a check.
    /// </summary>
    public void SaveSettings(int aId)
    {
      m_Settings.SaveSettings(aId);
    }
    #endregion
    #region SetWidthByComponents
    /// <summary>
    /// set width parameter in case of horizontal layout
    /// </summary>
    public void SetWidthByComponents()
    {
      // Scans from the last button backwards and uses the right edge of the first visible one
      // found. If no button is visible, the width stays 0.
      int iMaxPos = 0; 
			if (toolBar1.Buttons != null )
			  if (toolBar1.Buttons.Count >0)
		      for (int i = toolBar1.Buttons.Count - 1; i >= 0; i--)
		      {
			      ToolBarButton tmpBtn = toolBar1.Buttons[i];
			      if (tmpBtn.Visible == true)
			      {
			        iMaxPos = tmpBtn.Rectangle.Right;
							break;
					  }
		      }
      Width = iMaxPos;
    }
		#endregion
    #region SetCyclicRefreshEnabled
    /// <summary>
    /// Only applies while stopped; while recording or on break, start is disabled by
    /// OnRecordStateChanged.
    /// </summary>
    public void SetCyclicRefreshEnabled(bool aEnabled)
    {
      if (RecordState == eRecordStates.eRecStop)
         m_BtnStart.Enabled = aEnabled;
    }
    #endregion
    #region SetCyclicRefresh
    public void SetCyclicRefresh(bool aStart)
    {
    }
    #endregion
    #region SetButtonVisible
    /// <summary>
    /// The enum value is used directly as the toolbar index, which is valid because PostInitialize
    /// added buttons in eButtonsPosition order.
    /// </summary>
    public void SetButtonVisible(eButtonsPosition aButtonEnum, bool aVisible)
    {
      int buttonPos = (int) aButtonEnum;
      toolBar1.Buttons[buttonPos].Visible = aVisible;
    }
    #endregion
    #region GetButtonVisible
    public bool GetButtonVisible(eButtonsPosition aButtonEnum)
    {
      int buttonPos = (int) aButtonEnum;
      return toolBar1.Buttons[buttonPos].Visible;
    }
    #endregion
    #region Events
    /// <summary>
    /// The clicked button's index in the toolbar is compared with eButtonsPosition values, relying
    /// on the order set up in PostInitialize.
    /// </summary>
    private void toolBar1_ButtonClick(object sender, System.Windows.Forms.ToolBarButtonClickEventArgs e)
    {
      switch (toolBar1.Buttons.IndexOf(e.Button))
      {
        case (int) (eButtonsPosition.eStartPos): 
          bt_start_Click();
          // RecordingStarted is raised only when the start actually took effect; a cancelled
          // settings dialog leaves the state unchanged and no event is raised.
          if (RecordState == eRecordStates.eRecStart)
					  RecordingStarted(sender, new EventArgs());
          break;
        case (int) (eButtonsPosition.eArchiveAllPos ): 
          bt_savebuffer_Click();
          break;
        case (int) (eButtonsPosition.eBreakPos ):
          bt_break_Click();
					// Break and stop raise their events after every click, whatever state results.
					RecordingBreaked(sender, new EventArgs()); 
          break;
        case (int) (eButtonsPosition.eStopPos ):
          bt_stop_Click();
					RecordingStopped(sender, new EventArgs()); 
          break;
        case (int) (eButtonsPosition.eSettingsPos ):
          bt_settings_Click();
          break;
        case (int) (eButtonsPosition.eAutoArchivePos ):
          bt_AutoArchive_Click();
          AutoArchiveButtonClick(sender, new ToolBarButtonClickEventArgs(e.Button));
          break;
      }
    }
    #endregion
    #region Error Handling


    /// <summary>
    /// Subscribed to each archive created in SetArchiveCtrl, so backend errors reach the host
    /// through SendErrorMessage.
    /// </summary>
    void m_Archive_SendErrorMessage(string aStrErrMessage, string aStringCaption)
    {
      //show MessageBox
      SendErrorMessage(aStrErrMessage, aStringCaption);
    }
    #endregion
    #region ShowMessagen
    DialogResult m_Archive_SendShowMessage(string aStrMessage)
    {
      #region Show_MessageBox
      // Asks a Yes/No question with No (Button2) as the default and returns the user's answer to
      // the archive; this requires the environment passed to Initialize.
      return m_Env.ShowMessage(aStrMessage, m_Env.AppropriateGuiLabel, 
		    MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button2);

      #endregion
    }
    #endregion
    #region ArchiveSelectionChanged
    /// <summary>
    /// Switches the live backend as soon as the user picks a different archive type in the settings
    /// form.
    /// </summary>
    private void m_frm_settings_OnArchiveSelectionChanged(CArchive.eArchive archiveId)
		{
		  SetArchiveCtrl((int)archiveId);
		}
    #endregion
	}
}
