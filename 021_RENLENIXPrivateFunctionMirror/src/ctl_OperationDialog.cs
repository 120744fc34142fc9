using System;
using System.Collections;
using System.ComponentModel;
using System.Drawing;
using System.Timers;
using MIDETRA.DTM.PrivateFunctions;
using LANTAVIA.Libraries.Core;
using LANTAVIA.Libraries.ProcessModel;
using LANTAVIA.Libraries.EventLog;
using LANTAVIA.Libraries.IpcNet;

namespace RENLENIX.PrivateFunction.Mirror
{
	/// <summary>
	/// Summary description for ctl_OperationDialog.
	/// </summary>
	public abstract class ctl_OperationDialog : ctl_PrivateFunctionMirror, IProcessDialogProvider
	{
		protected struct FuncTableItem
		{
			public FuncTableItem( BeforeFunctionDelegate beforeFunction, AfterFunctionDelegate afterFunction )
			{
				this.beforeFunction = beforeFunction;
				this.afterFunction = afterFunction;
			}

			public BeforeFunctionDelegate beforeFunction;
			public AfterFunctionDelegate afterFunction;
		}

		// function table
		protected static Hashtable m_FuncTable = null;

		protected delegate eDialogAction DialogDelegate( string caption, string text, IOperationArgument functionId, IOperationArgument[] functionArgs, IProcessDialogTag[] setTags, int timeOut, eDialogAction actionMask );
		protected delegate eDialogAction BeforeFunctionDelegate( ctl_OperationDialog control, IOperationArgument[] functionArgs, IProcessDialogTag[] setTags );
		protected delegate void AfterFunctionDelegate( ctl_OperationDialog control, IOperationArgument[] functionArgs );
		protected delegate void UpdateFunctionDelegate( eDialogAction actionMask );

		System.Timers.Timer m_Timer = null;

		CTransServSynchronizeThread m_SyncThread = null;

		// process dialog tags
		CProcessTagList m_DefaultList = null;

		// notification
		CProcessOrder.ProcessCallbackDelegate m_pCallback = null;

		UpdateFunctionDelegate m_pUpdate = null;

		// current data set
		protected CDialogOrder m_CurrentOrder = null;
		protected string m_CurrentFunction = string.Empty;
		protected IOperationArgument[] m_CurrentFunctionArgs = null;
		protected IProcessDialogTag[] m_CurrentTags = null;

		protected ctl_OperationDialog()
		{
			InitializeComponent();
		}

		protected abstract CProcessOperation Operation
		{
			get;
		}

		private eDialogAction OnBeforeDialog( string functionId, IOperationArgument[] functionArgs, IProcessDialogTag[] setTags )
		{
			if ( !m_FuncTable.Contains( functionId ) )
			{
				return eDialogAction.NoAction;
			}

			this.m_CurrentFunction = functionId;
			this.m_CurrentFunctionArgs = functionArgs;
			this.m_CurrentTags = setTags;

			return ((FuncTableItem)m_FuncTable[functionId]).beforeFunction( this, functionArgs, setTags );
		}

		private void OnAfterDialog( string functionId, IOperationArgument[] functionArgs )
		{
			if ( !m_FuncTable.Contains( functionId ) )
			{
				return;
			}

			this.m_CurrentFunction = string.Empty;
			this.m_CurrentFunctionArgs = null;
			this.m_CurrentTags = null;

			((FuncTableItem)m_FuncTable[functionId]).afterFunction( this, functionArgs );
		}

		private CProcessOrder.eState OnProcessOrder( CProcessOrder prcOrder, CProcessOrder.ProcessCallbackDelegate pCallback )
		{
			if ( m_Timer.Enabled )
			{
				m_Timer.Start();
			}

			this.m_CurrentOrder = (CDialogOrder)prcOrder;
			this.m_pCallback = pCallback;
			prcOrder.SetJustProcessed();
			return CProcessOrder.eState.ActiveProcessed;
		}

		private void Timer_Elapsed(object sender, ElapsedEventArgs e)
		{
			OnFunctionCompleted( eDialogAction.TimeElapsed );
		}

		protected CProcessTagErrorCode LastErrorCode
		{
			get
			{
				CMirror mirror = (CMirror)m_TransServer.Mirror;
				return mirror.LastErrorCode;
			}
		}

		/// <summary>
		/// overwrite for to your needs
		/// </summary>
		/// <param name="function">function to check</param>
		/// <returns>Ok to go on, any other action to abort</returns>
		protected virtual eDialogAction CheckConcurrent( string function, eDialogAction actionMask )
		{
			return eDialogAction.Ok;
		}

