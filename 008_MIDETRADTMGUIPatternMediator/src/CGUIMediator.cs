/*
 * Keeps registered colleagues in a list. DataExchange hands an event to each of them except the
 * sender and returns nSucceed unless a called colleague did not, so a list with no other
 * colleagues gives nSucceed. Its own UpdateGUI returns nError unless a subclass overrides it.
 */
using System.Windows.Forms;
namespace MIDETRA.DTM.GUI.Pattern.Mediator
{
	/// <summary>
	/// Mediator
	/// </summary>
	public class CGUIMediator : UserControl
	{
		private System.Collections.ArrayList m_Colleagues;

		public CGUIMediator() : base()
		{

			m_Colleagues = new System.Collections.ArrayList();
		}

		public void Register(IGUIColleague colleague)
		{
			m_Colleagues.Add(colleague);
		}

		public void Deregister(IGUIColleague colleague)
		{
			m_Colleagues.Remove(colleague);
		}

		public CGUIEventData.eResult DataExchange(CGUIEventData eventData, IGUIColleague colleague)
		{
			CGUIEventData.eResult result = CGUIEventData.eResult.nSucceed;
			CGUIEventData.eResult result2;

			// A copy: a colleague may join while the event is handed round (a control the event creates).
			foreach (IGUIColleague item in m_Colleagues.ToArray())
			{
				// This is a reference comparison, so the sender is skipped, and a colleague
				// registered twice is called twice.
				if (item != colleague)
				{
					result2 = item.UpdateGUI(eventData);
					if (result == CGUIEventData.eResult.nSucceed)
					{
						result = result2;
					}
				}
			}

			return result;
		}

		public virtual CGUIEventData.eResult UpdateGUI(CGUIEventData eventData)
		{
			return CGUIEventData.eResult.nError;
		}
	}
}
