/*
 * Checks the mediator through GUI-less colleagues that record each event id they are updated with
 * and answer with a result the test can set, joined by a mediator stub whose own UpdateGUI just
 * succeeds. The tests expect an event a colleague sends to reach every other registered colleague
 * but not the sender, one failing answer to fail the whole exchange, and a colleague with no
 * mediator to get an error.
 */
using System.Collections.Generic;
using MIDETRA.DTM.GUI.Pattern.Mediator;
using Xunit;

public class MediatorTests {
  class Colleague : CGUILessColleague {
    public readonly List<int> Received = new List<int>();
    public CGUIEventData.eResult Answer = CGUIEventData.eResult.nSucceed;
    /// <summary>
    /// Ids are kept in arrival order, which the array comparisons in the test rely on.
    /// </summary>
    protected override CGUIEventData.eResult IGUIColleague_UpdateGUI(CGUIEventData aEventData) {
      Received.Add(aEventData.EventId);
      return Answer;
    }
  }
  class Mediator : CGUIMediator {
    public override CGUIEventData.eResult UpdateGUI(CGUIEventData eventData) {
      return CGUIEventData.eResult.nSucceed;
    }
  }

  [Fact]
  public void ColleagueEventReachesTheOthersButNotItself() {
    var mediator = new Mediator();
    Colleague a = new Colleague(), b = new Colleague(), c = new Colleague();
    foreach (IGUIColleague x in new[] { a, b, c }) x.Mediator = mediator;
    IGUIColleague sender = a;
    Assert.Equal(CGUIEventData.eResult.nSucceed, sender.ChangedGUI(new CGUIEventData(7), a));
    Assert.Empty(a.Received);
    Assert.Equal(new[] { 7 }, b.Received);
    Assert.Equal(new[] { 7 }, c.Received);

    // one failing colleague fails the exchange; a deregistered one hears nothing more
    b.Answer = CGUIEventData.eResult.nError;
    ((IGUIColleague)c).Mediator = null;
    Assert.Equal(CGUIEventData.eResult.nError, sender.ChangedGUI(new CGUIEventData(8), a));
    Assert.Equal(new[] { 7 }, c.Received);
  }

  [Fact]
  public void ColleagueWithoutMediatorReportsError() {
    IGUIColleague lone = new Colleague();
    Assert.Equal(CGUIEventData.eResult.nError, lone.ChangedGUI(new CGUIEventData(1), lone));
  }
}
