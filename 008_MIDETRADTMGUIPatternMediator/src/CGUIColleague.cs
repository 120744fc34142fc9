/*
 * A Windows Forms control that takes part in a CGUIMediator exchange: setting Mediator moves its
 * registration to the new mediator, ChangedGUI hands an event to the mediator and then to the
 * other registered colleagues, and a subclass answers events by overriding UpdateGUI, which
 * otherwise reports nError.
 */
using System.Windows.Forms;
namespace MIDETRA.DTM.GUI.Pattern.Mediator
{
	/// <summary>
	/// Colleague
	/// </summary>
	public class CGUIColleague : UserControl, IGUIColleague
	{
		private CGUIMediator m_Mediator;

		public CGUIColleague() : base()
		{

			m_Mediator = null;
		}

		public CGUIEventData.eResult UpdateGUI(int eventId)
		{
			return UpdateGUI(new CGUIEventData(eventId));
		}

		public CGUIEventData.eResult ChangedGUI(CGUIEventData aEventData, IGUIColleague aColleague)
		{
			if (m_Mediator == null)
			{
				return CGUIEventData.eResult.nError;
			}
			CGUIEventData.eResult result = m_Mediator.UpdateGUI(aEventData);

			CGUIEventData.eResult result2 = m_Mediator.DataExchange(aEventData, aColleague);

			// Both calls always run, and the first result that is not nSucceed is kept, so nError
			// from the mediator followed by a successful exchange still gives nError.
			if (result == CGUIEventData.eResult.nSucceed)
			{
				result = result2;
			}

			return result;
		}

		public virtual CGUIEventData.eResult UpdateGUI(CGUIEventData eventData)
		{
			return CGUIEventData.eResult.nError;
		}

		public CGUIMediator Mediator
		{
			set
			{
				if (m_Mediator != null)
				{
					m_Mediator.Deregister(this);
				}
				m_Mediator = value;
				if (value != null)
				{
					m_Mediator.Register(this);
				}
			}
		}

		CGUIEventData.eResult IGUIColleague.ChangedGUI(CGUIEventData aEventData, IGUIColleague aColleague)
		{
			return this.ChangedGUI(aEventData, aColleague);
		}

		CGUIMediator IGUIColleague.Mediator
		{
			set
			{
				this.Mediator = value;
			}
		}

		CGUIEventData.eResult IGUIColleague.UpdateGUI(CGUIEventData aEventData)
		{
			return UpdateGUI(aEventData);
		}
	}
}