		protected virtual void OnFunctionCompleted( eDialogAction action )
		{
			if ( m_Timer != null )
			{
				m_Timer.Stop();
				m_Timer.Enabled = false;
			}

			if ( m_pCallback == null )
			{
				return;
			}

			CDialogOrder order = m_CurrentOrder;
			CProcessOrder.ProcessCallbackDelegate callback = m_pCallback;
			m_pCallback = null;
			
			try
			{
				string functionId = order.FunctionId;
				IOperationArgument[] args = order.FunctionArgs;

				order.Action = action;

				if ( action != eDialogAction.UpdateTags )
				{
					// invoke close to reset variables at const function call
					OnAfterDialog( functionId, args );
					EndDialog( string.Empty, string.Empty );
				}

				CProcessMirror mirror = m_TransServer.Mirror;
				mirror.GetValuesWait(order);

				if ( callback == null )
				{
					return;
				}
			} 
			catch ( Exception ex )
			{
				CTraceLog.TraceErrorExceptionCC( null, ex );
			}

			if ( action == eDialogAction.NoAction )
			{
				m_TransServer.CancelProcessOrder( order, callback );
			}
			else
			{
				order.SetProcSucceeded();
				callback( order );
			}			
		}

		/// <summary>
		/// show dialog command
		/// intented to show to user to monitor important thinks at his time
		/// </summary>
		/// <param name="caption">form caption</param>
		/// <param name="text">dialog text</param>
		/// <param name="functionId">unique identifier</param>
		/// <param name="functionArgs">function's arguments</param>
		/// <param name="timeout">show timeout 0 for infinite ( user has to break it )</param>
		/// <param name="actionMask">handling action on timeout</param>
		/// <returns>action state</returns>
		protected virtual eDialogAction ShowDialog( string caption, string text, IOperationArgument functionId, 
			IOperationArgument[] functionArgs, IProcessDialogTag[] setTags, int timeOut, eDialogAction actionMask )
		{
			// check concurrent operarions
			string fId = functionId.Value.ToString();
			eDialogAction res = CheckConcurrent( fId, actionMask );
			if ( res != eDialogAction.Ok )
			{
				return eDialogAction.ErrorFlag | res;
			}

			// process dialog
			res = OnBeforeDialog( fId, functionArgs, setTags );
			if ( res == eDialogAction.Ok )
			{
				OnAfterDialog( fId, functionArgs );
				EndDialog( string.Empty, string.Empty );
			}
			else if ( res == eDialogAction.ErrorFlag )
			{
				// close with error -> map to general error
				return eDialogAction.Ok;
			}
			else
			{
				// start the timer for actions
				m_Timer.Enabled = timeOut > 0;

				if ( m_Timer.Enabled )
				{
					m_Timer.Interval = timeOut;
				}
			}

			return res;
		}

		protected virtual void EndDialog( string caption, string text )
		{
		}

		/// <summary>
		/// handle main initialization
		/// </summary>
		/// <param name="a_args">arguments</param>
		/// <param name="a_env">environment</param>
		/// <returns>true ok, false error</returns>
		protected override bool Initialize(MIDETRA.DTM.PrivateFunctions.IFunctionArgument[] a_args, MIDETRA.DTM.PrivateFunctions.IAppEnvironment a_env)
		{
			try
			{
				if ( !base.Initialize( a_args, a_env ) )
				{
					return false;
				}

				if ( m_TransServer == null )
				{
					return false;
				}

				CreateControl();
				m_SyncThread = new CTransServSynchronizeThread( this );

				CMirror mirror = (CMirror)m_TransServer.Mirror;
				m_TransServer.CreateProcessOrderQueue( 2, typeof( CDialogOrder ), mirror.MaxTransId.MirrorId );

				CBlock block = mirror.FunctionBlock;
				m_DefaultList = new CProcessTagList();
				m_DefaultList.Alloc( 1 );
				m_DefaultList.Add( block.Tags[0] );

				// this is needed to handle timeout
				m_Timer = new System.Timers.Timer();
				m_Timer.SynchronizingObject = this;
				m_Timer.Elapsed += new ElapsedEventHandler(Timer_Elapsed);
				return true;
			}
			catch ( Exception exc )
			{
				CTraceLog.TraceErrorExceptionCC( null, exc );
				return false;
			}
		}

		protected override void UpdateLanguage( bool showInfoMsgBox )
		{
			if ( m_CurrentFunction != string.Empty && m_LanguageTable != null )
			{
				OnBeforeDialog( m_CurrentFunction, m_CurrentFunctionArgs, m_CurrentTags );
			}
		}

