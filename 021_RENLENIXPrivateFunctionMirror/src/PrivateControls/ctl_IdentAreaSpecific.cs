/*
 * Shows a device's identification in a row of panels: two identity values with a device label, a
 * CParametersArea holding device-specific parameters, and a refresh panel whose track bar sets a
 * periodic read interval in seconds. The static IdentAreaSpecific entry builds the control, and
 * the constructor fills everything from an argument array. In that array, indexes 0 to 5 carry the
 * refresh seconds, refresh-panel visibility, two identity parameters, tag-panel visibility and the
 * update mode, followed by groups of four arguments per parameter. While connected with continuous
 * refresh on, ReadAsync starts an asynchronous tag-list read. Its answer is marshalled to the UI
 * thread, redraws the values and restarts a one-shot timer whose tick reads again.
 * AdjustClientSize lays the panels out left to right each time values, layout or docking change.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Resources;
using System.Windows.Forms;
using System.Globalization;
using System.Diagnostics;
using System.Runtime.InteropServices;

using MIDETRA.DTM.GUI.Interface;
using MIDETRA.DTM.Model.DataModel;
using RENLENIX.PrivateFunction.Mirror.PrivateControls;
using MIDETRA.DTM.PrivateFunctions;
using MIDETRA.DTM.GUI.Controls;
using LANTAVIA.Libraries.ProcessModel;
using LANTAVIA.Libraries.EventLog;
using LANTAVIA.Libraries.Core;

namespace RENLENIX.PrivateFunction.Mirror.PrivateControls
{
  /// <summary>
  /// The base class supplies m_TransServer, m_Args, m_Env and m_LanguageTable, which the refresh
  /// and language code below relies on.
  /// </summary>
  public class ctl_IdentAreaSpecific : ctl_PrivateFunctionMirror	
	{
		// identification parameter visible (1) or invisible (0) definitions
		private const int IDENT_PARAM_INVISIBLE = 0;
		private const int IDENT_PARAM_VISIBLE   = 1;

		/// <summary>
		/// Placeholder the parameters area shows while disconnected; UpdateDynamicComponents also
		/// compares a value against it to decide whether a unit may be refreshed.
		/// </summary>
		private const string cDisconnectedDefaultValue = "???";
		/// <summary>
		/// The first six arguments (indexes 0 to 5) are fixed settings, and device-specific
		/// parameter groups start at this index.
		/// </summary>
		private const int cArgParameterOffset = 6;
		/// <summary>
		/// Each device parameter uses four consecutive arguments: label, unit, an unused slot and
		/// the value format. With 14 arguments, (14 - 6) / 4 gives 2 parameters.
		/// </summary>
		private const int cArgGroupCount = 4;

		/// <summary>
		/// Created in InitializeDynamicComponents with one slot per argument group, and indexed by
		/// group number when values are written.
		/// </summary>
		private CParametersArea m_ParametersArea;
		private System.Windows.Forms.ImageList imageList2;
		private System.Windows.Forms.Label lblRefreshTime;
		private System.Windows.Forms.TrackBar trbRefresh;
		private System.Windows.Forms.Timer timerRefresh;
		private System.Windows.Forms.Panel pnlRefresh;
		private System.Windows.Forms.Panel pnlTag;
		private System.Windows.Forms.Label lblParam1Value;
		private System.Windows.Forms.Panel pnlLeft;
		private System.Windows.Forms.Panel pnlRight;
		private System.Windows.Forms.ToolTip toolTip1;
		private System.Windows.Forms.Label lblDevice;
		private System.Windows.Forms.Label lblParam2Value;
		private System.Windows.Forms.Panel pnlTagRight;
		private System.Windows.Forms.PictureBox pictRefresh;
		private System.ComponentModel.IContainer components;

		private bool m_Connected = false;
		private bool m_ContinuousRefresh = false;
		/// <summary>
		/// True while the left button holds the slider, so the refresh timer is restarted only on
		/// release and not on every intermediate value.
		/// </summary>
		private bool m_MouseIsDown = false;
		/// <summary>
		/// Replaced by a_args[5] only when that integer is a defined member of ParameterUpdateMode.
		/// </summary>
		private ParameterUpdateMode m_UpdateByAnyRead = ParameterUpdateMode.ownRefreshOnly;
		/// <summary>
		/// Preferred section widths. AdjustClientSize restores a section to its stored width after
		/// it has been stretched by a Left|Right anchor.
		/// </summary>
		private int m_currPnlTagWidth = 0;
		private int m_currPnlParamWidth = 0;
		private int m_currPnlRefreshWidth = 0;
		/// <summary>
		/// Set by UpdateLanguage and cleared at the end of every UpdateDynamicComponents, so only
		/// the next update refreshes units without a full read.
		/// </summary>
		private bool m_LanguageUpdated = false;

		/// <summary>
		/// external callable function
		/// </summary>
		public static IExternGUIControl IdentAreaSpecific (IFunctionArgument[] a_args, IAppEnvironment a_env)
		{
			// Entry point called with the function arguments and the application environment.
			IExternGUIControl _ident =  new ctl_IdentAreaSpecific (a_args, a_env);
      return _ident;
		}

		#region for test purpose
		/// <summary>
		/// Sets the first argument to VISIBLE when its ShortName is exactly "#NDEF#" and to
		/// INVISIBLE otherwise. Any exception is shown in an error message box, and the method then
		/// returns false.
		/// </summary>
		public static bool SetDeviceTypeParameter (IFunctionArgument[] a_args, IAppEnvironment a_env)
		{
			try
			{
				if (a_args[0].ShortName.Equals("#NDEF#")) {
					a_args[0].IntValue = IDENT_PARAM_VISIBLE;	// visible => not defined (#ndef#)
				} else {
					a_args[0].IntValue = IDENT_PARAM_INVISIBLE;	// invisible => defined (FY Controller,...)
				}
				return true;
			}
			catch (Exception E)
			{
				// The message shown to the user includes both the exception text and its stack
				// trace.
				String _sExcMsg = "Exception: " + E.Message + Environment.NewLine + Environment.NewLine + E.StackTrace;
				a_env.ShowMessage (_sExcMsg, a_env.AppropriateGuiLabel,				MessageBoxButtons.OK,	MessageBoxIcon.Error,	MessageBoxDefaultButton.Button1);
				return false;
			}
		}
		#endregion 

#region private delegate
		/// <summary>
		/// Matches AsyncReadCallbackInvoked so that Control.Invoke can run it with the order and
		/// client as an object array.
		/// </summary>
		private delegate void AsyncReadCallbackDelegate(CProcessOrder order, IProcessObject client);
#endregion

    /// <summary>
    /// Defines the behavior of the identification area when parameters are updated.
    /// <para>
    /// different behavior arising from multi-drop connections (when DTM acts as submaster)
    /// not used with singledrop or in a pure remote connection 
    /// between primary DTM (PC) and submaster DTM (FY210-MD3) with single connection
    /// because startMultidropNCS() is not called then (no distinction between multi-drop participant DTM)
    /// </para>
    /// </summary>
    public enum ParameterUpdateMode
    {
      /// <summary>
      ///  (default)
      /// <para>
      /// own instance caused updates only (by start or perodic refresh), 
      /// same as in previous releases for not multi-drop connections
      /// </para>
      /// </summary>
      ownRefreshOnly,

      /// <summary>
      /// updates performed by other multidrop participant DTMs are monitored
      /// when they occurr within the background host action(s) (reading of device)
      /// <para>
      ///   with multi-drop connections own refreshes are neglected
      /// </para>
      /// </summary>
      actionReadDeviceOnly,

      /// <summary>
      /// own instance and other multidrop participant DTM(s) cause updates
      /// when they occurr within the background host action (reading of device)
      /// </summary>
      ownRefreshOrActionReadDevice
    }

    /// <summary>
    /// The order matters. The designer controls must exist before the dynamic part reads their
    /// sizes, and the base Initialize runs before the first value update uses GetParameter.
    /// </summary>
    public ctl_IdentAreaSpecific(IFunctionArgument[] a_args, IAppEnvironment a_env)
    {
      InitializeComponent();
      InitializeDynamicComponents(a_args, a_env);
      // Initialize starts the first read: its answer is invoked on this control, which needs
      // its window on this thread before then
      CreateHandle();
      Initialize(a_args, a_env);
      // The first update runs with a_initialUpdata set, so every unit text starts as two spaces
      // before it is possibly replaced.
      UpdateDynamicComponents(a_args, a_env, false, true);
    }

    /// <summary>
    /// Disposes only the designer container here; everything else is left to the base class.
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
      this.components = new System.ComponentModel.Container();
      System.Resources.ResourceManager resources = new System.Resources.ResourceManager(typeof(ctl_IdentAreaSpecific));
      this.pnlLeft = new System.Windows.Forms.Panel();
      this.pnlRight = new System.Windows.Forms.Panel();
      this.imageList2 = new System.Windows.Forms.ImageList(this.components);
      this.pnlTag = new System.Windows.Forms.Panel();
      this.pnlTagRight = new System.Windows.Forms.Panel();
      this.lblParam2Value = new System.Windows.Forms.Label();
      this.lblDevice = new System.Windows.Forms.Label();
      this.lblParam1Value = new System.Windows.Forms.Label();
      this.pnlRefresh = new System.Windows.Forms.Panel();
      this.trbRefresh = new System.Windows.Forms.TrackBar();
      this.lblRefreshTime = new System.Windows.Forms.Label();
      this.pictRefresh = new System.Windows.Forms.PictureBox();
      this.timerRefresh = new System.Windows.Forms.Timer(this.components);
      this.toolTip1 = new System.Windows.Forms.ToolTip(this.components);
      this.pnlTag.SuspendLayout();
      this.pnlRefresh.SuspendLayout();
      ((System.ComponentModel.ISupportInitialize)(this.trbRefresh)).BeginInit();
      this.SuspendLayout();
      // 
      // pnlLeft
      // 
      this.pnlLeft.Location = new System.Drawing.Point(0, 0);
      this.pnlLeft.Name = "pnlLeft";
      this.pnlLeft.Size = new System.Drawing.Size(1, 64);
      this.pnlLeft.TabIndex = 9;
      // 
      // pnlRight
      // 
      this.pnlRight.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right;
      this.pnlRight.Location = new System.Drawing.Point(375, 0);
      this.pnlRight.Name = "pnlRight";
      this.pnlRight.Size = new System.Drawing.Size(1, 64);
      this.pnlRight.TabIndex = 10;
      // 
      // pnlTag
      // 
      this.pnlTag.Controls.Add(this.pnlTagRight);
      this.pnlTag.Controls.Add(this.lblParam2Value);
      this.pnlTag.Controls.Add(this.lblDevice);
      this.pnlTag.Controls.Add(this.lblParam1Value);
      this.pnlTag.Location = new System.Drawing.Point(1, 0);
      this.pnlTag.Name = "pnlTag";
      this.pnlTag.Size = new System.Drawing.Size(90, 64);
      this.pnlTag.TabIndex = 8;
      // 
      // pnlTagRight
      // 
      this.pnlTagRight.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right;
      this.pnlTagRight.Location = new System.Drawing.Point(89, 0);
      this.pnlTagRight.Name = "pnlTagRight";
      this.pnlTagRight.Size = new System.Drawing.Size(1, 64);
      this.pnlTagRight.TabIndex = 12;
      // 
      // lblParam2Value
      // 
      this.lblParam2Value.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
      this.lblParam2Value.ForeColor = System.Drawing.Color.Gray;
      this.lblParam2Value.Location = new System.Drawing.Point(1, 47);
      this.lblParam2Value.Name = "lblParam2Value";
      this.lblParam2Value.Size = new System.Drawing.Size(90, 12);
      this.lblParam2Value.TabIndex = 4;
      this.lblParam2Value.Text = "Typ";
      this.lblParam2Value.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
      this.lblParam2Value.Paint += new System.Windows.Forms.PaintEventHandler(this.lblParam2Value_Paint);
      // 
      // lblDevice
      // 
      this.lblDevice.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
      this.lblDevice.ForeColor = System.Drawing.Color.Gray;
      this.lblDevice.Location = new System.Drawing.Point(1, 4);
      this.lblDevice.Name = "lblDevice";
      this.lblDevice.Size = new System.Drawing.Size(90, 13);
      this.lblDevice.TabIndex = 2;
      this.lblDevice.Text = "Gerätetyp  :";
      this.lblDevice.Paint += new System.Windows.Forms.PaintEventHandler(this.lblDevice_Paint);
      // 
      // lblParam1Value
      // 
      this.lblParam1Value.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
      this.lblParam1Value.ForeColor = System.Drawing.Color.Gray;
      this.lblParam1Value.Location = new System.Drawing.Point(1, 19);
      this.lblParam1Value.Name = "lblParam1Value";
      this.lblParam1Value.Size = new System.Drawing.Size(90, 26);
      this.lblParam1Value.TabIndex = 1;
      this.lblParam1Value.Text = "Hersteller";
      this.lblParam1Value.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
      this.lblParam1Value.Paint += new System.Windows.Forms.PaintEventHandler(this.lblParam1Value_Paint);
      // 
      // pnlRefresh
      // 
      this.pnlRefresh.Controls.Add(this.trbRefresh);
      this.pnlRefresh.Controls.Add(this.lblRefreshTime);
      this.pnlRefresh.Controls.Add(this.pictRefresh);
      this.pnlRefresh.Location = new System.Drawing.Point(285, 0);
      this.pnlRefresh.Name = "pnlRefresh";
      this.pnlRefresh.Size = new System.Drawing.Size(90, 66);
      this.pnlRefresh.TabIndex = 7;
      this.pnlRefresh.Layout += new System.Windows.Forms.LayoutEventHandler(this.pnlRefresh_Layout);
      // 
      // trbRefresh
      // 
      this.trbRefresh.AutoSize = false;
      this.trbRefresh.Cursor = System.Windows.Forms.Cursors.Default;
      this.trbRefresh.Location = new System.Drawing.Point(0, 39);
      this.trbRefresh.Maximum = 60;
      this.trbRefresh.Name = "trbRefresh";
      this.trbRefresh.Size = new System.Drawing.Size(89, 25);
      this.trbRefresh.TabIndex = 5;
      this.trbRefresh.TickFrequency = 6;
      this.trbRefresh.TickStyle = System.Windows.Forms.TickStyle.TopLeft;
      this.trbRefresh.MouseUp += new System.Windows.Forms.MouseEventHandler(this.trbRefresh_MouseUp);
      this.trbRefresh.ValueChanged += new System.EventHandler(this.trbRefresh_ValueChanged);
      this.trbRefresh.MouseDown += new System.Windows.Forms.MouseEventHandler(this.trbRefresh_MouseDown);
      // 
      // lblRefreshTime
      // 
      this.lblRefreshTime.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
      this.lblRefreshTime.Location = new System.Drawing.Point(0, 26);
      this.lblRefreshTime.Name = "lblRefreshTime";
      this.lblRefreshTime.Size = new System.Drawing.Size(90, 13);
      this.lblRefreshTime.TabIndex = 6;
      this.lblRefreshTime.Text = " 5 sec";
      this.lblRefreshTime.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
      // 
      // pictRefresh
      // 
      this.pictRefresh.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
      this.pictRefresh.Image = ((System.Drawing.Image)(resources.GetObject("pictRefresh.Image")));
      this.pictRefresh.Location = new System.Drawing.Point(0, 0);
      this.pictRefresh.Name = "pictRefresh";
      this.pictRefresh.Size = new System.Drawing.Size(90, 26);
      this.pictRefresh.TabIndex = 2;
      this.pictRefresh.TabStop = false;
      // 
      // imageList2
      // 
      this.imageList2.ImageSize = new System.Drawing.Size(88, 22);
      this.imageList2.ImageStream = ((System.Windows.Forms.ImageListStreamer)(resources.GetObject("imageList2.ImageStream")));
      this.imageList2.TransparentColor = System.Drawing.Color.White;
      // 
      // timerRefresh
      // 
      this.timerRefresh.Tick += new System.EventHandler(this.timerRefresh_Tick);
      // 
      // ctl_IdentAreaSpecific
      // 
      this.Controls.Add(this.pnlLeft);
      this.Controls.Add(this.pnlRight);
      this.Controls.Add(this.pnlTag);
      this.Controls.Add(this.pnlRefresh);
      this.Name = "ctl_IdentAreaSpecific";
      this.Size = new System.Drawing.Size(376, 64);
      this.DockChanged += new System.EventHandler(this.ctl_IdentAreaSpecific_DockChanged);
      this.Layout += new System.Windows.Forms.LayoutEventHandler(this.ctl_IdentAreaSpecific_Layout);
      this.Controls.SetChildIndex(this.pnlRefresh, 0);
      this.Controls.SetChildIndex(this.pnlTag, 0);
      this.Controls.SetChildIndex(this.pnlRight, 0);
      this.Controls.SetChildIndex(this.pnlLeft, 0);
      this.pnlTag.ResumeLayout(false);
      this.pnlRefresh.ResumeLayout(false);
      ((System.ComponentModel.ISupportInitialize)(this.trbRefresh)).EndInit();
      this.ResumeLayout(false);

    }
    #endregion

#region protected methods
    /// <summary>
    /// Derives the number of parameter groups from the argument count, builds and styles the
    /// parameters area, and applies the visibility, refresh-interval and update-mode arguments. It
    /// then captures the section widths and lays them out.
    /// </summary>
    protected void InitializeDynamicComponents(IFunctionArgument[] a_args, IAppEnvironment a_env)
    {
      // calculate parameterCount
      int _iParamCount = (a_args.Length - cArgParameterOffset) / cArgGroupCount;

      // create parameters area
      m_ParametersArea = new CParametersArea(_iParamCount);
      // The area joins the control's children so that AdjustClientSize can place it between the
      // tag panel and the refresh panel.
      Controls.Add(m_ParametersArea);

      // params of tag configuration
      m_ParametersArea.Visible	= _iParamCount > 0 ? true : false;
      // Each parameter row is 21 pixels high with no spacing. All background colours are Empty, so
      // UpdateConnectedAndContinuousRefresh always falls back to ControlDark for the edges.
      m_ParametersArea.Top = 2;
      m_ParametersArea.ParameterAreaSpace = 0; 
      m_ParametersArea.ParameterAreaHeight = 21;
      m_ParametersArea.ParameterAreaBackColor = Color.Empty;
      m_ParametersArea.ParameterAreaForeColorConnected = Color.DimGray;
      m_ParametersArea.ParameterAreaForeColorContinuousRefresh = Color.OliveDrab;
      m_ParametersArea.ParameterAreaForeColorDisconnected = SystemColors.WindowText;
      m_ParametersArea.ParameterAreaForeColorUpdate = Color.DimGray;
      m_ParametersArea.BackColorConnected = Color.Empty;
      m_ParametersArea.BackColorContinuousRefresh = Color.Empty;
      m_ParametersArea.BackColorDisconnected = Color.Empty;
      m_ParametersArea.DisconnectedDefaultValue = cDisconnectedDefaultValue;
      m_ParametersArea.DisplayToolTip = false;

      // initialize ctl
      pnlRefresh.Visible = (( a_args[ 1 ].IntValue == 0 ) ? false : true);
      // A zero in argument 1 hides the refresh panel, and a zero in argument 4 hides the tag
      // panel; any other value shows it.
      pnlTag.Visible     = (( a_args[ 4 ].IntValue == 0 ) ? false : true);

      // Replaces the designer range of 0 to 60 with 0 to 15 seconds. A value in a_args[0] outside
      // that range makes the TrackBar.Value setter throw ArgumentOutOfRangeException.
      trbRefresh.Maximum = 15;
      trbRefresh.TickFrequency = 1;
      trbRefresh.Value = a_args[ 0 ].IntValue;
      // Connected is still false here, so this only sets the label text and leaves continuous
      // refresh off.
      OnRefreshTimeSet();

      // The widths are captured before the first layout pass, because AdjustClientSize falls back
      // to them when a section is unanchored.
      m_currPnlTagWidth = pnlTag.Width;
      m_currPnlParamWidth = m_ParametersArea.Width;
      m_currPnlRefreshWidth = pnlRefresh.Width;
      AdjustClientSize();
      OnPnlRefreshLayout();

      // Example: the value 2 selects ownRefreshOrActionReadDevice, while 7 is not defined and
      // leaves the default ownRefreshOnly in place.
      int iUpdateMode = a_args [5].IntValue;
      if(Enum.IsDefined(typeof(ParameterUpdateMode), iUpdateMode))
      {
        m_UpdateByAnyRead = (ParameterUpdateMode)Enum.ToObject(typeof(ParameterUpdateMode), iUpdateMode);
      }

      // finals
      OnConnectedChanged(false);
    }
    
    /// <summary>
    /// Returns the placeholder for a null parameter. A value that converts to double is formatted
    /// with the C-style format string; any other value falls back to its ToString.
    /// </summary>
    string GetFormattedParameterValue (CParameter aParameter, string aStringFormat)
    {
      if (aParameter == null) {
        return cDisconnectedDefaultValue;
      }
      double dValue = 0;
      if (aParameter.Value.GetConvertValue(ref dValue) != CVariantValue.eConvertValue.CANT_CONVERT) {
        return IXRIRIO.CommonTools2.CAnsiCFormatter.formatString(aStringFormat, dValue);
      } else {
        return aParameter.Value.ToString ();
      }
    }

    /// <summary>
    /// Refreshes the identity labels and walks the parameter groups. Labels are always rewritten,
    /// but values, and usually units, are only re-read when _bReadAllParameter is true.
    /// AdjustClientSize runs afterwards because the text widths may have changed.
    /// </summary>
    protected void UpdateDynamicComponents(IFunctionArgument[] a_args, IAppEnvironment a_env, bool a_AsyncReadCallback = false, bool a_initialUpdata = false)
    {
      CParameter _parameter = null;

      // ownRefreshOnly => updates only via own aRefresh operation => same behavior as usual (connected and refresh call)
      bool _bDecideEnablingDisabling = Connected;

      // Connected is required in every mode. Example: connected, called from the timer-driven
      // callback, with mode actionReadDeviceOnly and an action other than READ_DEVICE, the result
      // is false.
      switch (m_UpdateByAnyRead)
      {
        case ParameterUpdateMode.ownRefreshOnly:
          _bDecideEnablingDisabling = _bDecideEnablingDisabling && a_AsyncReadCallback;
          break;
        case ParameterUpdateMode.actionReadDeviceOnly:
          // get disabled / enabled status only, when during an active task while reading the device (initial read)
          _bDecideEnablingDisabling = _bDecideEnablingDisabling && ((a_env.CurrentAction == TCurrentAction.READ_DEVICE) ? true : false);
          break;
        case ParameterUpdateMode.ownRefreshOrActionReadDevice:
          // update when refreshing or during an active task while reading the device (initial read)
          _bDecideEnablingDisabling = _bDecideEnablingDisabling && ((a_AsyncReadCallback || (a_env.CurrentAction == TCurrentAction.READ_DEVICE)) ? true : false);
          break;
      }

      // Additional requirement:
      // read _all_ parameter when other participant instances (devices) performed the update (or when refresh was successful)
      // Use this access mode when DTM (point of view) is connected with local submaster DTM and remotly connected with 
      // primary DTM (PC) for instance or for multi-drop networks.  
      bool _bReadAllParameter = _bDecideEnablingDisabling;


      // update identification (product name, external manufacturer id, product name)
      CParameter _parameter1 = GetParameter (a_args [2].ID); 
      lblParam1Value.Text = _parameter1.DisplayValue;
      // Tag keeps the parameter comment, which the Paint handler passes to the trimming helper as
      // tooltip text.
      lblParam1Value.Tag = _parameter1.Comment;

      CParameter _parameter2 = GetParameter (a_args [3].ID); 
      lblParam2Value.Text = _parameter2.DisplayValue;
      lblParam2Value.Tag = _parameter2.Comment;
      // When the display text is the literal "#NDEF#", the raw value text is shown instead.
      if (lblParam2Value.Text.Equals ("#NDEF#")) {
        lblParam2Value.Text = _parameter2.Value.ToString ();
      }
      // The device caption comes from the label of the second identity parameter, not from a
      // language entry.
      lblDevice.Text = _parameter2.Label + " :";

      // update device specific device identitifaction parameters 
      for (int iIndex = cArgParameterOffset; iIndex < a_args.Length; iIndex++)
      {
        // get groups, i.e. labels, groupParam1IDs, groupUnitStrings, groupValuesStrings
        // cArgGroupCount = 4, cArgParameterOffset = 6
        int _iIdx = (iIndex - cArgParameterOffset) / cArgGroupCount;
        // Maps an argument index to its group. With 14 arguments, indexes 6 to 9 go to group 0 and
        // indexes 10 to 13 go to group 1.
        CParameterArea _parameterArea = m_ParametersArea[_iIdx];

        // Case 0 fetches the group's parameter into _parameter, and case 3 of the same group then
        // uses it. Because of this, label arguments must come before value arguments. Offset 2 of
        // each group is not handled.
        switch ((iIndex - cArgParameterOffset) % cArgGroupCount)
        {
          case 0: // param label (plain label string)
            _parameter = GetParameter (a_args [iIndex].ID); 

            // only updated parameters (relevant to current refresh event) in the identification area
            if (m_UpdateByAnyRead == ParameterUpdateMode.actionReadDeviceOnly)
            {
              // Once a group's label argument comes from the DEVICE data source while connected,
              // the flag stays true for all later groups in this pass.
              _bReadAllParameter = _bReadAllParameter || ((a_args[iIndex].DataSource == TDataSource.DEVICE) && Connected);
            }
            _parameterArea.Label = _parameter.Label;
            break;
          case 1: // param unit (argument string at next index)
            if (a_initialUpdata)
              _parameterArea.Unit = "  ";
            // The unit is re-read after a full read, or after a language change as long as the
            // value is not the placeholder. Otherwise the previous unit text is kept.
            if ((!_bReadAllParameter) && ((m_LanguageUpdated == false) || (_parameterArea.Value == cDisconnectedDefaultValue)))
              break;
            CParameter _parameterUnit = GetParameter (a_args [iIndex].ID);
            // we always access the associated parameter to refresh the unit, depending on
            // the connection state
            _parameterArea.Unit = _parameterUnit.DisplayValue;
            break;
          // The value is taken from the parameter fetched at this group's label position, with
          // this argument's Value used as the format string.
          case 3: // param value (format string in next index)
            if (_bReadAllParameter)
              _parameterArea.Value = GetFormattedParameterValue (_parameter, a_args [iIndex].Value);
            break;
        } // switch
      } // for

      AdjustClientSize();

      // Clearing the flag here means a language change influences only one update.
      m_LanguageUpdated = false;
    }

    /// <summary>
    /// Chooses the refresh image and text colours from the connection and continuous-refresh state.
    /// Image 1 means connected with continuous refresh, and image 0 covers every other state.
    /// </summary>
    protected void UpdateConnectedAndContinuousRefresh ()
    {
      Color _backColor = Color.Empty;
      Color _foreColor = Color.Empty;

      // set picture and colors
      if (Connected)
      {
        if (ContinuousRefresh)
        {
          pictRefresh.Image = imageList2.Images[1];
          _backColor = m_ParametersArea.BackColorContinuousRefresh;
          _foreColor = m_ParametersArea.ParameterAreaForeColorContinuousRefresh;
        }
        else
        {
          pictRefresh.Image = imageList2.Images[0];
          _backColor = m_ParametersArea.BackColorConnected;
          _foreColor = m_ParametersArea.ParameterAreaForeColorConnected;
        }
      }
      else
      {
        pictRefresh.Image = imageList2.Images[0];
        _backColor = m_ParametersArea.BackColorDisconnected;
        _foreColor = m_ParametersArea.ParameterAreaForeColorDisconnected;
      }

      // set colors
      if (_backColor.Equals(Color.Empty))
      {
        // An Empty background gives the edge panels ControlDark instead.
        AreaEdgeColor = SystemColors.ControlDark;
      }
      else
      {
        AreaEdgeColor = _backColor;
      }

      lblDevice.ForeColor = _foreColor;
      lblParam1Value.ForeColor = _foreColor;
      lblParam2Value.ForeColor = _foreColor;
    }

    //====================================================================
    // to get the state of given key via windows key code
    //====================================================================
    [DllImport("user32.dll", CharSet=CharSet.Auto, ExactSpelling=true)]
    internal static extern short GetKeyState(int virtualKeyCode);

    /// <summary>
    /// Virtual-key code of the left mouse button, used with GetKeyState.
    /// </summary>
    internal const int VK_LBUTTON = 0x01;

    private static bool IsKeyPressed(int virtualKeyCode)
    {
      // Treats the key as down when bit 0x80 of the returned state is set.
      return (GetKeyState(virtualKeyCode) & 0x80) == 0x80;
    }
    //====================================================================
    // Converts a three letters language string to a culture info
    //====================================================================
    private CultureInfo GetCultureByThreeLetterNameToTwoLetterName (String name)
    {
      if (name.Length != 3)
      {
        throw new ArgumentException ("name must be three letters.");
      }

      // Get current culture list
      CultureInfo[] _cultureList = CultureInfo.GetCultures (CultureTypes.AllCultures);

      foreach (CultureInfo _c in _cultureList)
      {
        // If we got a match, return, but avoid the InvariantCulture three letter match 
        // (not required, because no match with two letter name is provided for this culture!)
        if (_c.ThreeLetterISOLanguageName.ToUpper () == name.ToUpper() && !_c.IsNeutralCulture)
          return _c;
      }

      // If nothing was found, return null
      return null;
    }

    //====================================================================
    // Callbacks: Asynch. read response
    //     AsyncReadCallback          response fom device 
    //     AsyncReadCallbackInvoked   invoke
    //
    //====================================================================
    private void ReadAsync()
    {
      try
      {
        CMirror _mirror = (CMirror)m_TransServer.Mirror;
        CProcessOrderClient _client = new CProcessOrderClient(_mirror.FunctionBlock, new CProcessOrderClient.CallbackDelegate (AsyncReadCallback));
        object[] _parameter = { false }; // updateUsed flag = false
        _mirror.AsyncReadTagList (_mirror.FunctionBlock.Tags, _client, _parameter);
      }
      catch (Exception ex)
      {
        CTraceLog.TraceErrorExceptionCC (null, ex);
      }
    }

    /// <summary>
    /// Runs when the read completes. Invoke blocks until AsyncReadCallbackInvoked has run on the UI
    /// thread, and exceptions, for example from a control without a handle, are traced.
    /// </summary>
    public virtual void AsyncReadCallback (CProcessOrder order, IProcessObject client)
    {
      try
      {
        AsyncReadCallbackDelegate _dlg = new AsyncReadCallbackDelegate(this.AsyncReadCallbackInvoked);
        object[] _paramter = { order, client};
        Invoke(_dlg, _paramter);
      }
      catch (Exception ex)
      {
        CTraceLog.TraceErrorExceptionCC (null, ex);
      }
    }

    /// <summary>
    /// Waits for the data exchange, redraws with a_AsyncReadCallback set, and notes the error state
    /// before the order is cleared. If the control is still connected, refreshing and the read
    /// succeeded, the one-shot timer restarts with slider seconds × 1000, for example 5 → 5000 ms.
    /// A failed read therefore stops the periodic loop.
    /// </summary>
    public virtual void AsyncReadCallbackInvoked (CProcessOrder order, IProcessObject client)
    {
      CMirror _mirror = (CMirror)m_TransServer.Mirror;

      // allow enough time to update the parameter items
      _mirror.TriggerExchange (1000);

      // - previously updated only _my_ instance, now we check it for update or not (ParameterUpdateMode)
      // - force to read all parameter, group 5,6,7,8, when the read was successful and initiated by own instance
      //   or (!) when updated by another one (multi-drop network)
     UpdateDynamicComponents(m_Args, m_Env, true, false);

      bool _bReadFailed = order.ErrorCode.IsFailed;
      order.Clear();

      m_TransServer.OnUserOperation();
      if (Connected && ContinuousRefresh && (!_bReadFailed))
      {
        timerRefresh.Interval = trbRefresh.Value * 1000;
        timerRefresh.Enabled = true;
        timerRefresh.Start();
      }
    }
    #endregion

    #region Overriden Public and Protected Methods
    /// <summary>
    /// Adds nothing to the base initialization; it only passes its result on.
    /// </summary>
    protected override bool Initialize(IFunctionArgument[] a_args, IAppEnvironment a_env)
    {
      if ( !base.Initialize(a_args, a_env) )
        return false;

      return true;
    }

    /// <summary>
    /// Connecting with continuous refresh active triggers an immediate read. On disconnect nothing
    /// is stopped here, but the timer tick does nothing while disconnected.
    /// </summary>
    protected override void OnConnectStateChanged (CTransServer.eCommState connectState)
    {
      Connected = (connectState == CTransServer.eCommState.csConnected);
      if (Connected && ContinuousRefresh)
      {
        ReadAsync();
      }
    }

    /// <summary>
    /// Without a language table nothing changes. Otherwise the tooltip prompt and the culture
    /// derived from m_Env.Language are handed to the parameters area, and the flag lets the next
    /// update refresh units.
    /// </summary>
    protected override void UpdateLanguage(bool showInfoMsgBox)
    {
      if (m_LanguageTable != null)
      {
        base.UpdateLanguage (showInfoMsgBox);
        m_ParametersArea.PromptValueFromDate = m_LanguageTable.GetRefName("IDENT_SPEC_TOOLTIP_As_Of");
        CultureInfo _info = GetCultureByThreeLetterNameToTwoLetterName (m_Env.Language);
        if (_info != null)
          m_ParametersArea.SetLanguage (_info.LCID);
        m_LanguageUpdated = true;
      }
    }
    #endregion

    #region Overriden Public Methods
    /// <summary>
    /// update to an external control
    /// </summary>
    public override void UpdateDataToExternalControl(IFunctionArgument[] a_parameters, IAppEnvironment a_env)
    {
      // The base update runs first. The refresh then uses the default flags, so it counts neither
      // as a callback read nor as an initial update.
      base.UpdateDataToExternalControl(a_parameters, a_env);
      UpdateDynamicComponents(a_parameters, a_env);
    }
    #endregion

    #region Overriden Protected Methods

    protected override string GetDatabaseName()
    {
      return "DTMDataModel";
    }
    #endregion

    #region Protected Virtual Methods

    /// <summary>
    /// Connecting with a slider value above zero switches continuous refresh on, but disconnecting
    /// does not switch it off. The tag font becomes bold while connected, and a new Font object is
    /// created on each change.
    /// </summary>
    protected virtual void OnConnectedChanged(bool value)
    {
      m_Connected = value;
      if (m_Connected && (trbRefresh.Value > 0))
      {
        ContinuousRefresh = true;
      }
      m_ParametersArea.Connected = m_Connected;
      pnlTag.Font = new Font(pnlTag.Font, m_Connected ? FontStyle.Bold : FontStyle.Regular);
      UpdateConnectedAndContinuousRefresh();
    }

    protected virtual void OnContinuousRefreshChanged()
    {
      m_ParametersArea.ContinuousRefresh = m_ContinuousRefresh;
      UpdateConnectedAndContinuousRefresh();
    }

    /// <summary>
    /// The label shows the slider value followed by " s". Continuous refresh is on only while
    /// connected with a value above zero, so 0 seconds disables it.
    /// </summary>
    protected virtual void OnRefreshTimeSet()
    {
      lblRefreshTime.Text = trbRefresh.Value.ToString() +" s";
      if (Connected)
      {
        ContinuousRefresh = (trbRefresh.Value > 0);
      }
      else
      {
        ContinuousRefresh = false;
      }
    }
    #endregion


    #region Public Properties
    /// <summary>
    /// The setter ignores unchanged values. For that reason InitializeDynamicComponents calls
    /// OnConnectedChanged(false) directly to apply the initial disconnected look.
    /// </summary>
    public bool Connected
    {
      get
      {
        return m_Connected;
      }
      set
      {
        if (m_Connected != value)
        {
          OnConnectedChanged(value);
        }
      }
    }

    /// <summary>
    /// Change-only setter; the parameters area and the colours follow each real change.
    /// </summary>
    public bool ContinuousRefresh
    {
      get
      {
        return m_ContinuousRefresh;
      }
      set
      {
        if (m_ContinuousRefresh != value)
        {
          m_ContinuousRefresh = value;
          OnContinuousRefreshChanged();
        }
      }
    }

    /// <summary>
    /// Reads the colour from pnlLeft and paints the three one-pixel separator panels together.
    /// </summary>
    public Color AreaEdgeColor
    {
      get
      {
        return pnlLeft.BackColor;
      }
      set
      {
        if (value != pnlLeft.BackColor)
        {
          pnlLeft.BackColor = value;
          pnlTagRight.BackColor = value;
          pnlRight.BackColor = value;
        }
      }
    }
    #endregion
    /// <summary>
    /// The label and continuous flag follow every change. While the left button is held, the timer
    /// restart waits for MouseUp. Other changes, such as keyboard steps, restart the timer at once
    /// with the new interval.
    /// </summary>
    private void trbRefresh_ValueChanged(object sender, EventArgs e)
    {
      OnRefreshTimeSet();
      // The physical button state is also checked, so a change made while the button is down is
      // deferred even if MouseDown has not marked it.
      if (IsKeyPressed(VK_LBUTTON))
      {
        m_MouseIsDown = true;
      }
      if (m_MouseIsDown)
      {
        return;
      }
      if (Connected && ContinuousRefresh)
      {
        timerRefresh.Stop();
        timerRefresh.Interval = trbRefresh.Value * 1000;
        timerRefresh.Start();
      }
    }

    #region ctl_IdentAreaSpecific events

    /// <summary>
    /// Only the left button marks a drag in progress.
    /// </summary>
    private void trbRefresh_MouseDown(object sender, System.Windows.Forms.MouseEventArgs e)
    {
      if (e.Button != MouseButtons.Left)
      {
        return;
      }
      m_MouseIsDown = true;
    }

    /// <summary>
    /// Releasing the left button ends the drag and restarts the timer with the final interval if
    /// continuous refresh is active.
    /// </summary>
    private void trbRefresh_MouseUp(object sender, System.Windows.Forms.MouseEventArgs e)
    {
      if (e.Button != MouseButtons.Left)
      {
        return;
      }
      m_MouseIsDown = false;
      if (Connected && ContinuousRefresh)
      {
        timerRefresh.Stop();
        timerRefresh.Interval = trbRefresh.Value * 1000;
        timerRefresh.Start();
      }
    }

    /// <summary>
    /// The timer works one-shot: it stops on every tick, and only a completed read restarts it.
    /// </summary>
    private void timerRefresh_Tick(object sender, System.EventArgs e)
    {
      timerRefresh.Stop();
      if (Connected && ContinuousRefresh)
      {
        ReadAsync();
      }
    }

    /// <summary>
    /// Places the track bar under the time label, 5 pixels wider on each side and filling the rest
    /// of the panel height. Example at designer sizes: a label at left 0 with bottom 39 and width
    /// 90 in a 66-pixel-high panel gives bounds (-5, 39, 100, 27).
    /// </summary>
    private void OnPnlRefreshLayout()
    {
      int _iDelta = 5;
      int _iWidth = lblRefreshTime.Left - _iDelta;
      int _iTop = lblRefreshTime.Bottom;
      int _iHeight = lblRefreshTime.Width + 2 * _iDelta;
      int _iWidthTrbRefresh = pnlRefresh.ClientSize.Height - lblRefreshTime.Bottom;
      trbRefresh.Bounds = new System.Drawing.Rectangle(_iWidth, _iTop, _iHeight, _iWidthTrbRefresh);
    }

    private void pnlRefresh_Layout(object sender, System.Windows.Forms.LayoutEventArgs e)
    {
      OnPnlRefreshLayout();
    }
    #endregion

    /// <summary>
    /// Places each visible section at a running left offset. When docked Fill and the control is
    /// too narrow for a section, that section is anchored Left|Right to stretch, and the offset is
    /// not advanced. When undocked, the client width becomes the total, for example 1 + 90 + W + 90
    /// + 1 for a parameters area of width W.
    /// </summary>
    private void AdjustClientSize()
    {
      // are we docked?
      bool _bDocked = (this.Dock == DockStyle.Fill);

      int _iLeft = 0;

      if (pnlLeft.Visible)
      {
        _iLeft += pnlLeft.Width;
      }

      if (pnlTag.Visible)
      {
        // The separator to the right of the tag panel is shown only when a parameters area or
        // refresh panel follows it.
        pnlTagRight.Visible = (m_ParametersArea.Visible || pnlRefresh.Visible);
        pnlTag.Left = _iLeft;
        // docked and requires more width?
        if (_bDocked && (Width <= _iLeft + m_currPnlTagWidth))
        {
          // fix width
          pnlTag.Anchor = AnchorStyles.Left | AnchorStyles.Right;
        }
        else
        {
          // anchor and width
          if (pnlTag.Anchor == (AnchorStyles.Left | AnchorStyles.Right))
          {
            pnlTag.Anchor = AnchorStyles.Left | AnchorStyles.Top;
            pnlTag.Width = m_currPnlTagWidth;
          }
          _iLeft += m_currPnlTagWidth;
        }
      }

      if (m_ParametersArea.Visible)
      {
        m_ParametersArea.Left = _iLeft;
        // docked and requires more width?
        if (_bDocked && (Width <= _iLeft + m_currPnlParamWidth))
        {
          // fix width
          m_ParametersArea.Anchor = AnchorStyles.Left | AnchorStyles.Right;
        }
        else
        {
          // anchor and width
          if (m_ParametersArea.Anchor == (AnchorStyles.Left | AnchorStyles.Right))
          {
            m_ParametersArea.Anchor = AnchorStyles.Left | AnchorStyles.Top;
            m_ParametersArea.Width = m_currPnlParamWidth;
          }
          // The parameters area re-measures itself, and its new width becomes the stored width
          // used by later passes.
          m_ParametersArea.AdjustParametersArea();
          m_currPnlParamWidth = m_ParametersArea.Width;
          _iLeft += m_currPnlParamWidth;
        }
      }

      if (pnlRefresh.Visible)
      {
        pnlRefresh.Left = _iLeft;
        // docked and requires more width?
        if (_bDocked && (Width <= _iLeft + m_currPnlRefreshWidth))
        {
          // fix width
          pnlRefresh.Anchor = AnchorStyles.Left | AnchorStyles.Right;
        }
        else
        {
          // anchor and width
          if (pnlRefresh.Anchor == (AnchorStyles.Left | AnchorStyles.Right))
          {
            pnlRefresh.Anchor = AnchorStyles.Left | AnchorStyles.Top;
            pnlRefresh.Width = m_currPnlRefreshWidth;
          }
          _iLeft += m_currPnlRefreshWidth;
        }
      }

      if (pnlRight.Visible)
      {
        _iLeft += pnlRight.Width;
      }

      // do not set client size if docked
      if (!_bDocked)
        ClientSize = new Size(_iLeft, ClientSize.Height);
    }

    /// <summary>
    /// Every layout pass recomputes the section positions and the control width.
    /// </summary>
    private void ctl_IdentAreaSpecific_Layout(object sender, System.Windows.Forms.LayoutEventArgs e)
    {
      AdjustClientSize();
    }

    /// <summary>
    /// A docking change can switch between stretched and fixed sections, so both the row and the
    /// track bar are laid out again.
    /// </summary>
    private void ctl_IdentAreaSpecific_DockChanged(object sender, System.EventArgs e)
    {
      AdjustClientSize();
      OnPnlRefreshLayout();
    }

    /// <summary>
    /// Passes the stored parameter comment to the trimming helper, together with the label and the
    /// shared tooltip.
    /// </summary>
    private void lblParam1Value_Paint(object sender, System.Windows.Forms.PaintEventArgs e)
    {
      CGUITrimming.ShowLabelStringTrimming (e, lblParam1Value, toolTip1, lblParam1Value.Tag.ToString ());
    }

    private void lblParam2Value_Paint(object sender, System.Windows.Forms.PaintEventArgs e)
    {
      CGUITrimming.ShowLabelStringTrimming (e, lblParam2Value, toolTip1, lblParam2Value.Tag.ToString ());
    }

    private void lblDevice_Paint(object sender, System.Windows.Forms.PaintEventArgs e)
    {
      // The device caption is trimmed with an empty tooltip text.
      CGUITrimming.ShowLabelStringTrimming (e, lblDevice, toolTip1, "");
    }
	}
}
