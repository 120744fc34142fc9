/*
 * Presents a table with exactly one group, identified and named cPrivateGroup and typed as the
 * private function; the getters ignore their index, and the public constructor names the table
 * after cPrivateFunction.
 */
using LANTAVIA.Libraries.ProcessModel;
using MIDETRA.DTM.PrivateFunctions;


namespace RENLENIX.PrivateFunction.Mirror
{
	public class CGroupTable : CProcessGroupTable
	{
		#region private members
		#endregion
		#region construction and destruction
		protected CGroupTable(string name) : base (name)
		{
		}
		public CGroupTable() : this (CModelBase.cPrivateFunction)
		{
		}
		#endregion
		#region public members
		public override bool Open()
		{
			return true;
		}
		public override int GroupCount{get{return 1;}}
		public override string GetGroupId(int index)
		{
			return CModelBase.cPrivateGroup;
		}
		public override string GetGroupName(int index)
		{
			return CModelBase.cPrivateGroup;
		}
		public override string GetGroupType(int index)
		{
			return CModelBase.cPrivateFunction;
		}
		#endregion
	}
}