		public override void UpdateDataToExternalControl(IFunctionArgument[] a_parameters, IAppEnvironment a_env)
		{
			base.UpdateDataToExternalControl (a_parameters, a_env);

			if ( m_pUpdate != null )
			{
				m_pUpdate( eDialogAction.UpdateTags );
			}
		}

		public override bool Close()
		{
			if ( !CancelDialog() )
			{
				return false;
			}

			return base.Close();
		}

		#region IDialogProvider Members

		/// <summary>
		/// execute command intended to perform at not active screen
		/// </summary>
		/// <param name="caption">form caption</param>
		/// <param name="text">dialog text</param>
		/// <param name="functionId">command identifier</param>
		/// <param name="functionArgs">function's arguments</param>
		/// <param name="setTags">tags handled as argument before operation</param>
		/// <param name="retValue">return value</param>
		/// <param name="getTags">returned values</param>
		/// <param name="timeout">execution timeout 0 for infinite ( user has to break it )</param>
		/// <param name="actionMask">handling action on timeout</param>
		/// <returns>operation state</returns>
		public eDialogAction ShowDialog( string caption, string text, IOperationArgument functionId, IOperationArgument[] functionArgs, 
			ref CVariantValue retValue, IProcessDialogTag[] setTags, IProcessOperationTag[] getTags, int timeOut, eDialogAction actionMask )
		{
			object[] transArgs = new object[] { caption, text, functionId, functionArgs, setTags, timeOut, actionMask };
			eDialogAction res = (eDialogAction)m_SyncThread.SyncInvoke( new DialogDelegate( this.ShowDialog ), transArgs, eDialogAction.Error );
			if ( res == eDialogAction.Error || res == eDialogAction.NoAction )
			{
				return res;
			}
			else if ( actionMask == eDialogAction.Ok || res == eDialogAction.Ok )
			{
				// do not wait for processing and return immediately
				return eDialogAction.ActionBreak;
			}
			else if ( (res & eDialogAction.ErrorFlag) != 0 )
			{
				// error return general ok to tx level to ensure proper tx session 
				return res & ~eDialogAction.ErrorFlag;
			}

			// guiux may be closing and this object is 'protected' probably
			// because of hide so not read mirror
			if ( !m_SyncThread.LastInvoked )
			{
				return eDialogAction.NoAction;
			}

			m_TransServer.OnUserOperation();

			// not the same problem for mirror because this is not the case at using it 
			// so some arguments may be hided
			CMirror mirror = (CMirror)m_TransServer.Mirror;
			CProcessTagList tagList = mirror.GetTagListFromOperationTags( getTags );

			// if no tags given use default block status to indicate the end
			// of opertaion
			if ( tagList.Count == 0 )
			{
				tagList = m_DefaultList;
			}

			CProcessOrderClient client = new CProcessOrderClient( mirror.FunctionBlock, 
				typeof( CDialogOrder ), new CProcessOrder.DoTransDelegate( this.OnProcessOrder ) );
			if ( (actionMask & eDialogAction.UpdateTags) != 0 )
			{
				// prepare function to call at value update to update screen
				m_pUpdate = new UpdateFunctionDelegate( OnFunctionCompleted );
			}

			eDialogAction action = eDialogAction.Ok;
			do
			{
				mirror.SyncReadTagList( tagList, client, new object[] { functionId.Value.ToString(), functionArgs } );
				retValue = m_CurrentOrder.ReturnValue;
				action = m_CurrentOrder.Action;
				if ( action == eDialogAction.UpdateTags )
				{
					// wait until finished 
					res = (eDialogAction)m_SyncThread.SyncInvoke( new DialogDelegate( this.ShowDialog ), transArgs, eDialogAction.Error );
					if ( !m_SyncThread.LastInvoked )
					{
						return eDialogAction.NoAction;
					}

					if ( res == eDialogAction.Error || res == eDialogAction.NoAction )
					{
						return res;
					}
				}
			} while ( action == eDialogAction.UpdateTags );

			m_pUpdate = null;

			if ( action == eDialogAction.NoAction )
			{
				throw new CProcessOperationException( action );
			}

			return action;
		}

		public bool CancelDialog()
		{
			OnFunctionCompleted( eDialogAction.NoAction );
			Visible = false;
			return true;
		}

		#endregion

		#region Component Designer generated code
		/// <summary>Required designer variable.</summary>
		private System.ComponentModel.IContainer components = null;

		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			if( disposing && components != null )
				components.Dispose();
			base.Dispose( disposing );
		}
		#region Component Designer generated code

		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			// 
			// ctl_OperationDialog
			// 
			this.Name = "ctl_OperationDialog";
			this.Size = new System.Drawing.Size(408, 200);

		}
		#endregion
		#endregion
	}
}
