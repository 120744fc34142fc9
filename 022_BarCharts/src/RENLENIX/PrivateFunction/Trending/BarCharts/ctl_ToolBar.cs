/*
 * Hosts the bar charts' tool bar, made of seven buttons built in code and a cycle time selection
 * control placed inside the tool bar to the right of the buttons. A click becomes ButtonsClick,
 * with the button's position passed as an eButtonClick value, so the button order, the image
 * indices and languageKeys all follow the order of that enum. The cycle time control's own events
 * are passed on unchanged through ComboBoxEnter and ComboBoxValueChanged. The bar color is kept
 * here and is changed through a color dialog, which raises ColorChange only for a new choice.
 */
namespace RENLENIX.PrivateFunction.Trending.BarCharts
{
	using System;
	using System.Drawing;
	using System.Windows.Forms;
	using MIDETRA.DTM.Model.DataModel;
	using RENLENIX.PrivateFunction.Core;
	using RENLENIX.PrivateFunction.Trending.Core;

	/// <summary>
	/// Tool bar of the bar charts: range catch, font size, tool tip, bar color, save settings
	/// and the cycle time.
	/// </summary>
	public class ctl_ToolBar : System.Windows.Forms.UserControl
	{
		//--- private data

		private System.Windows.Forms.ToolBar toolBar1;
		private System.Windows.Forms.ImageList imageList1;
		private System.Windows.Forms.ColorDialog colorDialog1;

		private System.ComponentModel.IContainer components;
		private System.Windows.Forms.ToolBarButton m_BtnRangeCatch;
		private System.Windows.Forms.ToolBarButton m_BtnCharUp;
		private System.Windows.Forms.ToolBarButton m_BtnCharDown;
		private System.Windows.Forms.ToolBarButton m_BtnSeparator;
		private System.Windows.Forms.ToolBarButton m_BtnToolTip;
		private System.Windows.Forms.ToolBarButton m_BtnColor;
		private System.Windows.Forms.ToolBarButton m_BtnSaveSetting;

		private RENLENIX.PrivateFunction.Trending.Core.ctl_CycleTime m_CtrlCycleTime;

		private Color m_ActualColor = Color.Green;

		/// <summary>
		/// Tool tip keys by button position, parallel to toolBar1.Buttons. The empty entry at index
		/// 3 belongs to the separator and is skipped by UpdateLanguage, so this array needs as many
		/// entries as the tool bar has buttons.
		/// </summary>
		private string[] languageKeys = {"GuiTbBtnRangeCatchText",
										  "GuiTbBtnCharUpText",
										  "GuiTbBtnCharDownText",
										  "",
										  "GuiTbBtnToolTipText",
										  "GuiTbBtnColorText",
										  "GuiTbBtnSaveSettingText"
										  };

		//--- public data

		/// <summary>
		/// The buttons in the order of the tool bar
		/// </summary>
		public enum eButtonClick : byte
		{
			eRangeCatch = 0,
			eCharUp = 1,
			eCharDown = 2,
			eSeparator = 3,
			eToolTip = 4,
			eColor = 5,
			eSaveSetting = 6
		}
		/// <summary>
		/// nValue is the button's Pushed state at the click, which is meaningful for the toggle
		/// buttons.
		/// </summary>
		public delegate void ButtonsClickHandler(eButtonClick nButton, bool nValue);
		public delegate void ComboBoxHandler(ctl_CycleTime.eComboBoxes aComboBox, int aValue);
		public delegate void ComboBoxEnterHandler(object sender, System.EventArgs e);
		public delegate void ColorChangeHandler(Color aColor);

		//--- events

		public event ButtonsClickHandler ButtonsClick;
		public event ComboBoxHandler ComboBoxValueChanged;
		public event ComboBoxEnterHandler ComboBoxEnter;
		public event ColorChangeHandler ColorChange;

