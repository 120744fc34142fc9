namespace MIDETRA.DTM.GUI.Pattern.Mediator
{

	/// <summary>
	/// EventData
	/// </summary>
	public class CGUIEventData
	{
		public enum eResult : int
		{
			nError = 0x0,
			nSucceed = 0x1
		}

		private int m_nEventId;

		private CGUIEventData() : base()
		{

			m_nEventId = 0;
		}

		public CGUIEventData(int aEventId) : base()
		{

			m_nEventId = 0;
			m_nEventId = aEventId;
		}

		public int EventId
		{
			get
			{
				return m_nEventId;
			}
		}
	}
}
