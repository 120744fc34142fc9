/*
 * Lists every argument that has a communication item and sends one asynchronous read or write per
 * item, keeping the item names in m_Pending. The read, write and error events of the communication
 * remove the answered item, fill in its value and response code, and raise updateDataEvent once
 * the last pending item has answered. Execute sends and then keeps the message loop running until
 * nothing is pending or the timeout passes. UpdateDataToExternalControl must run first, as it sets
 * the arguments and subscribes to the communication; the constructor calls it.
 */
using System;
using System.Collections;
using System.Threading;
using System.Windows.Forms;

using RENLENIX.PrivateFunction.Mirror;
using MIDETRA.DTM.PrivateFunctions;

namespace RENLENIX.PrivateFunction.MethodWizard
{
	/// <summary>
	/// Sends the device commands behind its arguments and shows the response of each.
	/// <description>
	/// Each argument is a device parameter named by its communication item: a writeable
	/// parameter the user has modified is written, the others are read (their value is taken
	/// from the response). As a screen the commands are sent with the send button; as a static
	/// call (CMethodWizardEntry.SendCommands) they are sent at once and awaited.
	/// </description>
	/// </summary>
	public class ctl_SendCommands : UserControl, IExternGUIControl, IStaticCall
	{
		#region private members
		/// <summary>
		/// Ten seconds, in milliseconds, for Execute.
		/// </summary>
		private const int		cTimeout		= 10000;
		private const int		cColItem		= 0;
		private const int		cColValue		= 1;
		private const int		cColResponse	= 2;

		private ListView		lvCommands;
		private ColumnHeader	colItem;
		private ColumnHeader	colValue;
		private ColumnHeader	colResponse;
		private Button			cmdSend;

		private IFunctionArgument[]	m_Args = null;
		private ICommunication		m_Communication = null;
		/// <summary>
		/// Item names awaiting a response; ArrayList.Remove drops one entry per response, so an
		/// item listed twice needs two responses.
		/// </summary>
		private ArrayList			m_Pending = new ArrayList();
		private bool				m_Failed = false;
		#endregion

		public event UpdateDataEventHandler updateDataEvent;

		#region constructor
		public ctl_SendCommands( IFunctionArgument[] a_args, IAppEnvironment a_env )
		{
			InitializeComponent();
			UpdateDataToExternalControl( a_args, a_env );
		}
		#endregion

		#region sending
		/// <summary>
		/// Sends the commands of all arguments
		/// </summary>
		private bool SendCommands()
		{
			if ( m_Communication == null || m_Args == null )
				return false;

			m_Failed = false;
			// Late responses to items of an earlier round that are not sent again are then ignored
			// by ItemResponded.
			m_Pending.Clear();
			foreach ( IFunctionArgument arg in m_Args )
			{
				string item = arg.CommunicationItem;
				if ( item == null || item == string.Empty )
					continue;

				m_Pending.Add( item );
				// Clears the response column but keeps the shown value while waiting.
				SetResponse( item, null, string.Empty );
				if ( IsWrite( arg ) )
					m_Communication.writeAsync( item, arg.Value );
				else
					m_Communication.readAsync( item );
			}
			return m_Pending.Count > 0;
		}

		private static bool IsWrite( IFunctionArgument arg )
		{
			// Both flags are required: a writeable but unmodified parameter is read.
			TParameterFlags write = TParameterFlags.pfWriteable | TParameterFlags.pfModified;
			return ( arg.ParameterFlags & write ) == write;
		}

		private void ItemResponded( ICommunicationItemEventArgs a_args, string value, bool failed )
		{
			// Responses not asked for in the current round are dropped.
			if ( !m_Pending.Contains( a_args.Item ) )
				return;

			m_Pending.Remove( a_args.Item );
			m_Failed |= failed;

			int[] codes = a_args.ResponseCode;
			// Codes {3} with text "X" give "3 X"; no codes give "0".
			string response = ( codes != null && codes.Length > 0 ) ? codes[0].ToString() : "0";
			if ( a_args.ResponseCodeText != null && a_args.ResponseCodeText != string.Empty )
				response += " " + a_args.ResponseCodeText;
			SetResponse( a_args.Item, value, response );

			// Fires only on the response that empties the list.
			if ( m_Pending.Count == 0 && updateDataEvent != null )
				updateDataEvent( this, EventArgs.Empty );
		}

		private void SetResponse( string item, string value, string response )
		{
			foreach ( ListViewItem row in lvCommands.Items )
			{
				if ( row.Text != item )
					continue;
				// A null value, as for writes and errors, leaves the value column as it is.
				if ( value != null )
					row.SubItems[cColValue].Text = value;
				row.SubItems[cColResponse].Text = response;
			}
		}

		private void Communication_ReadAsyncEvent( IReadItemEventArgs a_args )
		{
			// Every argument bound to the item takes the read value, even when the item is not
			// pending.
			foreach ( IFunctionArgument arg in m_Args )
			{
				if ( arg.CommunicationItem == a_args.Item )
					arg.Value = a_args.Value;
			}
			ItemResponded( a_args, a_args.Value, false );
		}

		private void Communication_WriteAsyncEvent( ICommunicationItemEventArgs a_args )
		{
			ItemResponded( a_args, null, false );
		}

