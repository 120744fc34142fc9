/*
 * Keeps an ordered, growable list of transaction ids and tracks in m_Defined whether every stored
 * id is defined. The single-id Add and Replace refuse ids that are not defined. The forced Add and
 * the list Add accept them and fold their state into the flag with a logical and. The array and
 * ArrayList constructors check every element once through CheckDefined. A null source leaves the
 * inner list null, which Count, the indexer and both Find methods treat as empty.
 */
using System;
using System.Collections;

namespace LANTAVIA.Libraries.ProcessModel
{
	public class CProcessTransIdList
	{ 
		public CProcessTransIdList()
		{
			m_TransIdList=new ArrayList();
		}
		public CProcessTransIdList(IProcessTransId[] transIds)
		{	
			if (transIds==null)
				return;
			m_TransIdList=new ArrayList(transIds);	
			m_Defined=CheckDefined(this);
		}
		/// <summary>
		/// Copies only the first count elements, while the inner list reserves room for the whole
		/// array. With count 0 the flag stays true.
		/// </summary>
		public CProcessTransIdList(IProcessTransId[] transIds, int count)
		{	
			if (transIds==null)
				return;

			m_TransIdList=new ArrayList(transIds.Length);	
			if (count==0)
				return;
			for (int i=0; i<count; i++)
				m_TransIdList.Add(transIds[i]);	
			m_Defined=CheckDefined(this);
		}
		public CProcessTransIdList(ArrayList transIds)
		{					
			if (transIds==null)
				return;

			m_TransIdList=new ArrayList(transIds.Count);			
			for (int i=0; i<transIds.Count; i++)
				m_TransIdList.Add((IProcessTransId)transIds[i]);
			m_Defined=CheckDefined(this);		
		}
	
		// private members
		private ArrayList m_TransIdList=null;
		private bool m_Defined=true;

		/// <summary>
		/// Returns null for null input or for objects that are not IProcessTransId, because the as
		/// cast does not throw.
		/// </summary>
		private IProcessTransId ToProcessTransId(object prcObject)
		{
			try
			{
				if (prcObject!=null)
					return prcObject as IProcessTransId;
			}
			catch (Exception)
			{}
			return null;
		}
		private bool CheckDefined(CProcessTransIdList list)
		{
			for (int i=0; i<list.Count; i++)
				if (!list[i].IsDefined)
					return false;
			return true;
		}

		/// <summary>
		/// An out-of-range index or a missing inner list returns CProcessTag.cInvTransID instead of
		/// throwing.
		/// </summary>
		public IProcessTransId this[int index]
		{
			get
			{
				if ((m_TransIdList!=null) && (index>=0) && (index<m_TransIdList.Count))
					return ToProcessTransId(m_TransIdList[index]);
				return CProcessTag.cInvTransID;
			}
		}
		public int Count
		{
			get
			{
				if (m_TransIdList!=null)
					return m_TransIdList.Count;
				return 0;
			}
		}
		public bool IsDefined
		{
			get
			{
				return m_Defined;
			}
		}
		public virtual void Add(IProcessTransId transId, bool forced)
		{
			// Without forced, an id that is not defined is skipped, so the flag stays as it is.
			if (!forced)
			{
				Add(transId);
				return;
			}

			m_TransIdList.Add(transId);
			m_Defined &= transId.IsDefined;
		}
		public virtual void Add(IProcessTransId transId)
		{
			if (!transId.IsDefined)
				return;

			m_TransIdList.Add(transId);
		}
		/// <summary>
		/// Copies entries straight from the other list's inner list without checking each one, and
		/// ands that list's flag into this one.
		/// </summary>
		public virtual void Add(CProcessTransIdList transIdList)
		{
			m_Defined &= transIdList.m_Defined;
			for (int i=0; i<(transIdList.Count); i++)
				m_TransIdList.Add(transIdList.m_TransIdList[i]);
		}
		/// <summary>
		/// Replaces only with a defined id at a valid index. If the flag was false it is
		/// recomputed, since the replaced entry may have been the only one not defined.
		/// </summary>
		public virtual void Replace(int index, IProcessTransId transId)
		{
			if (!transId.IsDefined)
				return;

			if ((m_TransIdList==null) || (index<0) || (index>=m_TransIdList.Count))
				return;			
			m_TransIdList[index]=transId;
			if (!m_Defined)
				m_Defined=CheckDefined(this);
		}
		public int Find(IProcessTransId transId)
		{
			if (m_TransIdList==null)
				return -1;
			for (int i=0; i<m_TransIdList.Count; i++)
			{
				if (this[i].IsEqual(transId))
					return i;
			}
			return -1;
		}
		public int FindServerKey(string serverKey)
		{
			if (m_TransIdList==null)
				return -1;
			for (int i=0; i<m_TransIdList.Count; i++)
			{
				if (this[i].ServerKey==serverKey)
					return i;
			}
			return -1;
		}
		public virtual string Dump(ref int rows, ref int cols)
		{
			string info=string.Empty;
			for (int i=0; i<m_TransIdList.Count; i++ )
			{
				IProcessTransId transId=this[i];
				info+=string.Format("{0}\t{1}\t\r", transId.MirrorId.ToString(), transId.ServerKey);
			}
			rows=m_TransIdList.Count;
			cols=2;
			return info;
		}
	}
}
