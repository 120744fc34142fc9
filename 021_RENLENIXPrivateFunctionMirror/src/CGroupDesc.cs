/*
 * Describes one group of the private model, whose ID and name are both the string passed to Open.
 * Only the root group, the one whose ID equals cPrivateGroup, holds a block, and its single block
 * at index 0 is the private block. Other groups have no blocks, and no group has subgroups.
 */
using System;
using LANTAVIA.Libraries.ProcessModel;
using MIDETRA.DTM.PrivateFunctions;


namespace RENLENIX.PrivateFunction.Mirror
{
	public class CGroupDesc : CProcessGroupDesc
	{
		#region private members
		private string m_Id = String.Empty;
		private string m_Name = String.Empty;
		#endregion
		#region construction and destruction
		#endregion
		#region public members
		public override bool Open(string groupId)
		{
			m_Id = groupId;
			m_Name = groupId;
			return true;
		}
		public override string GroupType{get {return CModelBase.cPrivateFunction;}}
		public override bool IsRoot{get {return (m_Id == CModelBase.cPrivateGroup);}}
		public override string GroupID{get{return m_Id;}}
		public override string GroupName{get{return m_Name;}}
		public override int GroupCount{get{return 0;}}
		public override string GetGroupID(int index)
		{
			return String.Empty;
		}
		public override string GetGroupName(int index)
		{
			return String.Empty;
		}
		public override int BlockCount
		{
			get
			{
				if (!IsRoot) return 0;
				return 1;
			}
		}
		public override string GetBlockId(int index)
		{
			// For the root only index 0 passes; any other index, or any index on a non-root group,
			// falls back to the default key's ID.
			if (index >= 0 && index < BlockCount) 
				return CModelBase.cPrivateBlock;
			return CProcessKey.cDefaultKey.Id;
		}
		public override string GetBlockName(int index)
		{
			if (index >= 0 && index < BlockCount) 
				return CModelBase.cPrivateBlock;
			return CProcessKey.cDefaultKey.Name;
		}
		public override string GetBlockType(int index)
		{
			if (index >= 0 && index < BlockCount) 
				return CModelBase.cPrivateFunction;
			return String.Empty;
		}
		#endregion
	}
}
