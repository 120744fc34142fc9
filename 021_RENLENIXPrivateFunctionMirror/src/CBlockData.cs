/*
 * Answers for the private block of the model: Select accepts only keys named cPrivateBlock, Text
 * gives the private function name, and CreateTagData hands back the one CParameterData built from
 * the shared context.
 */
using LANTAVIA.Libraries.Core;
using LANTAVIA.Libraries.ProcessModel;
using MIDETRA.DTM.PrivateFunctions;


namespace RENLENIX.PrivateFunction.Mirror
{
	public class CBlockData : CProcessBlockData
	{
		#region private members
		private CParameterData m_ParamData = null;
		#endregion
		#region construction and destruction
		protected CBlockData()
		{
		}
		public CBlockData(CModelContext context)
		{
			m_ParamData = new CParameterData(context);
		}
		#endregion		
		#region public members
		public override bool Select(CProcessKey blockKey)
		{
			return (blockKey.Name == CModelBase.cPrivateBlock);
		}
		public override string Text
		{
			get
			{
				return CModelBase.cPrivateFunction;
			}
		}
		#endregion
		#region protected members
		public override CProcessTagData CreateTagData()
		{
			// Every call returns this same instance, so a Select made through it replaces the
			// argument an earlier caller chose.
			return m_ParamData;
		}
		#endregion
	}
}
