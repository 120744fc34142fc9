/*
 * Declares a predicate that decides whether a given history memento matches.
 */
namespace LANTAVIA.Libraries.Core
{
    public interface IHistorySelectCondition
    {
        bool Match(CHistoryMemento memento);
    }
}
