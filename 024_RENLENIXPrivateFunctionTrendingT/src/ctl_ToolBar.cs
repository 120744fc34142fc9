/*
 * Hosts a WinForms ToolBar whose buttons are built in enum order, plus an embedded cycle-time
 * control and an optional archive control that sit to the right of the buttons. Because each
 * button is added at the position equal to its eButtonClick value, a clicked button's index in
 * toolBar1.Buttons is cast straight back into that enum and raised through ButtonsClick together
 * with the button's Pushed state. Events from the cycle-time control are re-raised unchanged, and
 * most cycle-time calls pass straight through to it. The constructor has to run
 * InitializeComponent before PostInitialize, because the buttons are added to the toolBar1 that
 * InitializeComponent creates. UpdateLanguage swaps the German default tooltips for looked-up
 * texts.
 */
using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;
using RENLENIX.PrivateFunction.Trending.Core;
using MIDETRA.DTM.Model.DataModel;
using RENLENIX.PrivateFunction.Core;
using RENLENIX.PrivateFunction.Archive;

namespace RENLENIX.PrivateFunction.Trending.Trend
{
	/// <summary>
	/// Summary description for ctl_ToolBar.
	/// </summary>
	public class ctl_ToolBar : System.Windows.Forms.UserControl
	{
		//--- private data

		private System.Windows.Forms.ToolBar toolBar1;
		private System.Windows.Forms.ImageList imageList1;

		private System.ComponentModel.IContainer components;
		private System.Windows.Forms.ToolBarButton m_BtnRangeCatch;
		private System.Windows.Forms.ToolBarButton m_BtnMeaCatch;
		private System.Windows.Forms.ToolBarButton m_BtnScaleWithUp;
		private System.Windows.Forms.ToolBarButton m_BtnScaleWithDown;
		private System.Windows.Forms.ToolBarButton m_BtnCharUp;
		private System.Windows.Forms.ToolBarButton m_BtnCharDown;
		private System.Windows.Forms.ToolBarButton m_BtnSeparator;
		private System.Windows.Forms.ToolBarButton m_BtnToolTip;
		private System.Windows.Forms.ToolBarButton m_BtnRuler;
		private System.Windows.Forms.ToolBarButton m_BtnScalePos;
		private System.Windows.Forms.ToolBarButton m_BtnXYScale;
                private System.Windows.Forms.ToolBarButton m_BtnDeleteCurves;
                private System.Windows.Forms.ToolBarButton m_BtnSaveSetting;

		private RENLENIX.PrivateFunction.Trending.Core.ctl_CycleTime m_CtrlCycleTime;
    private RENLENIX.PrivateFunction.Archive.ctl_Archive m_ctlArchive;

		private System.Windows.Forms.ToolTip m_ToolTip;
		/// <summary>
		/// Indexed by eButtonClick value, so entry n belongs to the button at toolBar1.Buttons[n].
		/// UpdateLanguage reads the entries by literal index and never reads entry 6, which lines
		/// up with the separator.
		/// </summary>
		private string[] languageKeys = {"GuiTbBtnRangeCatchText",
										  "GuiTbBtnMeaCatchText",
										  "GuiTbBtnCharUpText",
										  "GuiTbBtnCharDownText",
										  "GuiTbBtnScaleWidthUpText",
										  "GuiTbBtnScaleWidthDownText",
										  "",
										  "GuiTbBtnToolTipText",
										  "GuiTbBtnRulerText",
										  "GuiTbBtnScalePosText",
										  "GuiTbBtnXYScaleText",
                                          "GuiTbBtnDeleteCurvesText",
                                          "GuiTbBtnSaveSettingText"
										  };

		//--- public data

