/*
 * Declares a cloneable originator that reports whether it is empty and compares itself with
 * another originator.
 */
using System;

namespace LANTAVIA.Libraries.Core
{
    public interface IHistoryOriginator : ICloneable
    {
        bool IsEmpty { get; }
        bool IsEqual(IHistoryOriginator originator);
    }
}
