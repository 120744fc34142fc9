/*
 * Hosts a step-by-step method wizard inside a Windows Forms user control. The constructor builds a
 * parameter data map from the function arguments and environment, starts a method context on a
 * user method type looked up by name, and subscribes to the environment's asynchronous
 * communication events. The user method drives the screen through the IMethodGUI members: label,
 * output field, input field, selection box, buttons and timer. Button clicks and timer ticks are
 * forwarded back to the context. Write requests record their communication item in
 * m_StateCollection, and the async handlers accept only recorded items, apply the result to the
 * parameter data and report one item back to the context.
 */
using System;
using System.Drawing;
using System.Collections;
using System.ComponentModel;
using System.Windows.Forms;

using MIDETRA.DTM.PrivateFunctions;
using MIDETRA.DTM.Model.DataModel;

namespace RENLENIX.PrivateFunction.AsyncWizard
{
	/// <summary>
	/// One instance serves as the extern control, data model, GUI and wizard interface, and is
	/// handed to CMethodContext.StartFunction under three of these interfaces.
	/// </summary>
	public class ctl_MethodWizard : System.Windows.Forms.UserControl , IExternGUIControl, IMethodDataModel,  IMethodGUI, IMethodWizardInt
	{
		#region Private Data Members
		/// <summary>
		/// cmdStart, cmdNext and cmdRetry share the location x=216, and cmdFinish and cmdCancel
		/// share x=304, so EnableButton decides which button of each overlapping group is seen.
		/// </summary>
		private System.Windows.Forms.Button	cmdNext;
		private System.Windows.Forms.Button	cmdRetry;
		private System.Windows.Forms.Button	cmdFinish;
		private System.Windows.Forms.Label	lblAcknowledgeMessage;
		private System.Windows.Forms.Button	cmdCancel;
		private System.Windows.Forms.Button	cmdStart;
		private System.Windows.Forms.ComboBox	cboSelection;
		private System.Windows.Forms.GroupBox	grpMethodWizard;
		/// <summary>
		/// The Tick handler disables the timer before reporting, so each StartTimer yields at most
		/// one TimerExpired and the timer can be started again afterwards.
		/// </summary>
		private System.Windows.Forms.Timer		tmrTimer;
		private System.Windows.Forms.TextBox	txtInputField;
		private System.Windows.Forms.Label		lblUnit;
		private System.Windows.Forms.Label		lblOutputField;

		// Private members
		private System.ComponentModel.IContainer	components;
		/// <summary>
		/// Receives button, timer and communication reports; set to null when StartFunction returns
		/// false.
		/// </summary>
		private IMethodContextInt					m_MethodContext = null;			// Context element
		/// <summary>
		/// Created in InitializeMethodWizard and cleared in Close; most IMethodGUI calls delegate
		/// to it.
		/// </summary>
		private CMethodWizardParameterData			m_MethodWizardParameterData = null;
		/// <summary>
		/// The environment's communication object; event handlers are attached to it only in
		/// InitializeMethodWizard.
		/// </summary>
		private ICommunication						m_Communication = null;
		private	RENLENIX.PrivateFunction.Core.CDatabase			m_Database = null;
		private	RENLENIX.PrivateFunction.Core.CLanguageTable		m_LanguageTable = null;
		/// <summary>
		/// Names of write items this control has requested. ArrayList.Contains and Remove compare
		/// by Equals, so strings match by value, and Remove drops only the first copy when an item
		/// was queued twice.
		/// </summary>
		private ArrayList							m_StateCollection = null; // to track all current asynchrone communications

		/// <summary>
		/// Raised only from the Next click, after the click has been forwarded to the method
		/// context.
		/// </summary>
		public event UpdateDataEventHandler updateDataEvent;

		#endregion


		#region Constructor & Destructor

		/// <summary>
		/// Builds the controls without any wizard state; being private, it cannot be used from
		/// outside the class.
		/// </summary>
		private	ctl_MethodWizard()
		{
			//
			// Required for Windows Forms Class Composition Designer support
			//
			InitializeComponent();
		}

		/// <summary>
		/// InitializeComponent runs first so the controls exist before the method context, which
		/// receives this control as its GUI, is started. The bool returned by
		/// InitializeMethodWizard is not checked here.
		/// </summary>
		public ctl_MethodWizard( IFunctionArgument[] a_args, IAppEnvironment a_env, bool withCmd048 )
		{
			//
			// Required for Windows Forms Class Composition Designer support
			//
			InitializeComponent();
			//
			InitializeMethodWizard( a_args, a_env, withCmd048 );
			//
		}