		public ctl_ToolBar()
		{
			// Created before InitializeComponent, but it is placed only after toolBar1 exists and
			// PostInitialize has added the buttons, because RePosition measures those buttons.
			m_CtrlCycleTime = new ctl_CycleTime();

			InitializeComponent();

			PostInitialize();

			// Moves the selection two pixels above the tool bar's top edge.
			m_CtrlCycleTime.Top = -2;
			m_CtrlCycleTime.ComboBoxEnter += new ctl_CycleTime.ComboBoxEnterHandler(m_CtrlCycleTime_ComboBoxEnter);
			m_CtrlCycleTime.ComboBoxValueChanged += new ctl_CycleTime.ComboBoxHandler(m_CtrlCycleTime_ComboBoxValueChanged);

			this.toolBar1.Controls.Add(m_CtrlCycleTime);
			RePosition();
		}

		protected override void Dispose(bool disposing)
		{
			if (disposing)
			{
				if (components != null)
					components.Dispose();

				// The cycle time control is a child of toolBar1 and is also disposed explicitly
				// here.
				if (m_CtrlCycleTime != null)
					m_CtrlCycleTime.Dispose();
			}
			base.Dispose(disposing);
		}

		#region Component Designer generated code
		private void InitializeComponent()
		{
			this.components = new System.ComponentModel.Container();
			this.toolBar1 = new System.Windows.Forms.ToolBar();
			this.imageList1 = new System.Windows.Forms.ImageList(this.components);
			this.colorDialog1 = new System.Windows.Forms.ColorDialog();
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
			this.imageList1.TransparentColor = System.Drawing.Color.Transparent;
			// 
			// colorDialog1
			// 
			this.colorDialog1.AnyColor = true;
			this.colorDialog1.FullOpen = true;
			// 
			// ctl_ToolBar
			// 
			this.Controls.Add(this.toolBar1);
			this.Name = "ctl_ToolBar";
			this.Size = new System.Drawing.Size(344, 42);
			this.ResumeLayout(false);
		}
		#endregion

		#region public properties

		public bool BtnRangeCatchPushed
		{
			get { return m_BtnRangeCatch.Pushed; }
			set { m_BtnRangeCatch.Pushed = value; }
		}

		public bool BtnToolTipPushed
		{
			get { return m_BtnToolTip.Pushed; }
			set { m_BtnToolTip.Pushed = value; }
		}

		public bool BtnSaveSettingPushed
		{
			get { return m_BtnSaveSetting.Pushed; }
			set { m_BtnSaveSetting.Pushed = value; }
		}

		/// <summary>
		/// Shows or hides the cycle time selection
		/// </summary>
		public bool CycleTimeVisible
		{
			get { return m_CtrlCycleTime.Visible; }
			set { m_CtrlCycleTime.Visible = value; }
		}

		/// <summary>
		/// The tool bar's buttons, in the order of eButtonClick
		/// </summary>
		public ToolBar.ToolBarButtonCollection Buttons
		{
			get { return toolBar1.Buttons; }
		}
		#endregion

		//--- private events
		//------------------------------------------------------------------
		private void toolBar1_ButtonClick(object sender, System.Windows.Forms.ToolBarButtonClickEventArgs e)
		{
			if (ButtonsClick == null)
				return;

			// The position in the collection is the enum value, so clicking the color button at
			// index 5 gives eColor. Index 3 is the separator and -1 means the button is not in the
			// collection; neither is reported.
			int index = toolBar1.Buttons.IndexOf(e.Button);
			if ((index < 0) || (index == (int)eButtonClick.eSeparator))
				return;

			ButtonsClick((eButtonClick)index, e.Button.Pushed);
		}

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

		#region public methods

