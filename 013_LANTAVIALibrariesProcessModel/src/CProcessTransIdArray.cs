/*
 * Holds transaction ids in a fixed array indexed directly by mirror id, sized from one id so that
 * slots 0 up to that id exist. SetAt and AddList put each id into its own slot. The indexer turns
 * empty slots into CProcessTag.cInvTransID, and Find, FindServerKey and Dump scan every slot
 * through that indexer.
 */
namespace LANTAVIA.Libraries.ProcessModel
{
	public class CProcessTransIdArray
	{ 
		private CProcessTransIdArray()
		{}
		/// <summary>
		/// Example: an id with MirrorId 5 gives six slots, numbered 0 to 5.
		/// </summary>
		public CProcessTransIdArray(IProcessTransId transId)
		{
			m_TransIdList=new IProcessTransId[transId.MirrorId+1];
		}
		// private members
		private IProcessTransId[] m_TransIdList=null;

		public IProcessTransId this[int index]
		{
			get
			{       
				if (m_TransIdList==null)
					return CProcessTag.cInvTransID;
				
                // A slot never set is null and is reported as CProcessTag.cInvTransID instead.
                IProcessTransId result=m_TransIdList[index];
			    if (result==null)
					return CProcessTag.cInvTransID;
				return result;
			}
		}
		public IProcessTransId[] TransIds
		{
			get
			{       
				return m_TransIdList; 
			}
		}
		public int Count
		{
			get
			{
				if (m_TransIdList!=null)
					return m_TransIdList.Length;
				return 0;
			}
		}
		public int Find(IProcessTransId transId)
		{
			if (m_TransIdList==null)
				return -1;
			for (int i=0; i<m_TransIdList.Length; i++)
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
			for (int i=0; i<m_TransIdList.Length; i++)
			{
				if (this[i].ServerKey==serverKey)
					return i;
			}
			return -1;
		}
		/// <summary>
		/// Ids that are not defined, or whose mirror id lies beyond the last slot, are dropped
		/// without notice. An id already in that slot is overwritten.
		/// </summary>
		public virtual void SetAt(IProcessTransId transId)
		{
			if (!transId.IsDefined)
				return;
			if (transId.MirrorId >= m_TransIdList.Length)
				return;
			m_TransIdList[transId.MirrorId]=transId;
			
		}
		public virtual void AddList(CProcessTransIdList transIdList)
		{
			for (int i=0; i<transIdList.Count; i++)
				SetAt(transIdList[i]);
		}
		/// <summary>
		/// Writes one tab-separated line per slot, each ending in a carriage return; empty slots
		/// show the values of CProcessTag.cInvTransID.
		/// </summary>
		public virtual string Dump(ref int rows, ref int cols)
		{
			string info=string.Empty;
			for (int i=0; i<m_TransIdList.Length; i++ )
			{
				IProcessTransId transId=this[i];
				info+=string.Format("{0}\t{1}\t\r", transId.MirrorId.ToString(), transId.ServerKey);
			}
			rows=m_TransIdList.Length;
			cols=2;
			return info;
		}		
	}
}
