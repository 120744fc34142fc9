/*
 * Mirrors a transaction server's tags and also serves operation requests. Named function calls go
 * through a table of static delegates. Tag reads and writes resolve each operation tag to a
 * process tag and pass it to the base synchronous calls. Each result goes through OperationResult,
 * which turns a pending cancel into an exception. Completed communication orders record their
 * error code and device status. Read responses not registered for synchronizing are converted into
 * write orders and submitted. Dialog orders are skipped by both handlers.
 */
using System;
using System.Collections;
using LANTAVIA.Libraries.Core;
using LANTAVIA.Libraries.ProcessModel;
using LANTAVIA.Libraries.EventLog;

namespace RENLENIX.PrivateFunction.Mirror
{
	/// <summary>
	/// Summary description for CMirror.
	/// </summary>
	public class CMirror : LANTAVIA.Libraries.ProcessModel.CProcessMirror, 
		IProcessOperationProvider
	{
		/// <summary>
		/// SetTransValidate casts its raw integer argument to this type, so 0 gives Never, 1 Once
		/// and 2 Always.
		/// </summary>
		public enum eValidateTrans
		{
			Never = 0,
			Once,
			Always
		}

		/// <summary>
		/// This table is shared by every instance, and each constructor replaces it with a new
		/// table holding the same two entries. The delegates are static and receive the mirror as a
		/// parameter, so a call acts on the mirror that dispatched it, not on the one that built
		/// the table.
		/// </summary>
		private static Hashtable m_FuncTable = null;
		private delegate CVariantValue CallFunctionDelegate( CMirror mirror, IOperationArgument[] functionArgs, IProcessOperationTag[] setTags, IProcessOperationTag[] getTags );
		/// <summary>
		/// Needs at least one argument; its integer value is the wait passed on to the exchange
		/// provider. The call always returns an empty value.
		/// </summary>
		private static CVariantValue TriggerExchange( CMirror mirror, IOperationArgument[] functionArgs, IProcessOperationTag[] setTags, IProcessOperationTag[] getTags )
		{
			int wait = 0;
			functionArgs[0].Value.GetValue( ref wait );
			mirror.TriggerExchange( wait );
			return CVariantValue.Empty;
		}

		private static CVariantValue SetTransValidate( CMirror mirror, IOperationArgument[] functionArgs, IProcessOperationTag[] setTags, IProcessOperationTag[] getTags )
		{
			int validate = 0;
			functionArgs[0].Value.GetValue( ref validate );
			mirror.m_ValidateTrans = (eValidateTrans)validate;
			return CVariantValue.Empty;
		}

		// trigger exchange provider
		private IMirrorExchange m_Exchange = null;

		// transaction validation
		private eValidateTrans m_ValidateTrans = eValidateTrans.Always;

		// error state 
		private CProcessTagErrorCode m_LastErrorCode = CProcessTagErrorCode.SuccessCode;
		/// <summary>
		/// Set only in OrderCompleted from communication orders and exposed through
		/// IProcessOperationProvider.DeviceStatus.
		/// </summary>
		private CProcessTagErrorCode m_DeviceStatus = CProcessTagErrorCode.SuccessCode;

		// break operation indicator
		private bool m_Break = false;

		public CMirror( CTransServer server, IMirrorExchange exchange ) : base( server )
		{
			m_Exchange = exchange;

			m_FuncTable = new Hashtable();
			m_FuncTable.Add( "TriggerExchange", new CallFunctionDelegate( CMirror.TriggerExchange ) );
			m_FuncTable.Add( "SetTransValidate", new CallFunctionDelegate( SetTransValidate ) );
		}

		/// <summary>
		/// The clone shares the source's exchange provider. m_ValidateTrans is not copied, so the
		/// clone starts with Always.
		/// </summary>
		public CMirror( CMirror mirror, IProcessTransProvider provider ) : base( provider )
		{
			m_Exchange = mirror.m_Exchange;

			m_FuncTable = new Hashtable();
			m_FuncTable.Add( "TriggerExchange", new CallFunctionDelegate( CMirror.TriggerExchange ) );
			m_FuncTable.Add( "SetTransValidate", new CallFunctionDelegate( SetTransValidate ) );
		}

		#region Base Methods
		/// <summary>
		/// Write orders return false at once. A read order is converted to a write and marked
		/// submitted before the provider gets it, and the result is the provider's. A failed
		/// conversion returns false without submitting.
		/// </summary>
		protected bool Synchronize( CProcessOrder order )
		{
			if ( order.IsWrite )
			{
				// order has just to be notfied if completed
				// no other futher processes to do
				return false;
			}

			if ( !order.ConvertToWrite( true ) )
			{
				return false;
			}

			order.SetSubmitted();
			return m_Provider.WriteProcessOrder( order );	
		}

		/// <summary>
		/// The exact type test means a class derived from CDialogOrder does not match. Only orders
		/// that TryCast accepts as communication orders update the error state.
		/// </summary>
		protected override void OrderCompleted(CProcessOrder order)
		{
			if ( order.GetType() == typeof( CDialogOrder ) )
			{
				// not handle this here
				return;
			}

			base.OrderCompleted (order);

			CCommunicationOrder commOrder = CCommunicationOrder.TryCast( order );
			if ( commOrder == null )
			{
				return;
			}

			// set some communication stuff to detect communication error
			m_LastErrorCode = commOrder.ErrorCode;
			m_DeviceStatus = commOrder.DeviceStatus;
		}

		/// <summary>
		/// Only read orders that are not registered for synchronizing reach Synchronize; its result
		/// is discarded.
		/// </summary>
		protected override void ResponseOrder(CProcessOrder order)
		{
			if ( order.GetType() == typeof( CDialogOrder ) )
			{
				// not handle this here
				return;
			}

			if ( order.IsSyncRegistered || !order.IsRead )
			{
				// order is waiting for read synchronizing (normal read processing)
				// or not interested in ( write operation indicates not have to be handled )
				return;
			}

			Synchronize( order );
		}

		protected override LANTAVIA.Libraries.ProcessModel.CProcessBlock CreateBlock()
		{
			return new CBlock();
		}

		protected override LANTAVIA.Libraries.ProcessModel.CProcessGroup CreateGroup()
		{
			return new CGroup();
		}

		#endregion

		#region ICommStateProvider Members
		/// <summary>
		/// Always reports success.
		/// </summary>
		public bool OpenCommunication()
		{
			ReadServerTransId( null );
			return true;
		}

		public void CloseCommunication()
		{
			ClearServerTransId();
		}

		#endregion

		public eValidateTrans ValidateTrans
		{
			get
			{
				return m_ValidateTrans;
			}
			set
			{
				m_ValidateTrans = value;
			}
		}

		/// <summary>
		/// Each block is cast to CBlock, which holds because CreateBlock is the only block factory
		/// here.
		/// </summary>
		public void Exchange( CModelBase modelBase )
		{
			for ( int i=0; i<Blocks.Count; i++ )
			{
				CBlock block = (CBlock)Blocks[i];
				block.Exchange( modelBase );
			}
		}

		/// <summary>
		/// Does nothing when no exchange provider was given.
		/// </summary>
		public void TriggerExchange( int wait )
		{
			if ( m_Exchange != null )
			{
				m_Exchange.Trigger( wait );
			}
		}

		public CBlock FunctionBlock
		{
			get
			{
				return (CBlock)GetBlock( CModelBase.cFunctionKey );
			}
		}

		public CProcessTagErrorCode LastErrorCode
		{
			get
			{
				return m_LastErrorCode;
			}
		}

		#region ICloneable Members

		public override CProcessMirror Clone( IProcessTransProvider transProvider, ICloneProvider cloneProvider )
		{
			return new CMirror( this, transProvider );
		}

		#endregion

		/// <summary>
		/// The break flag is read and cleared first, so one cancel affects only the next result.
		/// When it was set, this throws with NoAction whatever res is.
		/// </summary>
		private eOperationResult OperationResult( bool res )
		{
			bool br = m_Break;
			m_Break = false;

			if ( br )
			{
				throw new CProcessOperationException( eDialogAction.NoAction );
			}

			if ( !res )
			{
				return eOperationResult.Error;
			}

			return eOperationResult.Ok;
		}

		#region IProcessOperationProvider Members

		CVariantValue IProcessOperationProvider.CallFunction( IOperationArgument functionId, IOperationArgument[] functionArgs, 
			IProcessOperationTag[] setTags, IProcessOperationTag[] getTags )
		{
			// An unknown id returns an empty value instead of an error. Private functions have no
			// return value because their communication is outgoing only.
			string fId = functionId.Value.ToString();
			if ( !m_FuncTable.Contains( fId ) )
			{
				// by default handle unknown functions ok any function that return CVariantValue empty has to be
				// valid function private functions do not have return value because of outgoing only communication
				return CVariantValue.Empty;
			}

			CallFunctionDelegate func = (CallFunctionDelegate)m_FuncTable[fId];
			CVariantValue returnValue = func( this, functionArgs, setTags, getTags );
			return returnValue;
		}

		/// <summary>
		/// A tag that is not cached is looked up by key and name. The tag found is stored back on
		/// readTag so later calls skip the lookup. The value is assigned only when the read
		/// succeeds.
		/// </summary>
		eOperationResult IProcessOperationProvider.ReadTagDirect( IProcessOperationTag readTag )
		{
			CProcessTag tag = readTag.Tag;
			if ( tag == null )
			{
				tag = GetTag( readTag.Key, readTag.Name );
			}

			if ( tag == null )
			{
				return eOperationResult.Error;
			}

			readTag.Tag = tag;
			CProcessValue value = null;
			bool res = base.ReadTagDirect( tag, ref value );
			if ( res )
			{
				readTag.Value = value;
			}

			return OperationResult( res );
		}

		eOperationResult IProcessOperationProvider.ReadTags( IProcessOperationTag[] readTags, object[] transArgs )
		{
			CProcessTagList tagList = GetTagListFromOperationTags( readTags );
			// Returns an error when no tag resolved or when fewer tags resolved than were
			// requested, so a partial list is never read.
			if ( tagList.Count == 0 ||
				tagList.Count != readTags.Length )
			{
				return eOperationResult.Error;
			}

			// SyncReadTagList signals failure with -1.
			return OperationResult( base.SyncReadTagList( tagList, null, transArgs ) != -1 );
		}

		eOperationResult IProcessOperationProvider.WriteTagDirect( IProcessOperationTag writeTag )
		{
			CProcessTag tag = writeTag.Tag;
			if ( tag == null )
			{
				tag = GetTag( writeTag.Key, writeTag.Name );
			}

			if ( tag == null )
			{
				return eOperationResult.Error;
			}

			writeTag.Tag = tag;

			// An empty value is replaced by the tag's current value, so the write resends what the
			// tag already holds.
			if ( writeTag.Value.IsEmpty )
			{
				// use default value if empty
				writeTag.Value = tag.Value;
			}

			return OperationResult( base.WriteTagDirect( tag, writeTag.Value ) );
		}

		eOperationResult IProcessOperationProvider.WriteTags( IProcessOperationTag[] writeTags )
		{
			CProcessTagList tagList = GetTagListFromOperationTags( writeTags );
			if ( tagList.Count == 0 ||
				tagList.Count != writeTags.Length )
			{
				return eOperationResult.Error;
			}

			// Entries are paired by index, which relies on tagList keeping the order of writeTags.
			// Empty values leave the tag's value unchanged, and the first failed conversion aborts
			// before anything is written.
			for ( int i=0; i<writeTags.Length; i++ )
			{
				if ( !writeTags[i].Value.IsEmpty )
				{
					CProcessTag tag = tagList[i];
					CProcessValue procVal = null;
					if ( CProcessOperation.ConvertValue( writeTags[i], tag.DataType, ref procVal ) == CVariantValue.eConvertValue.ConvertFailed )
					{
						return eOperationResult.Error;
					}
					tagList[i].Value = procVal;
				}
			}

			return OperationResult( base.SyncWriteTagList( tagList, null, null ) != -1 );
		}

		CProcessTagErrorCode IProcessOperationProvider.LastErrorCode
		{
			get
			{
				return m_LastErrorCode;
			}
		}

		CProcessTagErrorCode IProcessOperationProvider.DeviceStatus
		{
			get
			{
				return m_DeviceStatus;
			}
		}

		bool IProcessOperationProvider.IsConnected
		{
			get
			{
				// Counts as connected only in the csConnected state.
				return m_Provider.ConnectState == (int)CTransServer.eCommState.csConnected;
			}
		}

		/// <summary>
		/// The flag is set before cancelling, so the next OperationResult throws even if the
		/// provider's cancel fails.
		/// </summary>
		bool IProcessOperationProvider.CancelTransaction()
		{
			m_Break = true;
			return m_Provider.CancelTransaction( string.Empty );
		}

		#endregion
	}
}