		/// <summary>
		/// Toggle style is set only on range catch and tool tip, so only they keep a Pushed state
		/// between clicks. Image indices equal the button positions, and index 3 is left to the
		/// separator, which has no image.
		/// </summary>
		private void PostInitialize()
		{
			this.m_BtnRangeCatch = new ToolBarButton();
			this.m_BtnRangeCatch.ImageIndex = 0;
			this.m_BtnRangeCatch.Style = ToolBarButtonStyle.ToggleButton;

			this.m_BtnCharUp = new ToolBarButton();
			this.m_BtnCharUp.ImageIndex = 1;

			this.m_BtnCharDown = new ToolBarButton();
			this.m_BtnCharDown.ImageIndex = 2;

			this.m_BtnSeparator = new ToolBarButton();
			this.m_BtnSeparator.Style = ToolBarButtonStyle.Separator;

			this.m_BtnToolTip = new ToolBarButton();
			this.m_BtnToolTip.ImageIndex = 4;
			this.m_BtnToolTip.Style = ToolBarButtonStyle.ToggleButton;

			this.m_BtnColor = new ToolBarButton();
			this.m_BtnColor.ImageIndex = 5;

			this.m_BtnSaveSetting = new ToolBarButton();
			this.m_BtnSaveSetting.ImageIndex = 6;

			// same order as eButtonClick
			this.toolBar1.Buttons.AddRange(new ToolBarButton[] {
				m_BtnRangeCatch, m_BtnCharUp, m_BtnCharDown, m_BtnSeparator,
				m_BtnToolTip, m_BtnColor, m_BtnSaveSetting });
		}

		/// <summary>
		/// Places the cycle time selection right of the last visible button
		/// </summary>
		public void RePosition()
		{
			// Scans from the end for the last visible button, whose right edge becomes the left of
			// the cycle time selection. If save setting is hidden, for example, the selection
			// moves to the color button's edge; if no button is visible it goes to 0. The
			// separator counts as a button here.
			int rightPosLastButtonRaw = 0;
			for (int i = toolBar1.Buttons.Count - 1; i >= 0; i--)
			{
				ToolBarButton barButton = toolBar1.Buttons[i];
				if (barButton.Visible)
				{
					rightPosLastButtonRaw = barButton.Rectangle.Right;
					break;
				}
			}

			if (m_CtrlCycleTime != null)
			{
				m_CtrlCycleTime.Left = rightPosLastButtonRaw;
			}
		}

		public void UpdateLanguage(CLanguageTable aLanguageTable)
		{
			if (aLanguageTable == null)
				return;

			// The cycle time selection is translated first, then each tool tip from the key at the
			// same position.
			m_CtrlCycleTime.UpdateLanguage(aLanguageTable);

			for (int i = 0; i < toolBar1.Buttons.Count; i++)
			{
				if (languageKeys[i].Length > 0)
					toolBar1.Buttons[i].ToolTipText = ((CZenvitecLanguageTable)aLanguageTable).GetRefName(languageKeys[i]);
			}
		}

		//--- CycleTime-Methods

		public void SetCycleTime(int aValue)
		{
			m_CtrlCycleTime.SetCycleTime(aValue);
		}

		public int GetCycleTime()
		{
			return m_CtrlCycleTime.GetCycleTime();
		}

		//--- Button-Visibility

		public void SetButtonVisible(eButtonClick aButtonEnum, bool aVisible)
		{
			// The enum value is used as the collection index. The cycle time selection is not
			// moved here, so RePosition has to be called after a change of visibility.
			this.toolBar1.Buttons[(int)aButtonEnum].Visible = aVisible;
		}

		//--- Bar color

		public Color GetActualColor()
		{
			return m_ActualColor;
		}

		/// <summary>
		/// Only stores the color and does not raise ColorChange.
		/// </summary>
		public void SetActualColor(Color aColor)
		{
			m_ActualColor = aColor;
		}

		/// <summary>
		/// Lets the user choose the bar color; a new color is announced by ColorChange
		/// </summary>
		public void ShowColorDialog()
		{
			// The dialog opens on the current color. Cancelling, or confirming the same color,
			// leaves everything as it was; only a different color is stored and announced.
			colorDialog1.Color = m_ActualColor;
			if (colorDialog1.ShowDialog(this) != DialogResult.OK)
				return;

			if (colorDialog1.Color == m_ActualColor)
				return;

			SetActualColor(colorDialog1.Color);
			if (ColorChange != null)
				ColorChange(m_ActualColor);
		}

		#endregion
	}
}
