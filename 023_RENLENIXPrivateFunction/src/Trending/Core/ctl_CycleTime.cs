/*
 * Builds a flat toolbar with a separator, a toggle button for cyclic refresh, and a label beside
 * an editable combo box of cycle times. Choosing a list entry, or leaving the combo after typing,
 * raises ComboBoxValueChanged with a whole-number cycle time. Typed text that is not a number
 * above zero is replaced by the last accepted value. Toggling the refresh button raises
 * CyclicRefreshStarted or CyclicRefreshStopped according to its pushed state. Public methods set
 * and read the cycle time, the list of choices as a semicolon-separated string, button visibility
 * and language-dependent texts.
 */
using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;
using System.Data;

using RENLENIX.PrivateFunction.Core;
namespace RENLENIX.PrivateFunction.Trending.Core
{
	/// <summary>
	/// Summary description for TrendViewerCycleTime.
	/// </summary>
	public class ctl_CycleTime : System.Windows.Forms.UserControl
	{
		//-----------------------------------------------------------------------
		public enum eButton :int
		{
			/// <summary>
			/// Values 0 and 1 are toolbar button indexes, matching the order in which the
			/// constructor adds the separator and the refresh button; eCycleTime stands for the
			/// label and combo instead.
			/// </summary>
			eSeparator=0,
			eCyclicRefresh=1,
			eCycleTime=2,
		};
		//-----------------------------------------------------------------------
		public enum eComboBoxes : byte
		{
			eCycle,
		};
		//-----------------------------------------------------------------------
		public enum eLabels : byte
		{
			/// <summary>
			/// Used as an index into languageKeys.
			/// </summary>
			eCBoxCycle,
		};
		//-----------------------------------------------------------------------
		public delegate void ComboBoxHandler(eComboBoxes aComboBox, int aValue );
		public delegate void ComboBoxEnterHandler(object sender, EventArgs e );
		//-----------------------------------------------------------------------
		const int INIT_CYCLETIME = 1;

		//-----------------------------------------------------------------------
		private System.ComponentModel.IContainer components;


		private System.Windows.Forms.ComboBox m_CBoxCycle;
		private System.Windows.Forms.Label m_CBoxLabel;
		private ToolBarButton m_BtnSeparator;
		private ToolBarButton m_BtnCyclicRefresh;
		private System.Windows.Forms.ToolBar toolBar1;
        private System.Windows.Forms.ToolTip m_ToolTip;
		private System.Windows.Forms.ImageList m_ImageList;

		/// <summary>
		/// Last cycle time text sent to listeners. It is written only while ComboBoxValueChanged
		/// has a subscriber, so until then it is null.
		/// </summary>
		private string m_LastCycleTime;
		private string[] languageKeys = new string[] {"GuiTbCycleTimeText"};

		//-----------------------------------------------------------------------
		private void InitializeComponent()
		{
			components = new System.ComponentModel.Container();
			System.Resources.ResourceManager resources = new System.Resources.ResourceManager(typeof(ctl_CycleTime));
			this.toolBar1 = new System.Windows.Forms.ToolBar();
			this.m_ImageList = new System.Windows.Forms.ImageList(this.components);
			this.SuspendLayout();
			// 
			// toolBar1
			// 
			this.toolBar1.Appearance = System.Windows.Forms.ToolBarAppearance.Flat;
			this.toolBar1.DropDownArrows = true;
			this.toolBar1.ImageList = this.m_ImageList;
			this.toolBar1.Location = new System.Drawing.Point(0, 0);
			this.toolBar1.Name = "toolBar1";
			this.toolBar1.ShowToolTips = true;
			this.toolBar1.Size = new System.Drawing.Size(416, 42);
			this.toolBar1.TabIndex = 0;
			this.toolBar1.ButtonClick += new System.Windows.Forms.ToolBarButtonClickEventHandler(this.toolBar1_ButtonClick);


			// 
			// m_ImageList
			// 
			this.m_ImageList.ImageSize = new System.Drawing.Size(16, 16);
			this.m_ImageList.ImageStream = ((System.Windows.Forms.ImageListStreamer)(resources.GetObject("m_ImageList.ImageStream")));
			this.m_ImageList.TransparentColor = System.Drawing.Color.Transparent;

			//----------------------------------
			// 
			// ctl_CycleTime
			//
			this.Controls.Add(toolBar1);
			this.Name = "ctl_CycleTime";
			this.Size = new System.Drawing.Size(416, 152);
			this.ResumeLayout(false);
		}