		private void Communication_ErrorAsyncEvent( ICommunicationItemEventArgs a_args )
		{
			ItemResponded( a_args, null, true );
		}

		private void SetCommunication( ICommunication communication )
		{
			// Returns early for the same instance, so handlers are never attached twice.
			if ( m_Communication == communication )
				return;

			if ( m_Communication != null )
			{
				m_Communication.ReadAsyncEvent -= new ReadResultEventHandler( Communication_ReadAsyncEvent );
				m_Communication.WriteAsyncEvent -= new CommunicationResultEventHandler( Communication_WriteAsyncEvent );
				m_Communication.ErrorAsyncEvent -= new CommunicationResultEventHandler( Communication_ErrorAsyncEvent );
			}
			m_Communication = communication;
			if ( m_Communication != null )
			{
				m_Communication.ReadAsyncEvent += new ReadResultEventHandler( Communication_ReadAsyncEvent );
				m_Communication.WriteAsyncEvent += new CommunicationResultEventHandler( Communication_WriteAsyncEvent );
				m_Communication.ErrorAsyncEvent += new CommunicationResultEventHandler( Communication_ErrorAsyncEvent );
			}
		}
		#endregion

		#region IStaticCall
		/// <summary>
		/// Sends the commands and waits for their responses
		/// </summary>
		public bool Execute()
		{
			if ( !SendCommands() )
				return false;

			DateTime end = DateTime.Now.AddMilliseconds( cTimeout );
			// Polls every 10 ms, letting DoEvents process messages while waiting.
			while ( m_Pending.Count > 0 && DateTime.Now < end )
			{
				Application.DoEvents();
				Thread.Sleep( 10 );
			}
			// True only when every item answered within the timeout and none with an error.
			return m_Pending.Count == 0 && !m_Failed;
		}
		#endregion

		#region IExternGUIControl
		public Control ExternControl
		{
			get { return this; }
		}

		public bool Locked
		{
			get { return false; }
		}

		public bool Close()
		{
			// Detaches the handlers before disposing.
			SetCommunication( null );
			Dispose();
			return true;
		}

		public void SetLanguage( string a_strLanguage )
		{
		}

		public void UpdateDataFromExternalControl( IFunctionArgument[] a_parameters, IAppEnvironment a_env )
		{
			// Copies values back by index, up to the shorter of the two arrays.
			for ( int i = 0; i < a_parameters.Length && i < m_Args.Length; i++ )
				a_parameters[i].Value = m_Args[i].Value;
		}

		public void UpdateDataToExternalControl( IFunctionArgument[] a_parameters, IAppEnvironment a_env )
		{
			m_Args = a_parameters;
			SetCommunication( a_env.Communication );

			lvCommands.Items.Clear();
			foreach ( IFunctionArgument arg in m_Args )
			{
				// An argument without an item gets no row and is never sent.
				if ( arg.CommunicationItem == null || arg.CommunicationItem == string.Empty )
					continue;
				ListViewItem row = new ListViewItem( new string[] { arg.CommunicationItem, arg.Value, string.Empty } );
				lvCommands.Items.Add( row );
			}
		}
		#endregion

		#region UI
		private void cmdSend_Click( object sender, EventArgs e )
		{
			SendCommands();
		}

		private void InitializeComponent()
		{
			this.lvCommands = new System.Windows.Forms.ListView();
			this.colItem = new System.Windows.Forms.ColumnHeader();
			this.colValue = new System.Windows.Forms.ColumnHeader();
			this.colResponse = new System.Windows.Forms.ColumnHeader();
			this.cmdSend = new System.Windows.Forms.Button();
			this.SuspendLayout();
			// 
			// lvCommands
			// 
			this.lvCommands.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom
				| System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
			this.lvCommands.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] { this.colItem, this.colValue, this.colResponse });
			this.lvCommands.FullRowSelect = true;
			this.lvCommands.Location = new System.Drawing.Point(8, 8);
			this.lvCommands.Name = "lvCommands";
			this.lvCommands.Size = new System.Drawing.Size(392, 144);
			this.lvCommands.TabIndex = 0;
			this.lvCommands.View = System.Windows.Forms.View.Details;
			this.colItem.Text = "Item";
			this.colItem.Width = 160;
			this.colValue.Text = "Value";
			this.colValue.Width = 100;
			this.colResponse.Text = "Response";
			this.colResponse.Width = 120;
			// 
			// cmdSend
			// 
			this.cmdSend.Anchor = System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right;
			this.cmdSend.Location = new System.Drawing.Point(320, 160);
			this.cmdSend.Name = "cmdSend";
			this.cmdSend.Size = new System.Drawing.Size(80, 24);
			this.cmdSend.TabIndex = 1;
			this.cmdSend.Text = "Send";
			this.cmdSend.Click += new System.EventHandler(this.cmdSend_Click);
			// 
			// ctl_SendCommands
			// 
			this.Controls.Add(this.lvCommands);
			this.Controls.Add(this.cmdSend);
			this.Name = "ctl_SendCommands";
			this.Size = new System.Drawing.Size(408, 192);
			this.ResumeLayout(false);
		}
		#endregion
	}
}
