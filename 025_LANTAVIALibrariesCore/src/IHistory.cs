/*
 * Declares a store of saved states keyed by originator. Originators are registered, checked and
 * looked up, and states are saved and restored for each one.
 */
namespace LANTAVIA.Libraries.Core
{
    public interface IHistory
    {
        IHistoryOriginator GetOriginator(IHistoryOriginator originator);
        bool SaveState(IHistoryOriginator originator, IHistoryState state);
        /// <summary>
        /// This overload of SaveState takes a second state alongside the one being saved.
        /// </summary>
        bool SaveState(IHistoryOriginator originator, IHistoryState state, IHistoryState newState);
        IHistoryState RestoreState(IHistoryOriginator originator);
        bool IsRegistered(IHistoryOriginator originator);
        IHistoryOriginator Register(IHistoryOriginator originator);
        void Deregister();
    }
}
