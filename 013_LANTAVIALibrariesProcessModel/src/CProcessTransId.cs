/*
 * Identifies a process transaction by a single integer that serves as mirror id, server id and
 * server key at once. Create takes ids from a static counter that Init resets to zero, so the
 * first id after Init is 1. An id outside cMinValue..cMaxValue (1 to int.MaxValue) makes Create
 * return the shared cInvalid instance instead. The values 0 and -1 are kept for cInvalid and
 * cInternal, and neither counts as defined. Clone copies both the id and the suspend flag.
 */
namespace LANTAVIA.Libraries.ProcessModel
{
	public class CProcessTransId : LANTAVIA.Libraries.ProcessModel.IProcessTransId
	{
		protected CProcessTransId(int mirrorid)
		{
			m_MirrorId=mirrorid;
		}
		protected CProcessTransId(CProcessTransId transId)
		{
			m_MirrorId=transId.m_MirrorId; 
			m_Suspend=transId.m_Suspend; 
		}
		public static void Init()
		{  
			// Set Mirror ID
			m_MaxMirrorId=0; 
		}
		/// <summary>
		/// Pre-increments the shared counter before use, so ids start at 1 after Init. An id that
		/// fails IsValid yields the shared cInvalid instance rather than a new object.
		/// </summary>
		public static CProcessTransId Create()
		{
			CProcessTransId transId=new CProcessTransId(++m_MaxMirrorId);
			if (transId.IsValid)
				return transId;
			return cInvalid;
		}

		// static members
		static protected int m_MaxMirrorId=0; 
		
		/// <summary>
		/// Invalid ProcessTransId.
		/// </summary>
		public static readonly CProcessTransId cInvalid=new CProcessTransId(0);
		/// <summary>
		/// Internal ProcessTransId.
		/// </summary>
		public static readonly CProcessTransId cInternal=new CProcessTransId(-1);
		/// <summary>
		/// Minimal ProcessTransId.
		/// </summary>
		public static readonly CProcessTransId cMinValue=new CProcessTransId(1);
		/// <summary>
		/// Maximal ProcessTransId.
		/// </summary>
		public static readonly CProcessTransId cMaxValue=new CProcessTransId(int.MaxValue);

		// private members
		private int m_MirrorId=0; 
		private bool m_Suspend=false; 

		#region Implementation of IProcessTransId
		public virtual int MirrorId { get { return m_MirrorId; } }
		/// <summary>
		/// The server id is the mirror id, and the setter ignores its value.
		/// </summary>
		public virtual int ServerId { get { return m_MirrorId; } set { /* not available */ } }
		/// <summary>
		/// Example: id 42 gives "42", while 0 (cInvalid) and -1 (cInternal) give an empty string
		/// because they are not defined.
		/// </summary>
		public virtual string ServerKey 
		{ 
			get 
			{ 			
				if (!IsDefined)
					return string.Empty;
				return m_MirrorId.ToString();
			} 
			set { /* not available */ } 			
		}
		public virtual bool IsUnique
		{
			get
			{
				return true;
			}
		}
		/// <summary>
		/// Only another CProcessTransId with the same id matches, and the suspend flag is not
		/// compared.
		/// </summary>
		public virtual bool IsEqual(LANTAVIA.Libraries.ProcessModel.IProcessTransId transId)
		{
			return ((transId is CProcessTransId) && (m_MirrorId == transId.MirrorId));
		}

		/// <summary>
		/// Defined means the id lies in 1..int.MaxValue, so cInvalid (0), cInternal (-1) and any
		/// other negative id are not defined.
		/// </summary>
		public virtual bool IsDefined
		{
			get
			{		
				return  (m_MirrorId >= cMinValue.m_MirrorId) && 
					(m_MirrorId <= cMaxValue.m_MirrorId);  
			}
		}
		public virtual bool IsValid
		{
			get
			{				
				return IsDefined; 
			}
		}
		public virtual bool IsInternal
		{
			get
			{
				return m_MirrorId==cInternal.m_MirrorId;
			}
		}
		public virtual bool Suspend
		{
			get { return m_Suspend; }
			set { m_Suspend=value; }
		}
		public virtual LANTAVIA.Libraries.ProcessModel.IProcessTransId Clone()
		{
			return new CProcessTransId(this);
		}
		public override string ToString()
		{		
			return m_MirrorId.ToString();
		}
		/// <summary>
		/// Accepts any IProcessTransId and compares mirror id, server id and server key. An
		/// instance of another implementation can therefore be equal here even though IsEqual would
		/// refuse it.
		/// </summary>
		public override bool Equals(object obj)
		{
			if (!(obj is IProcessTransId))
				return false;

			IProcessTransId transID = ((IProcessTransId)obj);
			return 
				(this.MirrorId == transID.MirrorId) && 
				(this.ServerId == transID.ServerId) &&
				(this.ServerKey == transID.ServerKey); 
		}
		public override int GetHashCode()
		{
			return base.GetHashCode ();
		}

		#endregion Implementation of IProcessTransId
	}
}
