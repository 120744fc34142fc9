/*
 * Gives the exchange layer access to the private block: Select matches the block name, and
 * GetParameterExchange scans the context's arguments in order and wraps the first one whose ID
 * equals the name, or returns null when none does.
 */
using LANTAVIA.Libraries.Core;
using LANTAVIA.Libraries.ProcessModel;
using MIDETRA.DTM.PrivateFunctions;

namespace RENLENIX.PrivateFunction.Mirror
{
	public class CBlockExchange : IBlockExchange
	{
		#region private members
		private CModelContext m_Context = null;
		#endregion
		#region construction and destruction
		protected CBlockExchange()
		{
		}
		public CBlockExchange(CModelContext context)
		{
			m_Context = context;
		}
		#endregion		
		#region IBlockExchange
		public bool Select(CProcessKey blockKey)
		{
			return (blockKey.Name == CModelBase.cPrivateBlock);
		}
		public IParameterExchange GetParameterExchange(string name)
		{
			int cnt = m_Context.ArgCount;
			for (int i=0; i<cnt; i++)
			{
				string sName = m_Context.GetIdentifier(i);
				if (sName == name)
				{
					// A new wrapper is made on each call; the wrappers share the context and the
					// argument object.
					return new CParameterExchange(m_Context.GetArgument(i), m_Context);
				}
			}
			return null;
		}
		#endregion
	}
}
