/*
 * The contract the mediator uses to register colleagues and hand them events.
 */
namespace MIDETRA.DTM.GUI.Pattern.Mediator
{
	public interface IGUIColleague
	{
		CGUIEventData.eResult ChangedGUI(CGUIEventData aEventData, IGUIColleague aColleague);
		CGUIEventData.eResult UpdateGUI(CGUIEventData aEventData);
        CGUIMediator Mediator { set; }
	}
}
