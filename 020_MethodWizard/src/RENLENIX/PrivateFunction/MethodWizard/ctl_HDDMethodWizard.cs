/*
 * Runs a HART DD method through a CHDDMethodWizard operation and serves as the surface for its
 * dialogs. The constructor maps ten dialog function names to one BeforePrompt and AfterPrompt
 * pair, and the Start button parses the command table and method parameters from the arguments and
 * executes the method. BeforePrompt fills in the prompt and the one input it needs, then either
 * lets the method go on at once or waits for a button. The buttons report Ok, Retry or Cancel
 * through OnFunctionCompleted, and AfterPrompt writes the entered value into the current order.
 * CheckConcurrent stores the action mask that BeforePrompt and the Next button read later.
 */
using System;
using System.Collections;
using System.Windows.Forms;

using LANTAVIA.Libraries.Core;
using LANTAVIA.Libraries.ProcessModel;
using RENLENIX.PrivateFunction.Mirror;
using MIDETRA.DTM.PrivateFunctions;

namespace RENLENIX.PrivateFunction.MethodWizard
{
	/// <summary>
	/// Screen of a HART DD method: runs the method (CHDDMethodWizard) on a worker thread
	/// and shows its dialogs (prompts, selections, value entries, delays).
	/// <description>
	/// Arguments: [0] type name of the method class (a CHDDMethod), [1] method source file,
	/// relative to AppPath (empty: the class is compiled in), then the command table
	/// (CCommandTable: "command&lt;n&gt;:&lt;r|w&gt;[iu]", count, items) and the method parameters
	/// (CParameterArgument: a constant identifier followed by its device parameters).
	/// </description>
	/// </summary>
	public class ctl_HDDMethodWizard : ctl_OperationDialog
	{
		#region private members
		private const int		cArgClass		= 0;
		private const int		cArgSourceFile	= 1;
		/// <summary>
		/// The command table and the method parameters both start at this argument index.
		/// </summary>
		private const int		cArgOffset		= 2;
		private const string	cDatabaseName	= "DTMMethodWizard";

		private Label		lblPrompt;
		private TextBox		txtValue;
		private ComboBox	cboSelection;
		private Button		cmdStart;
		private Button		cmdOk;
		private Button		cmdRetry;
		private Button		cmdCancel;

		private CHDDMethodWizard	m_Wizard = null;
		/// <summary>
		/// Set by CheckConcurrent before each dialog; it decides whether BeforePrompt waits and
		/// whether Next ends the method.
		/// </summary>
		private eDialogAction		m_ActionMask = eDialogAction.None;
		#endregion

		#region constructor
		public ctl_HDDMethodWizard( IFunctionArgument[] a_args, IAppEnvironment a_env )
		{
			InitializeComponent();

			m_FuncTable = new Hashtable();
			// One shared item serves every listed function; BeforePrompt tells them apart by
			// m_CurrentFunction.
			FuncTableItem prompt = new FuncTableItem( new BeforeFunctionDelegate( BeforePrompt ), new AfterFunctionDelegate( AfterPrompt ) );
			foreach ( string function in new string[] { "acknowledge", "askforconnection", "delay", "send_command",
				"select_from_list", "get_dev_var_value", "get_local_var_value", "display_response_status",
				"display_bitlist", "display_device_bits" } )
			{
				m_FuncTable.Add( function, prompt );
			}

			Initialize( a_args, a_env );
		}
		#endregion

		#region ctl_OperationDialog
		protected override CProcessOperation Operation
		{
			// Null until the first Start click creates the wizard.
			get { return m_Wizard; }
		}

		protected override string GetDatabaseName()
		{
			return cDatabaseName;
		}

		protected override eDialogAction CheckConcurrent( string function, eDialogAction actionMask )
		{
			// Never refuses a dialog: it only records the mask and always answers Ok.
			m_ActionMask = actionMask;
			return eDialogAction.Ok;
		}