		//-----------------------------------------------------------------------
		public event ComboBoxHandler ComboBoxValueChanged;
		public event ComboBoxEnterHandler ComboBoxEnter;

		public event EventHandler CyclicRefreshStarted;
		public event EventHandler CyclicRefreshStopped;
		
        // ComboBoxValue changed
		//-----------------------------------------------------------------------
		private void m_CBoxCycle_SelectedValueChanged(object sender, System.EventArgs e)
		{
			// Without a subscriber the text is neither converted nor remembered.
			if(ComboBoxValueChanged != null)	//<-- none is listening
			{
			  // A list selection gives one of the items as text, which is converted directly
			  // without the checks the typed path makes.
			  int cycleTime = Convert.ToInt32(m_CBoxCycle.Text);

			  ComboBoxValueChanged(eComboBoxes.eCycle, cycleTime);
			  m_LastCycleTime = m_CBoxCycle.Text;
			}
			return;
		}

		//-----------------------------------------------------------------------
		private void m_CBoxCycle_Leave(object sender, System.EventArgs e)
		{
			// handle textchanged event when focus loosed, i.e. LostFocus
			m_CBoxCycle_Edited();
		}

		//-----------------------------------------------------------------------
		private void m_CBoxCycle_Edited()
		{
			// handle textchanged event
			if(ComboBoxValueChanged == null)	//<-- none is listening
				return;


			// check if new text is numeric and > 0
			double aDouble;
			// The invariant culture makes "2.5" parse the same way in every locale;
			// NumberStyles.Any also accepts signs, surrounding spaces and thousands separators.
			bool parsedOK = double.TryParse(m_CBoxCycle.Text,
				System.Globalization.NumberStyles.Any,
				System.Globalization.NumberFormatInfo.InvariantInfo,
				out aDouble);

			// Only values above zero and below 32767.5, the range that rounds into Int16, are
			// accepted; anything else restores the last text.
			if(!parsedOK || !(aDouble > 0 && aDouble < Int16.MaxValue + 0.5)) {
				m_CBoxCycle.Text = m_LastCycleTime;
				return ; // invalid
			}

			// convert to int to remove leading zeros , e.g. -0
			int intCycle = System.Convert.ToInt16(aDouble);
			if(intCycle <= 0) {
				m_CBoxCycle.Text = m_LastCycleTime;
				return ; // invalid
			}

			if(parsedOK) {
				// Writes back the normalised number, so "007" is shown as "7".
				m_CBoxCycle.Text = intCycle.ToString();

				// The event is raised only when the value differs from the last one sent; while
				// m_LastCycleTime is still null, the first valid edit always raises it.
				if(m_LastCycleTime != m_CBoxCycle.Text)
				{
				  ComboBoxValueChanged(eComboBoxes.eCycle, intCycle);
				  m_LastCycleTime = m_CBoxCycle.Text;
				  return;
				}
				else
					// ignore because not changed
					return;
			}
		}

		//-----------------------------------------------------------------------
		private void m_CBoxCycle_KeyDown(object sender, System.Windows.Forms.KeyEventArgs e)
		{
			// RETURN pressed, focus change
			if(e.KeyCode == System.Windows.Forms.Keys.Return)
				this.m_CBoxLabel.Select();
		}

