/*
 * Declares a cloneable originator that carries a settable link to another originator.
 */
using System;

namespace LANTAVIA.Libraries.Core
{
    public interface IHistoryLinkOriginator : IHistoryOriginator, ICloneable
    {
        IHistoryOriginator Link { get; set; }
    }
}