		/// <summary>
		/// Caption and text are not used; only the inputs, Next and Retry are hidden, while Start
		/// and Cancel are left as they are.
		/// </summary>
		protected override void EndDialog( string caption, string text )
		{
			cmdOk.Visible = false;
			cmdRetry.Visible = false;
			txtValue.Visible = false;
			cboSelection.Visible = false;
		}
		#endregion

		#region method execution
		private void StartMethod()
		{
			// The mirror must be a CMirror, otherwise this cast throws.
			CMirror mirror = (CMirror)m_TransServer.Mirror;
			m_Wizard = new CHDDMethodWizard( mirror, this, mirror.FunctionBlock );

			CCommandTable commandTable = new CCommandTable();
			IFunctionArgument[] args = commandTable.ParseArguments( m_Args, cArgOffset );
			// The arguments returned by the command table are parsed again from the same offset to
			// get the method parameters.
			CParameterArgument[] parameters = CParameterArgument.ParseArguments( args, cArgOffset );

			string className = m_Args[cArgClass].Value;
			string sourceFile = m_Args[cArgSourceFile].Value;
			// An empty source file stays empty; any other value is joined to AppPath.
			if ( sourceFile != string.Empty )
				sourceFile = System.IO.Path.Combine( m_Env.AppPath, sourceFile );

			// the operation runs the method on its own thread
			m_Wizard.Execute( className, sourceFile, commandTable, m_LanguageTable, this, parameters );
		}

		private void MethodFinished()
		{
			lblPrompt.Text = string.Empty;
			EndDialog( string.Empty, string.Empty );
			cmdCancel.Visible = false;
			cmdStart.Visible = true;
		}
		#endregion

		#region dialog functions
		/// <summary>
		/// Returns the value of the first argument with this identifier and a non-empty value, or
		/// an empty string when there is none or the list is null.
		/// </summary>
		private static string GetArgument( IOperationArgument[] functionArgs, string identifier )
		{
			if ( functionArgs == null )
				return string.Empty;
			foreach ( IOperationArgument arg in functionArgs )
			{
				if ( arg != null && arg.Identifier == identifier && !arg.Value.IsEmpty )
					return arg.Value.ToString();
			}
			return string.Empty;
		}

		/// <summary>
		/// Returns the first global_var_ids value as an int array, or null when it is absent or
		/// holds another type.
		/// </summary>
		private static int[] GetVariableIds( IOperationArgument[] functionArgs )
		{
			foreach ( IOperationArgument arg in functionArgs )
			{
				if ( arg == null || arg.Identifier != "global_var_ids" )
					continue;
				object ids = null;
				arg.Value.GetValue( ref ids );
				return ids as int[];
			}
			return null;
		}

		private string GetText( string key )
		{
			string text = m_LanguageTable.GetRefName( key );
			// A key without a translation is shown as it is.
			return ( text == string.Empty ) ? key : text;
		}