		public enum eButtonClick : byte
		{
			/// <summary>
			/// Each value is also the button's position in toolBar1.Buttons and its ImageIndex.
			/// Inserting a member in the middle shifts every later position used by
			/// toolBar1_ButtonClick, SetButtonVisible, GetButtonVisible and languageKeys.
			/// </summary>
			eRangeCatch = 0,
			eMeaCatch = 1,
			eCharUp = 2,
			eCharDown= 3,
			eScaleWithUp = 4,
			eScaleWithDown= 5,
			eSeparator = 6,
			eToolTip = 7,
			eRuler = 8,
			eScalePos = 9,
      eXYScale = 10,
                eDeleteCurves = 11, 
                eSaveSetting =12
		}
		/// <summary>
		/// nValue is the clicked button's Pushed state when the event is raised, so it is
		/// meaningful for the toggle-style buttons.
		/// </summary>
		public delegate void ButtonsClickHandler(eButtonClick nButton,bool nValue);
		public delegate void ComboBoxHandler(ctl_CycleTime.eComboBoxes aComboBox, int aValue);
		public delegate void ComboBoxEnterHandler(object sender, System.EventArgs e);

		//--- events

		public event ButtonsClickHandler ButtonsClick;
		public event ComboBoxHandler ComboBoxValueChanged;
		public event ComboBoxEnterHandler ComboBoxEnter;
		public event System.EventHandler CyclicRefreshStarted;
		public event System.EventHandler CyclicRefreshStopped;


    /// <summary>
    /// Only the first call stores and hosts the archive control; later calls return early. The
    /// control is not positioned here, so RePosition must be called to place it after the buttons.
    /// </summary>
    public void setArchive(ref RENLENIX.PrivateFunction.Archive.ctl_Archive aArchive)
    {
      if (m_ctlArchive != null) return; // insert only once!

      m_ctlArchive = aArchive;
      this.toolBar1.Controls.Add(m_ctlArchive);
    }

    /// <summary>
    /// Places the archive control and then the cycle-time control directly after the right edge of
    /// the last visible button. For example, if buttons 11 and 12 are hidden, the archive control
    /// starts at Buttons[10].Rectangle.Right. If no button is visible, the start stays 0.
    /// </summary>
    public void RePosition()
    {
      int rightPosLastButtonRaw = 0;
      if (toolBar1.Buttons != null)
      {
        if (toolBar1.Buttons.Count > 0)
        {
          ToolBarButton barButton = null;
          // Scans from the end so that hidden trailing buttons leave no gap before the hosted
          // controls.
          for (int i = toolBar1.Buttons.Count-1; i>= 0; i--)
          {
            barButton = toolBar1.Buttons[i];
            if (barButton.Visible)
            {
              rightPosLastButtonRaw = barButton.Rectangle.Right;
              break;
            }
          }
        }
      } // if (toolBar1.Buttons != null)

      if (m_ctlArchive != null)
      {
        // Uses the same vertical offset as the cycle-time control in the constructor, so both
        // hosted controls line up.
        m_ctlArchive.Top = -2;
        m_ctlArchive.Left = rightPosLastButtonRaw;
        // The archive control's width is set from its own components before Right is read, so the
        // cycle-time control starts exactly where the archive control ends.
        m_ctlArchive.SetWidthByComponents();
        rightPosLastButtonRaw = m_ctlArchive.Right;
      }

      // Without an archive control, the cycle-time control follows the last visible button
      // directly.
      if (m_CtrlCycleTime != null)
      {
        m_CtrlCycleTime.Left = rightPosLastButtonRaw;
      }
    }

