/*
 * Hosts the private function as a Windows Forms control that relays argument data between the host
 * and a CTransServer. Initialize starts the server with the host's arguments and opens
 * communication. UpdateDataFromExternalControl and UpdateDataToExternalControl then pass each new
 * argument array to the server, and Close stops it before the base class closes. Trigger can block
 * until the host calls UpdateDataToExternalControl, which sets the shared wait event. Lines passed
 * to WriteLine or WriteLines appear in a rich text panel that is hidden on load and resized with
 * the control.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using LANTAVIA.Libraries.Core;
using LANTAVIA.Libraries.IpcNet;
using LANTAVIA.Libraries.ProcessModel;
using RENLENIX.PrivateFunction.Core;
using MIDETRA.DTM.PrivateFunctions;


namespace RENLENIX.PrivateFunction.Mirror
{
	public class ctl_PrivateFunctionMirror : ctl_PrivateFunctionCore, ICompilerOutput, IMirrorExchange
	{
		#region private members
		/// <summary> Erforderliche Designervariable.</summary>
		private Container components = null;
		/// <summary>
		/// Stays null until Start succeeds in Initialize; the update, language and close paths skip
		/// the server while it is null.
		/// </summary>
		protected CTransServer m_TransServer = null;
		private CSyncEvent m_WaitEvent = null;
		/// <summary>
		/// Set by Trigger before it waits and cleared by UpdateDataToExternalControl after it
		/// signals, so the event is set only when a Trigger has armed it.
		/// </summary>
		private bool m_WaitFromBase = false;
		#endregion	
		#region constructors and destructor
		protected ctl_PrivateFunctionMirror()
		{
			InitializeComponent();
		}
		protected ctl_PrivateFunctionMirror(bool bAutoconnect) : base(bAutoconnect)
		{
			InitializeComponent();
		}
		#endregion		
		#region Component Designer generated code
		/// <summary> Bereinigen, alle verwendeten Ressourcen freigeben. </summary>
		protected override void Dispose( bool disposing )
		{
			try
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
			catch (Exception ex)
			{
				base.OutputException(ex);
			}
		}
		#endregion
		#region rich text box
		private void HideNotePanel()
		{
			this.txtNotePanel.Visible = false;
		}
		private void ShowNotePanel()
		{
			this.txtNotePanel.Visible = true;
		}

		#endregion
		#region protected members
		/// <summary>
		/// A connect state of 1 counts as connected.
		/// </summary>
		protected bool IsConnected{get { return m_TransServer.ConnectState == 1;}}
		/// <summary>
		/// Looks the argument ID up among the tags of the mirror's function block; null when there
		/// is no server, no mirror, or the tag is not a CParameter.
		/// </summary>
		protected CParameter GetParameter(string argID)
		{
			if (m_TransServer == null) return null;
			if (m_TransServer.Mirror == null) return null; 
			CMirror mirror = (CMirror)m_TransServer.Mirror;
			CProcessTag tag = mirror.FunctionBlock.Tags.GetTag(argID);
			if (!(tag is CParameter)) return null;
			return (CParameter)tag;
		}
		// we are living in an external interface
		protected override bool Initialize(IFunctionArgument[] a_args , IAppEnvironment a_env)
		{
			try
			{
				base.Initialize(a_args, a_env);
				// The new server is stored only if Start succeeds, so a failed start leaves
				// m_TransServer unchanged.
				CTransServer transServer = new CTransServer(this);
				bool ret = transServer.Start(a_args);
				if (ret)
				{
					m_TransServer = transServer;
					m_TransServer.SetLanguage(a_env.Language);
					// Read before opening communication so that a change can be reported through
					// OnConnectStateChanged.
					int connectState = m_TransServer.ConnectState;
					m_TransServer.OpenCommunication(a_env.Communication, a_args);
					if (connectState != m_TransServer.ConnectState)
						OnConnectStateChanged((CTransServer.eCommState)m_TransServer.ConnectState);
				}
				return ret;
			}
			catch(Exception ex)
			{
				// On an exception the stored server, if any, is stopped, the error is output and
				// false is returned.
				if (m_TransServer != null) m_TransServer.Stop();
				base.OutputException(ex);
			}
			return false;
		}
		protected virtual void OnConnectStateChanged(CTransServer.eCommState connectState)
		{
		
		}
		void IMirrorExchange.Trigger(int wait)
		{
			// A zero wait triggers without creating or touching the wait event.
			if (wait == 0)
			{
				TriggerExternal();
				return;
			}

			try
			{
				if (m_WaitEvent == null)
				{
					// Created on the first waiting call and reused afterwards.
					m_WaitEvent = new CSyncEvent();
					m_WaitEvent.Create();
				}
				// armed before the trigger: the host may answer while it takes the data
				m_WaitFromBase = true;
				m_WaitEvent.Reset();
				TriggerExternal();
				// Blocks until UpdateDataToExternalControl sets the event or the wait runs out.
				m_WaitEvent.Wait(wait);
			}
			catch(Exception)
			{
				// Clearing the flag keeps a later update from signalling a wait that is no longer
				// pending.
				m_WaitFromBase = false;
			}
		}
		#endregion
		#region ICompilerOutput
		public void WriteLine(string line)
		{
			WriteLines(new string[] {line});
		}
		public void WriteLines(string[] lines)
		{
			// The panel is made visible first, and its text is replaced, not appended.
			ShowNotePanel();
			this.txtNotePanel.Lines = lines;
		}
		#endregion
		#region CParameterCoreCtrl
		public override bool Close()
		{
			try
			{
				if (m_TransServer != null)
				{
					// If the server does not stop, the base close is skipped and false is
					// returned.
					if (!m_TransServer.Stop()) 
						return false;
				}
				return base.Close();
			}
			catch(Exception ex)
			{
				base.OutputException(ex);
			}
			return false;
		}
		public override void SetLanguage(string a_strLanguage)
		{
			try
			{
				// The server gets the new language before the base class does.
				if (m_TransServer != null) m_TransServer.SetLanguage(a_strLanguage);
				base.SetLanguage(a_strLanguage);
			}
			catch(Exception ex)
			{
				base.OutputException(ex);
			}
		}

		/// <param name="a_parameters">Represents the parameter of the HMI Control. It is a filled array(0 to List.count -1). An entry in the list inserted in the Process Block.</param>
		/// <param name="a_env">Represents teh Environment of host application</param>
		public override void UpdateDataFromExternalControl(IFunctionArgument[] a_parameters , IAppEnvironment a_env)
		{
			try
			{
				base.UpdateDataFromExternalControl(a_parameters, a_env);
				if (m_TransServer == null) return;
				// Passes true as the second argument here, against false in
				// UpdateDataToExternalControl.
				m_TransServer.Exchange(a_parameters, true);
			}
			catch(Exception ex)
			{
				base.OutputException(ex);
			}
		}


		/// <param name="a_parameters">Represents the parameter of the HMI Control. It is a filled array(0 to List.count -1). An entry in the list inserted in the Process Block.</param>
		/// <param name="a_env">Represents teh Environment of host application</param>
		public override void UpdateDataToExternalControl(IFunctionArgument[] a_parameters , IAppEnvironment a_env)
		{
			try
			{
				base.UpdateDataToExternalControl(a_parameters, a_env);
				if (m_TransServer == null) return;
				int connectState = m_TransServer.ConnectState;
				// Communication settings are reapplied on each update, and a connect state change
				// is reported before the exchange.
				m_TransServer.SetCommunication(a_env.Communication, a_parameters);

				if (connectState != m_TransServer.ConnectState)
					OnConnectStateChanged((CTransServer.eCommState)m_TransServer.ConnectState);
					
				m_TransServer.Exchange(a_parameters, false);

				// set event of HMI Control called by OnExecute
				if (m_WaitFromBase && m_WaitEvent != null)
				{
					try
					{
						// Errors from setting the event are ignored so that the flag is still
						// cleared.
						m_WaitEvent.Set();
					}
					catch(Exception)
					{
					}
					m_WaitFromBase = false;
				}
			}
			catch(Exception ex)
			{
				base.OutputException(ex);
			}
		}


		public override Control ExternControl
		{
			get { return this; }
		}

		#endregion

		private void ctl_PrivateFunctionMirror_Load(object sender, System.EventArgs e)
		{
			// The panel starts hidden and is shown by the first line written to it.
			HideNotePanel();
		}

		private System.Windows.Forms.RichTextBox txtNotePanel;

		private void InitializeComponent()
		{
			this.txtNotePanel = new System.Windows.Forms.RichTextBox();
			this.SuspendLayout();
			// 
			// txtNotePanel
			// 
			this.txtNotePanel.Location = new System.Drawing.Point(8, 8);
			this.txtNotePanel.Name = "txtNotePanel";
			this.txtNotePanel.Size = new System.Drawing.Size(136, 80);
			this.txtNotePanel.TabIndex = 0;
			this.txtNotePanel.Text = "richTextBox1";
			this.Controls.Add(this.txtNotePanel);
			// 
			// ctl_PrivateFunctionMirror
			// 
			this.Name = "ctl_PrivateFunctionMirror";
			this.Load += new System.EventHandler(this.ctl_PrivateFunctionMirror_Load);
			this.Layout += new System.Windows.Forms.LayoutEventHandler(this.ctl_PrivateFunctionMirror_Layout);
			this.ResumeLayout(false);

		}
		private void ctl_PrivateFunctionMirror_Layout(object sender, System.Windows.Forms.LayoutEventArgs e)
		{
			if (this.txtNotePanel.Visible)
			{
				// The panel follows the control's Right and Bottom only while it is visible.
				this.txtNotePanel.Width = Right - 15;
				this.txtNotePanel.Height = Bottom - 20;
			}
		}
	}
}