		private static eDialogAction BeforePrompt( ctl_OperationDialog control, IOperationArgument[] functionArgs, IProcessDialogTag[] setTags )
		{
			ctl_HDDMethodWizard wizard = (ctl_HDDMethodWizard)control;
			string function = wizard.m_CurrentFunction;

			string prompt = GetArgument( functionArgs, "prompt" );
			// Branches are tried in order, so a translated prompt is never formatted for %{
			// placeholders; the comparison with bool.TrueString is case-sensitive, so only "True"
			// asks for translation.
			if ( function == "askforconnection" || GetArgument( functionArgs, "langResolution" ) == bool.TrueString )
				prompt = wizard.GetText( prompt );
			else if ( prompt.IndexOf( "%{" ) != -1 )
				prompt = wizard.m_Wizard.FormatPrompt( prompt, GetVariableIds( functionArgs ) );
			else if ( function == "send_command" )
				prompt = GetArgument( functionArgs, "cmd_number" );
			else if ( function == "display_response_status" )
				prompt = wizard.GetText( prompt ) + " " + GetArgument( functionArgs, "cmd_number" ) + ": "
					+ GetArgument( functionArgs, "reponse_code_text" );
			else if ( function == "display_device_bits" )
				prompt = wizard.GetText( GetArgument( functionArgs, "bitlistDesc" ) ) + ": " + GetArgument( functionArgs, "bitValues" );
			else if ( function == "display_bitlist" )
				prompt = GetArgument( functionArgs, "variable_name" ) + ": " + GetArgument( functionArgs, "variable_value" );

			wizard.lblPrompt.Text = prompt;
			wizard.txtValue.Visible = ( function == "get_local_var_value" || function == "get_dev_var_value" );
			wizard.txtValue.Text = GetArgument( functionArgs, "local_var" );
			wizard.cboSelection.Visible = ( function == "select_from_list" );
			if ( wizard.cboSelection.Visible )
			{
				wizard.cboSelection.Items.Clear();
				// Split always yields at least one entry, so an empty option_list gives one empty,
				// selected entry, and "A;B;C" gives three with A selected.
				wizard.cboSelection.Items.AddRange( GetArgument( functionArgs, "option_list" ).Split( ';' ) );
				if ( wizard.cboSelection.Items.Count > 0 )
					wizard.cboSelection.SelectedIndex = 0;
			}

			// messages and commands just show their text, the method goes on
			eDialogAction mask = wizard.m_ActionMask;
			// A Continue mask or the NoWait bit returns Ok at once and leaves the buttons as they
			// were.
			if ( mask == eDialogAction.Continue || ( mask & eDialogAction.NoWait ) != 0 )
				return eDialogAction.Ok;

			// a delay ends by its time (or by cancel), the other dialogs by the user
			wizard.cmdOk.Visible = ( function != "delay" );
			wizard.cmdRetry.Visible = ( mask & eDialogAction.Retry ) != 0;
			return eDialogAction.Continue;
		}

		/// <summary>
		/// A text entry is returned as a string and a selection as its index, so the second option
		/// becomes "1" typed Int32; other dialogs set no return value.
		/// </summary>
		private static void AfterPrompt( ctl_OperationDialog control, IOperationArgument[] functionArgs )
		{
			ctl_HDDMethodWizard wizard = (ctl_HDDMethodWizard)control;
			if ( wizard.m_CurrentOrder == null )
				return;

			if ( wizard.txtValue.Visible )
				wizard.m_CurrentOrder.ReturnValue = new CVariantValue( wizard.txtValue.Text, TypeCode.String );
			else if ( wizard.cboSelection.Visible )
				wizard.m_CurrentOrder.ReturnValue = new CVariantValue( wizard.cboSelection.SelectedIndex.ToString(), TypeCode.Int32 );
		}
		#endregion

		#region buttons
		private void cmdStart_Click( object sender, EventArgs e )
		{
			cmdStart.Visible = false;
			cmdCancel.Visible = true;
			StartMethod();
		}

		private void cmdOk_Click( object sender, EventArgs e )
		{
			// ok on the end dialog (the one offering retry) finishes the method
			bool finishing = ( m_ActionMask & eDialogAction.Retry ) != 0;
			OnFunctionCompleted( eDialogAction.Ok );
			if ( finishing )
				MethodFinished();
		}

		private void cmdRetry_Click( object sender, EventArgs e )
		{
			OnFunctionCompleted( eDialogAction.Retry );
		}

		private void cmdCancel_Click( object sender, EventArgs e )
		{
			// Before the first start there is no wizard, and only the completion is reported.
			if ( m_Wizard != null )
				m_Wizard.Cancel();
			OnFunctionCompleted( eDialogAction.Cancel );
		}
		#endregion