    /// <summary>
    /// The cycle-time control is created first but is added to toolBar1 only after
    /// InitializeComponent and PostInitialize have run.
    /// </summary>
    public ctl_ToolBar()
		{
			//--- init instances of control
			//-----------------------------------------------------------------------------------
			m_CtrlCycleTime = new ctl_CycleTime();

			// Creates toolBar1 and imageList1, which PostInitialize needs before it can add
			// buttons.
			InitializeComponent();

			//--- add post-initializing code
			//-----------------------------------------------------------------------------------
			PostInitialize();

			// Fixed starting position, which stays in effect until RePosition recomputes Left from
			// the visible buttons.
			m_CtrlCycleTime.Top = -2;
			m_CtrlCycleTime.Left = 370;
			// These four handlers only forward the inner control's events to this control's own
			// events of the same names.
			m_CtrlCycleTime.ComboBoxEnter += new RENLENIX.PrivateFunction.Trending.Core.ctl_CycleTime.ComboBoxEnterHandler(m_CtrlCycleTime_ComboBoxEnter);
			m_CtrlCycleTime.ComboBoxValueChanged += new ctl_CycleTime.ComboBoxHandler(m_CtrlCycleTime_ComboBoxValueChanged);
			m_CtrlCycleTime.CyclicRefreshStarted += new EventHandler(m_CtrlCycleTime_CyclicRefreshStarted);
			m_CtrlCycleTime.CyclicRefreshStopped += new EventHandler(m_CtrlCycleTime_CyclicRefreshStopped);

			// Hosted as a child control, not as a ToolBarButton, so it does not appear in
			// toolBar1.Buttons and does not shift the button indices.
			this.toolBar1.Controls.Add(m_CtrlCycleTime);
			m_CtrlCycleTime.Visible = true;

			// Delays are in milliseconds: 500 before a tip appears, 5000 while it stays shown, and
			// 10 between consecutive tips.
			this.m_ToolTip = new ToolTip();
			this.m_ToolTip.AutoPopDelay = 5000;
			this.m_ToolTip.InitialDelay = 500;
			this.m_ToolTip.ReshowDelay = 10;
		}

		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			// Managed child objects are released only when called from Dispose(); the finalizer
			// path skips straight to the base call.
			if( disposing )
			{
				if( components != null )
					components.Dispose();

				//--- dispose controls
				//----------------------------------------
				if (m_CtrlCycleTime != null)
					m_CtrlCycleTime.Dispose();
        // Only the reference to the archive control is cleared here; it is not explicitly disposed
        // in this method.
        m_ctlArchive = null;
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
			this.components = new System.ComponentModel.Container();
			System.Resources.ResourceManager resources = new System.Resources.ResourceManager(typeof(ctl_ToolBar));
			this.toolBar1 = new System.Windows.Forms.ToolBar();
			this.imageList1 = new System.Windows.Forms.ImageList(this.components);
			this.SuspendLayout();
			// 
			// toolBar1
			// 
			this.toolBar1.Appearance = System.Windows.Forms.ToolBarAppearance.Flat;
			this.toolBar1.ButtonSize = new System.Drawing.Size(39, 36);
			this.toolBar1.DropDownArrows = true;
			this.toolBar1.ImageList = this.imageList1;
			this.toolBar1.Location = new System.Drawing.Point(0, 0);
			this.toolBar1.Name = "toolBar1";
			this.toolBar1.ShowToolTips = true;
			this.toolBar1.Size = new System.Drawing.Size(344, 42);
			this.toolBar1.TabIndex = 0;
			this.toolBar1.ButtonClick += new System.Windows.Forms.ToolBarButtonClickEventHandler(this.toolBar1_ButtonClick);
			// 
			// imageList1
			// 
			this.imageList1.ImageSize = new System.Drawing.Size(16, 16);
			this.imageList1.ImageStream = ((System.Windows.Forms.ImageListStreamer)(resources.GetObject("imageList1.ImageStream")));
			this.imageList1.TransparentColor = System.Drawing.Color.Transparent;
			// 
			// ctl_ToolBar
			// 
			this.Controls.Add(this.toolBar1);
			this.Name = "ctl_ToolBar";
			this.Size = new System.Drawing.Size(344, 80);
			this.ResumeLayout(false);

		}
#endregion


		#region public properties

		//--- BtnRangeCatch
		//------------------------------------------------------------------------
		public bool BtnRangeCatchVisible
		{
			get
			{
				return m_BtnRangeCatch.Visible;
			}
			// Changing visibility does not move the archive or cycle-time controls; call
			// RePosition afterwards so they close up to the new last visible button.
			set
			{
				m_BtnRangeCatch.Visible = value;
			}
		}
		public bool BtnRangeCatchPushed
		{
			get
			{
				return m_BtnRangeCatch.Pushed;
			}
			set
			{
				m_BtnRangeCatch.Pushed = value;
			}
		}
		public bool BtnRangeCatchEnable
		{
			get
			{
				return m_BtnRangeCatch.Enabled;
			}
			set
			{
				m_BtnRangeCatch.Enabled = value;
			}
		}