		protected override void Dispose( bool disposing )
		{
			if( disposing )
			{
				if(components != null)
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
			this.lblAcknowledgeMessage = new System.Windows.Forms.Label();
			this.cmdNext = new System.Windows.Forms.Button();
			this.cmdStart = new System.Windows.Forms.Button();
			this.cmdRetry = new System.Windows.Forms.Button();
			this.cmdFinish = new System.Windows.Forms.Button();
			this.cmdCancel = new System.Windows.Forms.Button();
			this.cboSelection = new System.Windows.Forms.ComboBox();
			this.grpMethodWizard = new System.Windows.Forms.GroupBox();
			this.lblUnit = new System.Windows.Forms.Label();
			this.lblOutputField = new System.Windows.Forms.Label();
			this.txtInputField = new System.Windows.Forms.TextBox();
			this.tmrTimer = new System.Windows.Forms.Timer(this.components);
			this.grpMethodWizard.SuspendLayout();
			this.SuspendLayout();
			// 
			// lblAcknowledgeMessage
			// 
			this.lblAcknowledgeMessage.Location = new System.Drawing.Point(8, 16);
			this.lblAcknowledgeMessage.Name = "lblAcknowledgeMessage";
			this.lblAcknowledgeMessage.Size = new System.Drawing.Size(376, 56);
			this.lblAcknowledgeMessage.TabIndex = 0;
			this.lblAcknowledgeMessage.Text = "AcknowledgeMessage";
			this.lblAcknowledgeMessage.Visible = false;
			// 
			// cmdNext
			// 
			this.cmdNext.Location = new System.Drawing.Point(216, 152);
			this.cmdNext.Name = "cmdNext";
			this.cmdNext.Size = new System.Drawing.Size(80, 24);
			this.cmdNext.TabIndex = 1;
			this.cmdNext.Text = "Next";
			this.cmdNext.Visible = false;
			this.cmdNext.Click += new System.EventHandler(this.cmdNext_Click);
			// 
			// cmdStart
			// 
			this.cmdStart.Location = new System.Drawing.Point(216, 152);
			this.cmdStart.Name = "cmdStart";
			this.cmdStart.Size = new System.Drawing.Size(80, 24);
			this.cmdStart.TabIndex = 2;
			this.cmdStart.Text = "Start";
			this.cmdStart.Visible = false;
			this.cmdStart.Click += new System.EventHandler(this.cmdStart_Click);
			// 
			// cmdRetry
			// 
			this.cmdRetry.Location = new System.Drawing.Point(216, 152);
			this.cmdRetry.Name = "cmdRetry";
			this.cmdRetry.Size = new System.Drawing.Size(80, 24);
			this.cmdRetry.TabIndex = 3;
			this.cmdRetry.Text = "Retry";
			this.cmdRetry.Visible = false;
			this.cmdRetry.Click += new System.EventHandler(this.cmdRetry_Click);
			// 
			// cmdFinish
			// 
			this.cmdFinish.Location = new System.Drawing.Point(304, 152);
			this.cmdFinish.Name = "cmdFinish";
			this.cmdFinish.Size = new System.Drawing.Size(80, 24);
			this.cmdFinish.TabIndex = 4;
			this.cmdFinish.Text = "Finish";
			this.cmdFinish.Visible = false;
			this.cmdFinish.Click += new System.EventHandler(this.cmdFinish_Click);
			// 
			// cmdCancel
			// 
			this.cmdCancel.Location = new System.Drawing.Point(304, 152);
			this.cmdCancel.Name = "cmdCancel";
			this.cmdCancel.Size = new System.Drawing.Size(80, 24);
			this.cmdCancel.TabIndex = 5;
			this.cmdCancel.Text = "Cancel";
			this.cmdCancel.Visible = false;
			this.cmdCancel.Click += new System.EventHandler(this.cmdCancel_Click);
			// 
			// cboSelection
			// 
			this.cboSelection.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
			this.cboSelection.Location = new System.Drawing.Point(8, 120);
			this.cboSelection.Name = "cboSelection";
			this.cboSelection.Size = new System.Drawing.Size(200, 21);
			this.cboSelection.TabIndex = 6;
			this.cboSelection.Visible = false;
			// 
			// grpMethodWizard
			// 
			this.grpMethodWizard.Controls.Add(this.cboSelection);
			this.grpMethodWizard.Controls.Add(this.lblUnit);
			this.grpMethodWizard.Controls.Add(this.lblOutputField);
			this.grpMethodWizard.Controls.Add(this.cmdFinish);
			this.grpMethodWizard.Controls.Add(this.cmdCancel);
			this.grpMethodWizard.Controls.Add(this.cmdRetry);
			this.grpMethodWizard.Controls.Add(this.cmdNext);
			this.grpMethodWizard.Controls.Add(this.cmdStart);
			this.grpMethodWizard.Controls.Add(this.lblAcknowledgeMessage);
			this.grpMethodWizard.Controls.Add(this.txtInputField);
			this.grpMethodWizard.Location = new System.Drawing.Point(8, 8);
			this.grpMethodWizard.Name = "grpMethodWizard";
			this.grpMethodWizard.Size = new System.Drawing.Size(392, 184);
			this.grpMethodWizard.TabIndex = 7;
			this.grpMethodWizard.TabStop = false;
			// 
			// lblUnit
			// 
			this.lblUnit.Location = new System.Drawing.Point(224, 120);
			this.lblUnit.Name = "lblUnit";
			this.lblUnit.Size = new System.Drawing.Size(48, 16);
			this.lblUnit.TabIndex = 7;
			this.lblUnit.Text = "Unit";
			this.lblUnit.Visible = false;
			// 
			// lblOutputField
			// 
			this.lblOutputField.Location = new System.Drawing.Point(8, 80);
			this.lblOutputField.Name = "lblOutputField";
			this.lblOutputField.Size = new System.Drawing.Size(376, 32);
			this.lblOutputField.TabIndex = 2;
			this.lblOutputField.Text = "OutputField";
			this.lblOutputField.Visible = false;
			// 
			// txtInputField
			// 
			this.txtInputField.Location = new System.Drawing.Point(16, 120);
			this.txtInputField.Name = "txtInputField";
			this.txtInputField.Size = new System.Drawing.Size(200, 20);
			this.txtInputField.TabIndex = 4;
			this.txtInputField.Text = "";
			this.txtInputField.Visible = false;
			// 
			// tmrTimer
			// 
			this.tmrTimer.Tick += new System.EventHandler(this.tmrTimer_Tick);
			// 
			// ctl_MethodWizard
			// 
			this.Controls.Add(this.grpMethodWizard);
			this.Name = "ctl_MethodWizard";
			this.Size = new System.Drawing.Size(408, 200);
			this.Resize += new System.EventHandler(this.ctl_MethodWizard_Resize);
			this.Load += new System.EventHandler(this.ctl_MethodWizard_Load);
			this.grpMethodWizard.ResumeLayout(false);
			this.ResumeLayout(false);

		}
		#endregion
		#endregion


		#region IExternGUIControl implementations

		/// <summary>
		/// Close
		/// </summary>
		/// <returns>bool</returns>
		public bool Close()
		{
			// release resources
			m_MethodWizardParameterData = null;
			m_StateCollection = null;

			// New delegate instances still remove the handlers added in InitializeMethodWizard,
			// because delegate removal matches on target and method.
			if (m_Communication != null)
			{
				m_Communication.ErrorAsyncEvent -= new CommunicationResultEventHandler( m_Communication_ErrorAsyncEvent );
				m_Communication.ReadAsyncEvent -= new ReadResultEventHandler( m_Communication_ReadAsyncEvent );
				m_Communication.WriteAsyncEvent -= new CommunicationResultEventHandler( m_Communication_WriteAsyncEvent );
				m_Communication = null;
			}

			if( m_LanguageTable != null )
			{
				m_LanguageTable.CloseDB();
			}

			// Component.Dispose() calls the Dispose(bool) override with true, which also disposes
			// components and with them tmrTimer.
			base.Dispose();
			return(true);
		}

		/// <summary>
		/// Sets the language given by its tag
		/// </summary>
		/// <param name="a_strLanguage"></param>
		public void SetLanguage(string a_strLanguage)
		{
			// Does nothing when no language table was created.
			UpdateLanguage(a_strLanguage);
		}

		// set local copies of parameter data
		public void UpdateDataFromExternalControl(IFunctionArgument[] a_parameters, IAppEnvironment a_env)
		{
			// update values only
			m_MethodWizardParameterData.CopyDataTo( a_parameters, a_env);
		}

		/// <summary>
		/// Replaces all values and picks up the environment's communication object or null; unlike
		/// InitializeMethodWizard, it attaches no event handlers to that object.
		/// </summary>
		public void UpdateDataToExternalControl(IFunctionArgument[] a_parameters, IAppEnvironment a_env)
		{
			// update all values
			m_MethodWizardParameterData.CopyDataFrom(a_parameters, a_env);
			if(a_env.Communication != null)
			{
				m_Communication = a_env.Communication;
			}
			else
			{
				m_Communication = null;
			}
		}

		public Control ExternControl
		{
			get { return this; }
		}

		public bool Locked
		{
			get { return false; }
			set {}
		}
		#endregion IExternGUIControl implementations


		#region IMehodWizardGUI Events
		/// <summary>
		/// Handling of ErrorAsync event from communication
		/// </summary>
		/// <param name="a_args"></param>
		/// <remarks>
		/// If event was not created by this instance, the function is left immediately
		/// </remarks>
		private void m_Communication_ErrorAsyncEvent(ICommunicationItemEventArgs a_args)
		{

			// The communication object is shared, so items not recorded in m_StateCollection
			// belong to other requesters and are ignored.
			if( m_StateCollection.Contains( a_args.Item ) == false )
				return;

			m_StateCollection.Remove( a_args.Item );

			// An error aborts every outstanding asynchronous request; only this item is removed
			// from m_StateCollection.
			m_Communication.abortAllAsync();
			// The error details go into the parameter data before the context is told, so the user
			// method can read them through GetParameterStatus or GetHARTCmdResponseCodeText.
			m_MethodWizardParameterData.ApplyResponse( a_args );
			CommunicationResponse( a_args ); // report error to UserMethod interface
		}

		/// <summary>
		/// Handling of ReadAsync event from communication
		/// </summary>
		/// <param name="a_args"></param>
		/// <remarks>
		/// If event was not created by this instance, the function is left immediately
		/// </remarks>
		private void m_Communication_ReadAsyncEvent(IReadItemEventArgs a_args)
		{

			if( m_StateCollection.Contains( a_args.Item ) == false)
				return;


			m_StateCollection.Remove( a_args.Item );

			// evaluate read data
			this.m_MethodWizardParameterData.ApplyReadItemDatas( a_args );
			// The read values are applied first, so the context sees updated parameter values when
			// it handles the response.
			CommunicationResponse( a_args ); // report result to UserMethod interface
		}

		/// <summary>
		/// Handling of WriteAsync event from communication
		/// </summary>
		/// <param name="a_args"></param>
		private void m_Communication_WriteAsyncEvent(ICommunicationItemEventArgs a_args)
		{
			if( !m_StateCollection.Contains(a_args.Item)  )
				return;

			m_StateCollection.Remove( a_args.Item );
			m_MethodWizardParameterData.ApplyResponse( a_args );
			CommunicationResponse( a_args );
		}

		#endregion MethodWizardGUI Events



		#region Private Methods
		/// <summary>
		/// Report communication results to UserMethod interface
		/// </summary>
		/// <param name="a_args"></param>
		private void CommunicationResponse( ICommunicationItemEventArgs a_args )
		{
			// Nothing is reported once Close has cleared the parameter data.
			if( m_MethodWizardParameterData == null )
				return;

			// item_list and par_success_list are built with the same length, so entry k of one
			// pairs with entry k of the other. With iParCount = 1 each holds one entry, and
			// success is true even on the error path, where the outcome travels in the parameter
			// data through ApplyResponse.
			int iParCount =  1;	// one response reports one communication item

			// inform Usermethod interface
			ArrayList par_success_list = new ArrayList( iParCount );

			int i;
			for ( i = 0; i < iParCount; i++ )
			{
				par_success_list.Add( true );
			}

			ArrayList	item_list				= new ArrayList( iParCount );

			for ( int j = 0; j < iParCount; j ++ )
			{
				item_list.Add( a_args.Item );
			}

			m_MethodContext.CommunicationResponse( item_list, par_success_list );
		}


		#endregion



		#region IMethodWizardGUI implementation


		public object GetParameterValue(string aParName)
		{
			object aValue = null;
			// The value comes back through the ref argument and stays null if the call does not
			// set it.
			this.m_MethodWizardParameterData.GetParameterValue( aParName, ref aValue);
			return aValue;
		}

		public bool SetParameterValue(string aParName, object aParValue)
		{
			bool bret = m_MethodWizardParameterData.SetParameterValue( aParName, aParValue );
			return bret;
		}

		/// <summary>
		/// returns true, if label associated with parameter aParName exists else false
		/// </summary>
		/// <param name="aParName"></param>
		/// <returns></returns>
		public bool IsParameterExist( string aParName )
		{
			return m_MethodWizardParameterData.IsExist(aParName);
		}


		/// <summary>
		/// This data is only applicable for HART IBD
		/// </summary>
		/// <returns></returns>
		public byte[] GetCmd48Data()
		{
			return m_MethodWizardParameterData.Cmd048ByteArray;
		}

		public string GetCmd48Name()
		{
			return m_MethodWizardParameterData.Cmd048CommunicationItem;
		}

		public string GetParameterLabel( string aParName)
		{
			return m_MethodWizardParameterData.GetParameterLabel( aParName );
		}


		/// <summary>
		/// The HartCommandStatus consists of a compound HartCommandResponse and the Ret_Code
		/// </summary>
		/// <param name="aParName"></param>
		/// <returns></returns>
		public CMethodContext.HARTCommandStatus GetParameterStatus( string aParName)
		{
			// CommStatus and DeviceStatus are fixed at 0; only ResponseCode reflects the last
			// applied response.
			CMethodContext.HARTCommandStatus status = new CMethodContext.HARTCommandStatus();
			// return default, if not available
			status.CommStatus		= 0;
			status.DeviceStatus		= 0;
			status.ResponseCode		= m_MethodWizardParameterData.LastResponseCode;

			return status;
		}

		public string GetHARTCommStatusString( byte aHARTCommStatus)
		{
			// Returns the same fixed string whatever byte is passed; entries are separated by '|'
			// and each has a flag, a colon and a text.
			return "0:Status 1|0:Status 2|0:Status 3|0:Status 4|0:Status 5|0:Status 6|0:Status 7|0:Status 8";
		}

		public string GetHARTDeviceStatusString( byte aHARTDeviceStatus)
		{
			// Fixed string, independent of the argument, in the same format as the communication
			// status string.
			return "1:Status 1|1:Status 2|0:Status 3|1:Status 4|0:Status 5";
		}

		public string GetHARTCmdResponseCodeText( byte aCommandNumber, byte aHARTResponseCode)
		{
			// Both arguments are ignored; the text belongs to the last response applied to the
			// parameter data.
			return m_MethodWizardParameterData.LastResponseCodeText;
		}

		public string GetBitCodedParameterValueString( string aParName, long aParValue )
		{
			return System.String.Empty;
		}

		public string GetDictionaryText( string aDictRef )
		{
			if(m_LanguageTable == null)
				return string.Empty;
			else
				return this.m_LanguageTable.GetRefName(aDictRef);
		}

		public bool ResetGUI()
		{
			// Each setter hides its element on an empty or null argument, so this clears the
			// screen without changing the buttons. Any exception turns into a false return.
			try
			{
				this.Label = System.String.Empty;
				this.OutputField = System.String.Empty;
				this.SetInputField( System.String.Empty, System.String.Empty );
				this.SetSelection( null, 0, System.String.Empty );
			}
			catch( System.Exception xpt )
			{
				xpt.ToString();
				return false;
			}

			return true;

		}

		public string Label
		{
			get
			{
				if( lblAcknowledgeMessage.Visible )
					return lblAcknowledgeMessage.Text;
				else
					return string.Empty;
			}
			set
			{
				// An empty string hides the label but keeps its old text; the getter then returns
				// empty because it checks visibility.
				if( value != string.Empty)
				{
					this.lblAcknowledgeMessage.Text = value;
					lblAcknowledgeMessage.Visible = true;
				}
				else
				{
					lblAcknowledgeMessage.Visible = false;
				}
			}
		}

		public string OutputField
		{
			get
			{
				if( lblOutputField.Visible )
					return this.lblOutputField.Text;
				else
					return string.Empty;
			}
			set
			{
				if( value != System.String.Empty)
				{
					lblOutputField.Text = value;
					lblOutputField.Visible = true;
				}
				else
				{
					lblOutputField.Visible = false;
				}
			}
		}

		public void SetInputField( string aDefaultValue, string aInputFieldLabel, string aUnit )
		{
			// The input field shows only with a non-empty default. lblOutputField is shared with
			// OutputField and SetSelection, so this call overwrites or hides what they put there.
			// Example: SetInputField("5", "", "x") shows the text box with "5" and hides both
			// labels.
			if( aDefaultValue != System.String.Empty )
			{
				txtInputField.Visible = true;
				txtInputField.Text = aDefaultValue;
				if( aInputFieldLabel != System.String.Empty)
				{
					lblOutputField.Visible = true;
					lblOutputField.Text = aInputFieldLabel;
					lblUnit.Visible = true;
					lblUnit.Text = aUnit;
				}
				else
				{
					lblOutputField.Visible = false;
					lblUnit.Visible = false;
				}
			}
			else
			{
				txtInputField.Visible = false;
				lblOutputField.Visible = false;
				lblUnit.Visible = false;
			}
		}

		public void SetInputField( string aDefaultValue, string aInputFieldLabel)
		{
			// Passing an empty unit still shows lblUnit, with empty text, whenever a label is
			// given.
			this.SetInputField( aDefaultValue, aInputFieldLabel, String.Empty );
		}

		/// <summary>
		/// returns the inputfield value if visibe, otherwise an emptystring
		/// </summary>
		/// <returns></returns>
		public string GetInputFieldValue()
		{
			// An empty string is returned both for a hidden field and for a visible but empty one.
			if(this.txtInputField.Visible == true)
				return txtInputField.Text;
			else
				return String.Empty;
		}

		/// <summary>
		/// set selection items in combobox GUI element
		/// </summary>
		/// <remarks>
		/// to clear selection, set aValues to null
		/// 
		/// </remarks>
		/// <param name="aValues"></param>
		/// <param name="aDefIndex"></param>
		/// <param name="aSelectionLabel"></param>
		public void SetSelection( string[] aValues, int aDefIndex, string aSelectionLabel )
		{
			if( aValues != null )
			{
				cboSelection.Visible = true;
				cboSelection.Items.Clear();
				for( int i = 0; i < (int)aValues.Length; i ++ )
					cboSelection.Items.Add( aValues[i] );

				// The default is applied only when it lies within the list. With 3 items,
				// aDefIndex 2 selects the third item, while aDefIndex 3 leaves nothing selected
				// because Items.Clear has reset SelectedIndex to -1.
				if( this.cboSelection.Items.Count	>= ( aDefIndex + 1)	)
					this.cboSelection.SelectedIndex	= aDefIndex;

				if( aSelectionLabel != string.Empty)
				{
					lblOutputField.Visible = true;
					lblOutputField.Text = aSelectionLabel;
				}
				else
					lblOutputField.Visible = false;
			}
			else
			{
				cboSelection.Visible = false;
				lblOutputField.Visible = false;
			}
		}

		public int GetSelection()
		{
			// -1 is returned both when the box is hidden and when nothing is selected.
			if( cboSelection.Visible )
				return cboSelection.SelectedIndex;
			else
				return -1;
		}

		/// <summary>
		/// don't mix with ShowConfigureButton
		/// </summary>
		/// <param name="aParName"></param>
		/// <param name="bEditable"></param>
		/// <param name="bCyclicUpdate"></param>
		/// <returns></returns>
		public bool ShowParameter( string aParName, bool bEditable, bool bCyclicUpdate )
		{
			return m_MethodWizardParameterData.ShowParameter( aParName, bEditable, bCyclicUpdate );
		}

		/// <summary>
		/// don't mix with ShowConfigureButton
		/// </summary>
		/// <param name="aParName"></param>
		/// <returns></returns>
		public bool HideParameter( string aParName )
		{
			return m_MethodWizardParameterData.HideParameter( aParName );
		}

		public void ErrorMessage( string aErrMessage )
		{
			// The caption comes from the language table under a fixed key.
			string sCaption = this.m_LanguageTable.GetRefName( "DialogTitel_MethodWizardError" );
			m_MethodWizardParameterData.ShowMessage(aErrMessage, sCaption ,System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Stop, System.Windows.Forms.MessageBoxDefaultButton.Button1 );
		}

		public bool CommunicationRequest( ArrayList		aCommParList,  ArrayList	aCommWriteList )
		{
			try
			{
				// aCommParList and aCommWriteList are parallel: entry i of the write list is a
				// bool saying whether parameter i is written. Unknown names and false entries are
				// skipped, so no reads are requested here. Example: names {A, B} with flags
				// {false, true} write only B.
				for ( int i = 0; i < aCommParList.Count; i++ )
				{
					int iParIndex = 0;
					if ( m_MethodWizardParameterData.FindIndex( aCommParList[i].ToString(), ref iParIndex ) )
					{
						// only write 
						if (  (bool) aCommWriteList[i] )
						{
							//
							// Write
							//
							object objValue = null;
							m_MethodWizardParameterData.GetParameterValue( iParIndex, ref objValue );
							// make the request:
							// find the associated communication item

							string sItem = string.Empty; 
							sItem = m_MethodWizardParameterData.GetParameterCommunicationItem( iParIndex );

							// The item is recorded before writeAsync so that a response raised
							// during the call is already recognised by the handlers.
							m_StateCollection.Add( sItem );
							// Uses the communication object from the parameter data's environment
							// rather than m_Communication, and sends the value as its ToString
							// text.
							m_MethodWizardParameterData.Env.Communication.writeAsync( sItem, objValue.ToString() );
						}
					}
				}
				return true;
			}
			catch( System.Exception xpt )
			{
				// Any exception ends the loop and returns false; writes issued for earlier entries
				// stay pending.
				xpt.ToString();
				return false;
			}
		}

		/// <summary>
		/// cancel any ongoing communication request
		/// </summary>
		/// <returns></returns>
		public bool CancelCommunication()
		{
			try
			{
				// abort both requests!
				m_MethodWizardParameterData.Env.Communication.abortAllAsync();
				return true;
			}
			catch( System.Exception xpt )
			{
				xpt.ToString();
				return false;
			}
		}


		/// <summary>
		/// starts a timer, reports to the UserMethod once aSeconds have elapsed
		/// </summary>
		/// <param name="aSeconds"></param>
		/// <returns></returns>
		public bool StartTimer( uint aSeconds )
		{
			//stop/start multiple timers not possible
			if ( this.tmrTimer.Enabled == true )
			{		
				return false;
			}

			// Seconds become milliseconds: aSeconds 5 gives 5000. An argument of 0 gives an
			// interval of 0, which Timer.Interval rejects with an exception.
			this.tmrTimer.Interval	= (int) aSeconds * 1000;
			this.tmrTimer.Enabled = true;

			return true;
		}

		public bool StopTimer()
		{
			// Returns false only when the timer is already stopped, including after it has
			// expired.
			if ( this.tmrTimer.Enabled == false )
			{
				return false;
			}
			this.tmrTimer.Enabled = false;

			return true;
		}

		public bool EnableButton( enumMethodWizardButtons aButton, bool bEnable )
		{
			// Buttons are shown or hidden rather than enabled; enum values not listed here are
			// ignored, and the result is still true.
			switch( aButton )
			{
				case enumMethodWizardButtons.mwbtStart :
					cmdStart.Visible = bEnable;
					break;
				case enumMethodWizardButtons.mwbtNext :
					cmdNext.Visible = bEnable;
					break;
				case enumMethodWizardButtons.mwbtRetry :
					cmdRetry.Visible = bEnable;
					break;
				case enumMethodWizardButtons.mwbtCancel :
					cmdCancel.Visible = bEnable;
					break;
				case enumMethodWizardButtons.mwbtFinish :
					cmdFinish.Visible = bEnable;
					break;
			}
			return true;
		}

		public void CloseFunction()
		{
			// Only the input and output elements are cleared; button visibility and the timer stay
			// as they are.
			this.ResetGUI();
		}
	#endregion



		#region Private Methods

		private bool InitializeMethodWizard(IFunctionArgument[] a_args, IAppEnvironment a_env, bool withCmd048)
		{
			// Built first because every later step reads its environment and settings from this
			// map.
			m_MethodWizardParameterData = new CMethodWizardParameterData( a_args, a_env, withCmd048 );

			// An empty type name means the map could not be built; the method then returns before
			// the state collection, context, events and language table exist.
			if( m_MethodWizardParameterData.UserMethodClassTypeName == string.Empty )
			{	// failed to create data map
				return false;
			}

			// Capacity matches the parameter count; ArrayList grows if more items are recorded.
			m_StateCollection = new ArrayList( this.m_MethodWizardParameterData.ParameterArgs.Length );

			m_MethodContext = new CMethodContext();
			if (m_MethodContext == null )
				return(false);

			if ( !m_MethodContext.StartFunction( m_MethodWizardParameterData.FunctionId, Type.GetType( m_MethodWizardParameterData.UserMethodClassTypeName ),
						(IMethodWizardInt) this, (IMethodGUI) this, (IMethodDataModel) this ) )
			{
				// Setup continues without a context, so communication and language handling are
				// still prepared.
				m_MethodContext = null;
			}

			//
			// build event that needed by the function that implements the UserMethod
			//
			if( m_MethodWizardParameterData.Env.Communication != null)
			{
				// Takes the object from a_env, while the check above reads it through the
				// parameter data's environment.
				m_Communication = a_env.Communication;
				m_Communication.ErrorAsyncEvent += new CommunicationResultEventHandler( m_Communication_ErrorAsyncEvent );
				m_Communication.ReadAsyncEvent += new ReadResultEventHandler( m_Communication_ReadAsyncEvent );
				m_Communication.WriteAsyncEvent += new CommunicationResultEventHandler( m_Communication_WriteAsyncEvent );
			}
			else
			{
				m_Communication = null;
			}

			//create CDataBase object instance
			m_Database = new RENLENIX.PrivateFunction.Core.CDatabase( "DTMMethodWizard.xml", "1.0.0" , this.m_MethodWizardParameterData.Env.AppPath, a_env);
			// Opens the XML database under the application path given by the environment.
			if (m_Database == null)
				return(false);

			m_Database.OpenDatabase();

			//create CLanguageTable object instance
			m_LanguageTable = new RENLENIX.PrivateFunction.Core.CLanguageTable(m_Database, "DTMMethodWizard_");

			if (m_LanguageTable == null)
			{
				return false;
			}

			// The environment's language is applied here; the button texts are filled in later by
			// the Load handler.
			m_LanguageTable.SetLanguage( this.m_MethodWizardParameterData.Env.Language );

			return true;
		}

		private void UpdateLanguage( string langId )
		{
			if(m_LanguageTable == null)
				return;
					
			m_LanguageTable.SetLanguage(langId);
			UpdateLanguage();
		}

		private void UpdateLanguage()
		{
			// Each text is looked up under a fixed key, replacing the designer defaults.
			cmdCancel.Text =  m_LanguageTable.GetRefName( "ButtonText_Cancel" );
			cmdFinish.Text =  m_LanguageTable.GetRefName( "ButtonText_Finish" );
			cmdNext.Text =  m_LanguageTable.GetRefName( "ButtonText_Next" );
			cmdRetry.Text =  m_LanguageTable.GetRefName( "ButtonText_Retry" );
			cmdStart.Text =  m_LanguageTable.GetRefName( "ButtonText_Start" );
			lblUnit.Text =   m_LanguageTable.GetRefName( "LabelText_Unit" );
		}


		#endregion Private methods




		#region UI Event handlers
		/// <summary>
		/// Dialog initilization
		/// </summary>
		private void ctl_MethodWizard_Load(object sender, System.EventArgs e)
		{
			// Load runs after the constructor, so the language table is in place unless
			// InitializeMethodWizard returned early.
			if( m_LanguageTable != null )
				UpdateLanguage();
		}

		#region Buttons

		private void ctl_MethodWizard_Resize(object sender, System.EventArgs e)
		{
			// Below 408 x 195 the control scrolls and keeps its layout; above that the group box
			// stretches and the buttons follow the bottom-right corner. Example: Right 500, Bottom
			// 300 gives a 485 x 280 group box, Start/Next/Retry at (250, 252) and Finish/Cancel at
			// (340, 252).
			if( this.Height <= 195 || this.Width <= 408 )
			{
				this.AutoScroll = true;
			}
			else
			{
				this.AutoScroll = false;
				grpMethodWizard.Width = this.Right - 15;
				grpMethodWizard.Height = this.Bottom - 20;

				int iLeftPos = 0;
				int iTopPos = 0;

				iLeftPos = ( this.Right - (cmdStart.Size.Width * 3 + 10) );
				iTopPos = ( this.Bottom - cmdStart.Size.Height * 2);
				cmdStart.Location = new Point( iLeftPos, iTopPos );

				iLeftPos = ( this.Right - (cmdNext.Size.Width * 3 + 10) );
				iTopPos = ( this.Bottom - cmdNext.Size.Height * 2);
				cmdNext.Location = new Point( iLeftPos, iTopPos );

				iLeftPos = ( this.Right - (cmdRetry.Size.Width * 3 + 10) );
				iTopPos = ( this.Bottom - cmdRetry.Size.Height * 2);
				cmdRetry.Location = new Point( iLeftPos, iTopPos );
			
				iLeftPos = ( this.Right - (cmdFinish.Size.Width * 2 ) );
				iTopPos = ( this.Bottom - cmdFinish.Size.Height * 2);
				cmdFinish.Location = new Point( iLeftPos, iTopPos );

				iLeftPos = ( this.Right - (cmdCancel.Size.Width * 2 ) );
				iTopPos = ( this.Bottom - cmdCancel.Size.Height * 2);
				cmdCancel.Location = new Point( iLeftPos, iTopPos );
			}
		}


		private void tmrTimer_Tick(object sender, System.EventArgs e)
		{
			// Disabled before reporting, so TimerExpired fires once per StartTimer.
			tmrTimer.Enabled = false;
			// report to UserMethod
			m_MethodContext.TimerExpired();
		}

		/// <summary>
		/// Method Button start clicked 
		/// </summary>
		private void cmdStart_Click(object sender, System.EventArgs e)
		{
			// The context decides what happens next; the button itself stays as it is.
			m_MethodContext.ButtonClicked( enumMethodWizardButtons.mwbtStart );
		}

		private void cmdNext_Click(object sender, System.EventArgs e)
		{
			m_MethodContext.ButtonClicked( enumMethodWizardButtons.mwbtNext );
			// Subscribers learn of the Next click only after the method context has handled it.
			if( updateDataEvent != null )
				updateDataEvent(sender, e);
		}

		private void cmdFinish_Click(object sender, System.EventArgs e)
		{
			// Start is shown again after Finish whatever the context did with the buttons.
			m_MethodContext.ButtonClicked( enumMethodWizardButtons.mwbtFinish );
			// reafctivate start button
			cmdStart.Visible = true;
		}

		private void cmdCancel_Click(object sender, System.EventArgs e)
		{
			m_MethodContext.ButtonClicked( enumMethodWizardButtons.mwbtCancel );
		}

		private void cmdRetry_Click(object sender, System.EventArgs e)
		{
			// Retry is forwarded like the other buttons; showing or hiding buttons afterwards is
			// left to the context through EnableButton.
			m_MethodContext.ButtonClicked( enumMethodWizardButtons.mwbtRetry );
		}

		#endregion
		#endregion
	}
}
