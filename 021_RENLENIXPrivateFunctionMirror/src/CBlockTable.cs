/*
 * Keeps an in-memory list of block key and type pairs, each stored as a two-element object array.
 * New creates the list and must come before Open, AddBlockInfo and BlockCount, because the list is
 * null until then. Save does nothing and reports success.
 */
using System;
using System.Collections;
using LANTAVIA.Libraries.ProcessModel;
using MIDETRA.DTM.PrivateFunctions;


namespace RENLENIX.PrivateFunction.Mirror
{
	public class CBlockTable : CProcessBlockTable
	{
		#region private members
		private ArrayList m_Table = null;
		#endregion
		#region construction and destruction
		#endregion
		#region public members
		public override bool New()
		{
			m_Table = new ArrayList();
			return true;
		}
		public override bool Open()
		{
			return (m_Table != null);
		}
		public override bool Save()
		{
			return true;
		}
		public override bool AddBlockInfo(CProcessKey blockKey, string type)
		{
			m_Table.Add(new object[] { blockKey, type});
			return true;
		}
		public override int BlockCount{get{return m_Table.Count;}}
		public override void GetBlockInfo(int index, ref CProcessKey blockKey, ref string type)
		{
			// An index outside 0..Count-1 yields the empty key and an empty type instead of
			// throwing.
			if (index >= 0 && index < m_Table.Count)
			{
				object[] row = (object[])m_Table[index];
				blockKey = (CProcessKey)row[0];
				type = (string)row[1];
			}
			else
			{
				blockKey = CProcessKey.cEmptyKey;
				type = String.Empty;
			}
		}
		#endregion
		#region protected members
		#endregion
	}
}