		//--- BtnToolTip
		//------------------------------------------------------------------------
		public bool BtnToolTipPushed
		{
			get
			{
				return m_BtnToolTip.Pushed;
			}
			set
			{
				m_BtnToolTip.Pushed = value;
			}
		}
		//--- BtnRulerPushed
		//------------------------------------------------------------------------
		public bool BtnRulerPushed
		{
			get
			{
				return m_BtnRuler.Pushed;
			}
			set
			{
				m_BtnRuler.Pushed = value;
			}
		}
		//--- BtnScalePosPushed
		//------------------------------------------------------------------------
		public bool BtnScalePosPushed
		{
			get
			{
				return m_BtnScalePos.Pushed;
			}
			set
			{
				m_BtnScalePos.Pushed = value;
			}
		}

		//--- BtnXYScale
		//------------------------------------------------------------------------
		public bool BtnXYScalePushed
		{
			get
			{
				return m_BtnXYScale.Pushed;
			}
			set
			{
				m_BtnXYScale.Pushed = value;
			}
		}
		public bool BtnXYScaleEnabled
		{
			get
			{
				return m_BtnXYScale.Enabled;
			}
			set
			{
				m_BtnXYScale.Enabled = value;
			}
		}
                /// <summary>
                /// This button is created with PushButton style, so clicks do not latch it and
                /// Pushed only changes if code sets it.
                /// </summary>
                public bool BtnDeleteCurvesPushed
                {
                  get
                  {
                    return m_BtnDeleteCurves.Pushed;
                  }
                  set
                  {
                    m_BtnDeleteCurves.Pushed = value;
                  }
                }
                public bool BtnDeleteCurvesEnabled
                {
                  get
                  {
                    return m_BtnDeleteCurves.Enabled;
                  }
                  set
                  {
                    m_BtnDeleteCurves.Enabled = value;
                  }
                }
                public bool BtnSaveSettingPushed
                {
                    get
                    {
                        return m_BtnSaveSetting.Pushed;
                    }
                    set
                    {
                        m_BtnSaveSetting.Pushed = value;
                    }
		}
		#endregion


		//--- private vents
		//------------------------------------------------------------------
		private void toolBar1_ButtonClick(object sender, System.Windows.Forms.ToolBarButtonClickEventArgs e)
		{
			// With no subscriber there is nobody to notify, so the button index is not even looked
			// up.
			if (ButtonsClick == null)
				return;

			// The index equals the eButtonClick value because of the order used in PostInitialize.
			// For example, clicking the ruler button (index 8) raises ButtonsClick(eRuler,
			// m_BtnRuler.Pushed). Index 6 is the separator and has no case, so it raises nothing.
			switch(toolBar1.Buttons.IndexOf(e.Button))
			{
				case 0:  //--- range catch
                    ButtonsClick((eButtonClick)(eButtonClick.eRangeCatch), m_BtnRangeCatch.Pushed);
					break;
				case 1:  //--- measdata catch
                    ButtonsClick((eButtonClick)(eButtonClick.eMeaCatch), m_BtnMeaCatch.Pushed);
					break;
				case 2:  //--- CharUp
					ButtonsClick((eButtonClick)(eButtonClick.eCharUp), m_BtnCharUp.Pushed);
					break;
				case 3:  //--- CharDown
					ButtonsClick((eButtonClick)(eButtonClick.eCharDown), m_BtnCharDown.Pushed);
					break;
                case 4:  //--- TimeAxis Up
					ButtonsClick((eButtonClick)(eButtonClick.eScaleWithUp), m_BtnScaleWithUp.Pushed);
					break;
				case 5:  //--- TimeAxis Down
					ButtonsClick((eButtonClick)(eButtonClick.eScaleWithDown), m_BtnScaleWithDown.Pushed);
					break;
				// Separator
				case 7:  //--- ToolTip
					ButtonsClick((eButtonClick)(eButtonClick.eToolTip), m_BtnToolTip.Pushed);
					break;
				case 8:  //--- ruler
					ButtonsClick((eButtonClick)(eButtonClick.eRuler), m_BtnRuler.Pushed);
					break;
				case 9:  //--- scala position
					ButtonsClick((eButtonClick)(eButtonClick.eScalePos), m_BtnScalePos.Pushed);
					break;
				case 10:  //--- XY scala
					ButtonsClick((eButtonClick)(eButtonClick.eXYScale), m_BtnXYScale.Pushed);
					break;
                                case 11:  // --- DeleteCurves
                                        ButtonsClick((eButtonClick)(eButtonClick.eDeleteCurves), m_BtnDeleteCurves.Pushed);
                                        break;
                                case 12:  // --- Save Setting
                                        ButtonsClick((eButtonClick)(eButtonClick.eSaveSetting), m_BtnSaveSetting.Pushed);
                                        break;
			}
		}