		//-----------------------------------------------------------------------
		private void m_CBoxCycle_Enter(object sender, System.EventArgs e)
		{
			if(ComboBoxEnter != null)
			{
				ComboBoxEnter(sender, e );
			}
			return;
		}


		//-----------------------------------------------------------------------
		private void toolBar1_ButtonClick(object sender, System.Windows.Forms.ToolBarButtonClickEventArgs e)
		{
	        // Cyclic Refresh clicked 
			if(e.Button == m_BtnCyclicRefresh)
			{
				// start
			  if(m_BtnCyclicRefresh.Pushed)
				CyclicRefreshStarted(sender, new System.EventArgs());
				else
				CyclicRefreshStopped(sender, new System.EventArgs());
			}

		}
		//-----------------------------------------------------------------------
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

		//-----------------------------------------------------------------------
		public ctl_CycleTime()
		{
			// The label and combo are created before InitializeComponent but are placed on the
			// toolbar only after its buttons have been added.
			m_CBoxCycle = new System.Windows.Forms.ComboBox();
			m_CBoxLabel = new System.Windows.Forms.Label();


			InitializeComponent();

			// tollbar separator
			m_BtnSeparator = new ToolBarButton();
			m_BtnSeparator.Style = ToolBarButtonStyle.Separator;
			this.toolBar1.Buttons.Add(m_BtnSeparator);

			// toolbar cyclic refresh
			m_BtnCyclicRefresh = new ToolBarButton();
			m_BtnCyclicRefresh.Style = ToolBarButtonStyle.ToggleButton;
			m_BtnCyclicRefresh.ImageIndex = 0;			

			this.toolBar1.Buttons.Add(m_BtnCyclicRefresh);


			//---------------------
			// cycle time test
			// label
			this.m_CBoxLabel.Text = "Cycle time";
			this.m_CBoxLabel.Width = 60;
			// The button's rectangle is read after the button is on the toolbar, so the label
			// starts at the refresh button's right edge and the combo follows the label.
			this.m_CBoxLabel.Left = this.m_BtnCyclicRefresh.Rectangle.Right;
			this.m_CBoxLabel.Top = 3;

			this.toolBar1.Controls.Add(m_CBoxLabel);


			// combo box
			this.m_CBoxCycle.Width = 50;
			this.m_CBoxCycle.Left = this.m_CBoxLabel.Right;
			this.m_CBoxCycle.Top = 1;
			// Default choices, which SetCycleTimeRange replaces.
			string[] cycleRange = new string [] {"1","2","3","4", "5","10","15","20", "50"};
			this.m_CBoxCycle.Items.AddRange(cycleRange);
			this.toolBar1.Controls.Add(m_CBoxCycle);

			this.m_CBoxCycle.Enter += new EventHandler(this.m_CBoxCycle_Enter);

			this.m_CBoxCycle.Leave += new System.EventHandler(this.m_CBoxCycle_Leave);
			this.m_CBoxCycle.SelectedValueChanged += new System.EventHandler(this.m_CBoxCycle_SelectedValueChanged);

		    this.m_CBoxCycle.KeyDown += new System.Windows.Forms.KeyEventHandler(this.m_CBoxCycle_KeyDown);


			// Init
			SetCycleTime(INIT_CYCLETIME);

            // Set language sensitive tooltips
            m_ToolTip = new ToolTip();
            m_ToolTip.AutoPopDelay = 5000;
            m_ToolTip.InitialDelay = 500;
            m_ToolTip.ReshowDelay = 10;
		
		}


		// language specific
		//-----------------------------------------------------------------------
		public void UpdateLanguage(CLanguageTable aLanguageTable)
		{
			if(aLanguageTable != null)
			{
                // The label and the combo's tool tip share one language key, while the refresh
                // button uses its own; a null table leaves all texts as they are.
                m_CBoxLabel.Text = aLanguageTable.GetRefName(languageKeys[(int)eLabels.eCBoxCycle]);
                // Set new tooltip
                m_ToolTip.SetToolTip(m_CBoxCycle, aLanguageTable.GetRefName(languageKeys[(int)eLabels.eCBoxCycle]));
                m_BtnCyclicRefresh.ToolTipText = aLanguageTable.GetRefName("GuiTbCyclicRefreshBtnTooltip");
			}
		}