		#region Component Designer generated code
		/// <summary>
		/// Start and Retry share one position, as do the text box and the selection list; Start is
		/// hidden while a method runs, and BeforePrompt never shows both inputs.
		/// </summary>
		private void InitializeComponent()
		{
			this.lblPrompt = new System.Windows.Forms.Label();
			this.txtValue = new System.Windows.Forms.TextBox();
			this.cboSelection = new System.Windows.Forms.ComboBox();
			this.cmdStart = new System.Windows.Forms.Button();
			this.cmdOk = new System.Windows.Forms.Button();
			this.cmdRetry = new System.Windows.Forms.Button();
			this.cmdCancel = new System.Windows.Forms.Button();
			this.SuspendLayout();
			// 
			// lblPrompt
			// 
			this.lblPrompt.Location = new System.Drawing.Point(8, 8);
			this.lblPrompt.Name = "lblPrompt";
			this.lblPrompt.Size = new System.Drawing.Size(392, 64);
			this.lblPrompt.TabIndex = 0;
			// 
			// txtValue
			// 
			this.txtValue.Location = new System.Drawing.Point(8, 80);
			this.txtValue.Name = "txtValue";
			this.txtValue.Size = new System.Drawing.Size(200, 20);
			this.txtValue.TabIndex = 1;
			this.txtValue.Visible = false;
			// 
			// cboSelection
			// 
			this.cboSelection.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
			this.cboSelection.Location = new System.Drawing.Point(8, 80);
			this.cboSelection.Name = "cboSelection";
			this.cboSelection.Size = new System.Drawing.Size(200, 21);
			this.cboSelection.TabIndex = 2;
			this.cboSelection.Visible = false;
			// 
			// cmdStart
			// 
			this.cmdStart.Location = new System.Drawing.Point(128, 160);
			this.cmdStart.Name = "cmdStart";
			this.cmdStart.Size = new System.Drawing.Size(80, 24);
			this.cmdStart.TabIndex = 3;
			this.cmdStart.Text = "Start";
			this.cmdStart.Click += new System.EventHandler(this.cmdStart_Click);
			// 
			// cmdOk
			// 
			this.cmdOk.Location = new System.Drawing.Point(216, 160);
			this.cmdOk.Name = "cmdOk";
			this.cmdOk.Size = new System.Drawing.Size(80, 24);
			this.cmdOk.TabIndex = 4;
			this.cmdOk.Text = "Next";
			this.cmdOk.Visible = false;
			this.cmdOk.Click += new System.EventHandler(this.cmdOk_Click);
			// 
			// cmdRetry
			// 
			this.cmdRetry.Location = new System.Drawing.Point(128, 160);
			this.cmdRetry.Name = "cmdRetry";
			this.cmdRetry.Size = new System.Drawing.Size(80, 24);
			this.cmdRetry.TabIndex = 5;
			this.cmdRetry.Text = "Retry";
			this.cmdRetry.Visible = false;
			this.cmdRetry.Click += new System.EventHandler(this.cmdRetry_Click);
			// 
			// cmdCancel
			// 
			this.cmdCancel.Location = new System.Drawing.Point(304, 160);
			this.cmdCancel.Name = "cmdCancel";
			this.cmdCancel.Size = new System.Drawing.Size(80, 24);
			this.cmdCancel.TabIndex = 6;
			this.cmdCancel.Text = "Cancel";
			this.cmdCancel.Visible = false;
			this.cmdCancel.Click += new System.EventHandler(this.cmdCancel_Click);
			// 
			// ctl_HDDMethodWizard
			// 
			this.Controls.Add(this.lblPrompt);
			this.Controls.Add(this.txtValue);
			this.Controls.Add(this.cboSelection);
			this.Controls.Add(this.cmdStart);
			this.Controls.Add(this.cmdOk);
			this.Controls.Add(this.cmdRetry);
			this.Controls.Add(this.cmdCancel);
			this.Name = "ctl_HDDMethodWizard";
			this.Size = new System.Drawing.Size(408, 200);
			this.ResumeLayout(false);
		}
		#endregion
	}
}