		/// <summary>
		/// The forwarders pass the original sender from the cycle-time control, not this toolbar,
		/// and do nothing when no one has subscribed.
		/// </summary>
		private void m_CtrlCycleTime_ComboBoxEnter(object sender, EventArgs e)
		{
			if (ComboBoxEnter != null)
				ComboBoxEnter(sender, e);
		}

		private void m_CtrlCycleTime_ComboBoxValueChanged(ctl_CycleTime.eComboBoxes aComboBox, int aValue)
		{
			if (ComboBoxValueChanged != null)
				ComboBoxValueChanged(aComboBox, aValue);
		}

		private void m_CtrlCycleTime_CyclicRefreshStarted(object sender, EventArgs e)
		{
			if (CyclicRefreshStarted != null)
				CyclicRefreshStarted(sender, e);
		}

		private void m_CtrlCycleTime_CyclicRefreshStopped(object sender, EventArgs e)
		{
			if (CyclicRefreshStopped != null)
				CyclicRefreshStopped(sender, e);
		}

		#region public methods

		/// <summary>
		/// Enum.GetValues returns the members sorted by value, so the buttons are added 0 through
		/// 12 and each lands at the index equal to its enum value. ImageIndex uses the same number,
		/// so imageList1 must hold the images in enum order. Ranges, tooltip, ruler, scale position
		/// and XY scale are toggle buttons, which latch their Pushed state on click.
		/// </summary>
		private void PostInitialize()
		{
			//--- create buttons
			//-----------------------------------------------------------------------
			foreach (eButtonClick value in Enum.GetValues(typeof(ctl_ToolBar.eButtonClick)))
			{
				// Goes through byte, the enum's underlying type, so that the switch can match
				// plain integer cases.
				int key = (byte)value;

				switch(key)
				{
					case 0: //--- range catch
						this.m_BtnRangeCatch = new ToolBarButton();
						this.m_BtnRangeCatch.ImageIndex = 0;
						this.m_BtnRangeCatch.ToolTipText = "Messwertgrenzen einfangen";
						this.m_BtnRangeCatch.Style = System.Windows.Forms.ToolBarButtonStyle.ToggleButton;
						this.toolBar1.Buttons.Add(this.m_BtnRangeCatch);
						break;
					case 1: //--- measdata catch
						this.m_BtnMeaCatch = new ToolBarButton();
						this.m_BtnMeaCatch.ImageIndex = 1;
						this.m_BtnMeaCatch.ToolTipText = "Kurven einfangen";
						this.toolBar1.Buttons.Add(this.m_BtnMeaCatch);
						break;
					case 2: //--- CharUp
						this.m_BtnCharUp = new ToolBarButton();
						this.m_BtnCharUp.ImageIndex = 2;
						this.m_BtnCharUp.ToolTipText = "Schrift vergrößern";
						this.toolBar1.Buttons.Add(this.m_BtnCharUp);
						break;
					case 3: //--- CharDown
						this.m_BtnCharDown = new ToolBarButton();
						this.m_BtnCharDown.ImageIndex = 3;
						this.m_BtnCharDown.ToolTipText = "Schrift verkleinern";
						this.toolBar1.Buttons.Add(this.m_BtnCharDown);
						break;
					case 4: //--- TimeAxis Up
						this.m_BtnScaleWithUp = new ToolBarButton();
						this.m_BtnScaleWithUp.ImageIndex = 4;
						this.m_BtnScaleWithUp.ToolTipText = "Skalenbreite erhöhen";
						this.toolBar1.Buttons.Add(this.m_BtnScaleWithUp);
						break;
					case 5: //--- TimeAxis Down
						this.m_BtnScaleWithDown = new ToolBarButton();
						this.m_BtnScaleWithDown.ImageIndex = 5;
						this.m_BtnScaleWithDown.ToolTipText = "Skalenbreite verringern";
						this.toolBar1.Buttons.Add(this.m_BtnScaleWithDown);
						break;
					// The separator gets no image or tooltip, but it still takes index 6 so that
					// the later buttons keep indices matching their enum values.
					case 6:
						this.m_BtnSeparator = new ToolBarButton();
						this.m_BtnSeparator.Style = ToolBarButtonStyle.Separator;
						this.toolBar1.Buttons.Add(this.m_BtnSeparator);
						break;
					case 7: //--- ToolTip
						this.m_BtnToolTip = new ToolBarButton();
						this.m_BtnToolTip.ImageIndex = 7;
						this.m_BtnToolTip.ToolTipText = "ToolTip anzeigen";
						this.m_BtnToolTip.Style = ToolBarButtonStyle.ToggleButton;
						this.toolBar1.Buttons.Add(this.m_BtnToolTip);
						break;
					case 8: //--- Ruler
						this.m_BtnRuler = new ToolBarButton();
						this.m_BtnRuler.ImageIndex = 8;
						this.m_BtnRuler.ToolTipText = "Lineal";
						this.m_BtnRuler.Style = ToolBarButtonStyle.ToggleButton;
						this.toolBar1.Buttons.Add(this.m_BtnRuler);
						break;
					case 9: //--- Scalepos
						this.m_BtnScalePos = new ToolBarButton();
						this.m_BtnScalePos.ImageIndex = 9;
						this.m_BtnScalePos.ToolTipText = "Skalenpositionierung";
						this.m_BtnScalePos.Style = ToolBarButtonStyle.ToggleButton;
						this.toolBar1.Buttons.Add(this.m_BtnScalePos);
						break;
					case 10: //--- XY Scala
						this.m_BtnXYScale = new ToolBarButton();
						this.m_BtnXYScale.ImageIndex = 10;
						this.m_BtnXYScale.ToolTipText = "XY Skala";
						this.m_BtnXYScale.Style = ToolBarButtonStyle.ToggleButton;
						this.toolBar1.Buttons.Add(this.m_BtnXYScale);
						break;
                                        case 11: //--- Delete Curves
                                                this.m_BtnDeleteCurves = new ToolBarButton();
                                                this.m_BtnDeleteCurves.ImageIndex = 11;
                                                this.m_BtnDeleteCurves.ToolTipText = "Delete Curves";
                                                this.m_BtnDeleteCurves.Style = ToolBarButtonStyle.PushButton;
                                                this.toolBar1.Buttons.Add(this.m_BtnDeleteCurves);
                                                break;
                                        case 12: //--- Save Setting
                                                this.m_BtnSaveSetting = new ToolBarButton();
                                                this.m_BtnSaveSetting.ImageIndex = 12;
                                                // The German texts set in this loop are only
                                                // defaults; UpdateLanguage overwrites every tooltip
                                                // with a looked-up text.
                                                this.m_BtnSaveSetting.ToolTipText = "Einstellungen speichern";
                                                this.toolBar1.Buttons.Add(this.m_BtnSaveSetting);
                                                break;
				}
			}
		}


