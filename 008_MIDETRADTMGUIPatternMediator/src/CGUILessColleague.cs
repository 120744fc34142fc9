/*
 * The same colleague logic as CGUIColleague, but not a control. The explicit interface members
 * forward to protected methods, so a subclass answers events by overriding
 * IGUIColleague_UpdateGUI. IGUIColleague_ChangedGUI sends an event to the mediator and then to the
 * other colleagues.
 */
namespace MIDETRA.DTM.GUI.Pattern.Mediator
{
	/// <summary>
	/// Colleague
	/// </summary>
	public class CGUILessColleague : IGUIColleague
	{
		private CGUIMediator m_Mediator;

		public CGUILessColleague() : base()
		{

			m_Mediator = null;
		}

		protected CGUIEventData.eResult IGUIColleague_ChangedGUI(CGUIEventData aEventData, IGUIColleague aColleague)
		{
			if (m_Mediator == null)
			{
				return CGUIEventData.eResult.nError;
			}
			CGUIEventData.eResult result = m_Mediator.UpdateGUI(aEventData);

			CGUIEventData.eResult result2 = m_Mediator.DataExchange(aEventData, aColleague);

			if (result == CGUIEventData.eResult.nSucceed)
			{
				result = result2;
			}

			return result;
		}

		CGUIEventData.eResult IGUIColleague.ChangedGUI(CGUIEventData aEventData, IGUIColleague aColleague)
		{
			return IGUIColleague_ChangedGUI(aEventData, aColleague);
		}

        CGUIMediator IGUIColleague.Mediator
		{
			set
			{
				// Deregistering first means reassigning does not leave this object in the old
				// mediator's list; assigning null only detaches it.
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

		protected virtual CGUIEventData.eResult IGUIColleague_UpdateGUI(CGUIEventData aEventData)
		{
			return CGUIEventData.eResult.nError;
		}

		CGUIEventData.eResult IGUIColleague.UpdateGUI(CGUIEventData aEventData)
		{
			return IGUIColleague_UpdateGUI(aEventData);
		}
	}
}
