/*
 * Acts as the process model for the private function, tying one CModelContext to the factory
 * methods the process-model framework calls. Block descriptions, block data and block exchanges
 * are built around that same context, so they all see the same filtered argument list. Group
 * tables, group descriptions and block tables are created fresh and do not use it. The model
 * counts as open only when it has a context holding at least one argument.
 */
using System;
using LANTAVIA.Libraries.Core;
using LANTAVIA.Libraries.ProcessModel;
using MIDETRA.DTM.PrivateFunctions;


namespace RENLENIX.PrivateFunction.Mirror
{
	public class CModelBase : CProcessModelBase
	{
		#region public members
		public const string cPrivateFunction = "PrivateFunction";
		public const string cPrivateGroup = "PrivateGroup";
		public const string cPrivateBlock = "PrivateBlock";
		/// <summary>
		/// Built from the group and block names, with an empty third value.
		/// </summary>
		public static readonly CProcessKey cFunctionKey = new CProcessKey(cPrivateGroup, cPrivateBlock, String.Empty); 	
		#endregion
		#region private members
		private CModelContext m_Context;
		/// <summary>
		/// One block definition is kept and returned by every GetBlockDefinition call.
		/// </summary>
		private CDefaultBlockDef m_BlockDef = new CDefaultBlockDef();
		#endregion
		#region construction and destruction
		private CModelBase()
		{
		}
		public CModelBase(CModelContext context) : base()
		{
			m_Context = context;
		}			
		#endregion		
		#region CModelBase
		public IBlockExchange CreateBlockExchange()
		{
			return new CBlockExchange(m_Context);
		}
		public override string DataSource{get{return "DTM Private Functions";}}
		/// <summary>
		/// Nothing is loaded here; the result only reflects whether the context already holds
		/// arguments.
		/// </summary>
		public override bool Open()
		{
			return (m_Context != null && m_Context.ArgCount != 0);
		}
		public override bool IsOpen
		{
			get
			{
				return (m_Context != null && m_Context.ArgCount != 0);
			}
		}
		public override CProcessGroupTable GetGroupTable()
		{
			return new CGroupTable();
		}
		public override CProcessGroupDesc CreateGroupDesc()
		{
			return new CGroupDesc();
		}

		public override CProcessBlockDef GetBlockDefinition()
		{
			return m_BlockDef;
		}

		public override CProcessBlockTable CreateBlockTable()
		{
			return new CBlockTable();
		}

		public override CProcessBlockDesc CreateBlockDesc()
		{
			return new CBlockDesc(m_Context);
		}
		public override CProcessBlockData CreateBlockData()
		{
			return new CBlockData(m_Context);
		}
		#endregion
		#region IProcessModel

		public override bool IsSimulated{get{return false;}}

		public override bool UseAlarmSequence{get{return false;}}
		public override double ASRRate{get{return 1;}}
		public override Int16 MirrorRate{get{return 1;}}
		public override Int16 AlarmRate{get{return 1;}}
		#endregion
		#region private members
		#endregion
	}
}