		/// <summary>
		/// A null table leaves all tooltips and the cycle-time control unchanged. Any non-null
		/// table is cast to a derived language table type, so a table of another type throws
		/// InvalidCastException after the cycle-time control has already been updated.
		/// </summary>
		public void UpdateLanguage(CLanguageTable aLanguageTable)
		{
			if (aLanguageTable != null) 
			{
				if (m_CtrlCycleTime != null) 
				{

					m_CtrlCycleTime.UpdateLanguage(aLanguageTable);
				}

                this.m_BtnRangeCatch.ToolTipText = ((CZenvitecLanguageTable)aLanguageTable).GetRefName(this.languageKeys[0]);
                this.m_BtnMeaCatch.ToolTipText = ((CZenvitecLanguageTable)aLanguageTable).GetRefName(this.languageKeys[1]);
                // Keys are picked by enum value, not by the order of the statements, so each
                // button still gets its own key even though these lines are not in index order.
                this.m_BtnScaleWithUp.ToolTipText = ((CZenvitecLanguageTable)aLanguageTable).GetRefName(this.languageKeys[4]);
                this.m_BtnCharUp.ToolTipText = ((CZenvitecLanguageTable)aLanguageTable).GetRefName(this.languageKeys[2]);
                this.m_BtnCharDown.ToolTipText = ((CZenvitecLanguageTable)aLanguageTable).GetRefName(this.languageKeys[3]);
                this.m_BtnScaleWithDown.ToolTipText = ((CZenvitecLanguageTable)aLanguageTable).GetRefName(this.languageKeys[5]);
                this.m_BtnScaleWithDown.ToolTipText = ((CZenvitecLanguageTable)aLanguageTable).GetRefName(this.languageKeys[5]);
                this.m_BtnToolTip.ToolTipText = ((CZenvitecLanguageTable)aLanguageTable).GetRefName(this.languageKeys[7]);
                this.m_BtnRuler.ToolTipText = ((CZenvitecLanguageTable)aLanguageTable).GetRefName(this.languageKeys[8]);
                this.m_BtnScalePos.ToolTipText = ((CZenvitecLanguageTable)aLanguageTable).GetRefName(this.languageKeys[9]);
                this.m_BtnXYScale.ToolTipText = ((CZenvitecLanguageTable)aLanguageTable).GetRefName(this.languageKeys[10]);
                this.m_BtnDeleteCurves.ToolTipText = ((CZenvitecLanguageTable)aLanguageTable).GetRefName(this.languageKeys[11]);
                this.m_BtnSaveSetting.ToolTipText = ((CZenvitecLanguageTable)aLanguageTable).GetRefName(this.languageKeys[12]);
            }
		}

