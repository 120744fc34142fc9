/*
 * Declares a saved state that can be compared for equality with another state.
 */
namespace LANTAVIA.Libraries.Core
{
    public interface IHistoryState
    {
         bool IsEqual(IHistoryState state);
    }
}
