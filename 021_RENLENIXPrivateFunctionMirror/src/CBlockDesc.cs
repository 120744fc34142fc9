/*
 * Describes the private block's tags by reading them from the shared CModelContext. The tag count
 * is the context's filtered argument count and tag names are argument IDs. Each tag description
 * wraps one argument in a new CParameterDesc. The block has no aspects or events, so those members
 * return zero, empty or null.
 */
using System;
using LANTAVIA.Libraries.ProcessModel;
using MIDETRA.DTM.PrivateFunctions;



namespace RENLENIX.PrivateFunction.Mirror
{
	public class CBlockDesc : CProcessBlockDesc
	{		
		#region private members
		private string m_Type = String.Empty;
		private CModelContext m_Context = null;
		#endregion
		#region construction and destruction
		protected CBlockDesc()
		{
		}
		public CBlockDesc(CModelContext context)
		{
			m_Context = context;
		}
		#endregion		
		#region public members
		public override bool Open(string blockType)
		{
			m_Type = blockType;
			return true;
		}
		public override int TagCount
		{
			get
			{
				// Without a context the block reports no tags, which also makes the index checks
				// in GetTagName and GetTagDesc fail for every index.
				if (m_Context != null) return m_Context.ArgCount;
				return 0;
			}
		}
		
		public override string GetTagName(int index)
		{
			if (index < 0 || index >= TagCount) return String.Empty;
			return (m_Context.GetIdentifier(index));
		}
		public override CProcessTagDesc GetTagDesc(int index)
		{
			if (index < 0 || index >= TagCount) return null;
			
			// get argument
			IFunctionArgument arg = m_Context.GetArgument(index);	
			return new CParameterDesc(arg);
		}
		/// <summary>
		/// Looks the name up as an argument ID in the context; an unknown name gives null.
		/// </summary>
		public override CProcessTagDesc GetTagDesc(string name)
		{
			IFunctionArgument arg = m_Context.GetArgument(name);
			if (arg == null) return null;
			return new CParameterDesc(arg);
		}

		public override int AspectCount{get{return 0;}}
		public override string GetAspectName(int index)
		{
			return String.Empty;
		}
		public override CProcessAspectDesc GetAspectDesc(int index)
		{
			return null;
		}

		public override int EventCount{get{return 0;}}
		public override string GetEventName(int index)
		{
			return String.Empty;
		}
		public override CProcessAspectDesc GetEventDesc(int index)
		{
			return null;
		}
		#endregion
	}
}