		//--- CycleTime-Methods

		public void SetCycleTime(int aValue)
		{
        // This and the following cycle-time methods delegate straight to m_CtrlCycleTime, which
        // the constructor creates before anything else.
        m_CtrlCycleTime.SetCycleTime(aValue);
		}

		public int GetCycleTime()
		{
			return m_CtrlCycleTime.GetCycleTime();
		}

		public void SetCycleTimeRange(string aRange)
		{
			m_CtrlCycleTime.SetCycleTimeRange(aRange);
		}

		public string GetCycleTimeRange()
		{
			return m_CtrlCycleTime.GetCycleTimeRange();
		}

		public void SetCyclicRefreshEnabled(bool aEnabled)
		{
			m_CtrlCycleTime.SetCyclicRefreshEnabled(aEnabled);
		}

		public void SetCyclicRefresh(bool aStart)
		{
			m_CtrlCycleTime.SetCyclicRefresh(aStart);
		}

		//--- Button-Visibility

		public void SetButtonVisible(eButtonClick aButtonEnum, bool aVisible)
		{
			// Relies on position equalling enum value; passing eSeparator hides or shows the
			// separator itself. Visibility changes do not re-run RePosition.
			int key = (byte)aButtonEnum;
			this.toolBar1.Buttons[key].Visible = aVisible;
		}

		public bool GetButtonVisible(eButtonClick aButtonEnum)
		{
			int key = (byte)aButtonEnum;
			return this.toolBar1.Buttons[key].Visible;
		}

		/// <summary>
		/// The overload is chosen by the enum type, so ctl_CycleTime.eButton values reach the
		/// buttons inside the cycle-time control rather than toolBar1.
		/// </summary>
		public void SetButtonVisible(ctl_CycleTime.eButton aButtonEnum, bool aVisible)
		{
			m_CtrlCycleTime.SetButtonVisible(aButtonEnum, aVisible);
		}

		
		public bool GetButtonVisible(ctl_CycleTime.eButton aButtonEnum)
		{
			return m_CtrlCycleTime.GetButtonVisible(aButtonEnum);
		}

		#endregion
	}
}