		//-----------------------------------------------------------------------
		public void SetCycleTime(int aValue) 
		{
			// Non-positive values and an empty item list leave the text unchanged. A value not in
			// the list falls back to the first item, so with the default list SetCycleTime(7)
			// shows "1".
			if(aValue <= 0)
				return;

			if(m_CBoxCycle.Items == null || m_CBoxCycle.Items.Count == 0)
				return;


			string aText = aValue.ToString();
			
			// fix value not in range
			if(!m_CBoxCycle.Items.Contains(aText))
				aText = m_CBoxCycle.Items[0].ToString();

			m_CBoxCycle.Text = aText;

		}

		//-----------------------------------------------------------------------
		public int GetCycleTime() 
		{
			// Converts whatever text the combo currently holds; after construction this is "1"
			// from SetCycleTime.
			int aCycleValue = System.Convert.ToInt16(m_CBoxCycle.Text);

			return aCycleValue;
		}


		//-----------------------------------------------------------------------
		public void SetCycleTimeRange(string aRange)
		{
			// Null or empty input keeps the current list.
			if(aRange == null || aRange == string.Empty  || aRange == "")
					return;

			m_CBoxCycle.Items.Clear();

			// Items are the ';'-separated parts exactly as given, so "1;5;10" gives three items;
			// the current text is neither changed nor checked against them.
			string [] cycleRange = aRange.Split(';');
			this.m_CBoxCycle.Items.AddRange(cycleRange);

		}

		//-----------------------------------------------------------------------
		public string GetCycleTimeRange() 
		{
			// Joins the items back with ';', the inverse of SetCycleTimeRange; an empty list gives
			// an empty string.
			string retval = string.Empty;
			foreach (string item in m_CBoxCycle.Items)
			{
				if (retval == string.Empty)
				{
					retval = item;
				}
				else
				{
					retval = retval + ";" + item;
				}

			}

			return retval;
		}

		//-----------------------------------------------------------------------
		public void SetCyclicRefreshEnabled(bool aEnabled)
		{
			this.m_BtnCyclicRefresh.Enabled = aEnabled;
			// Disabling the button also sets the toggle back to not pushed.
			if(aEnabled == false)
				this.m_BtnCyclicRefresh.Pushed = false;
		}

		//-----------------------------------------------------------------------
		public void SetCyclicRefresh(bool aStart)
		{
			this.m_BtnCyclicRefresh.Pushed = aStart;
		}
		//-----------------------------------------------------------------------
		public void SetButtonVisible(eButton aButtonEnum, bool aVisible)
		{
		  if(aButtonEnum == eButton.eCycleTime)
		  {
			m_CBoxLabel.Visible = aVisible;
			m_CBoxCycle.Visible = aVisible;
			return;
		  }
		
		  // Other values index the toolbar buttons directly: 0 is the separator and 1 is the
		  // refresh button.
		  int pos = (int)aButtonEnum;
		  this.toolBar1.Buttons[pos].Visible = aVisible; // required for disabling whole button, not only button image
		}


		//-----------------------------------------------------------------------
		public bool GetButtonVisible(eButton aButtonEnum)
		{
		  // The cycle time counts as visible only when both the label and the combo are visible.
		  if(aButtonEnum == eButton.eCycleTime)
			return (m_CBoxCycle.Visible && m_CBoxLabel.Visible);
		
		  int pos = (int)aButtonEnum;
		  return this.toolBar1.Buttons[pos].Visible;
		}


	}
	//-----------------------------------------------------------------------
}
