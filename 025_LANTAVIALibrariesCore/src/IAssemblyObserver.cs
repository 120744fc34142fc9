/*
 * Declares a callback contract that is handed an Assembly to observe.
 */
using System.Reflection;

namespace LANTAVIA.Libraries.Core
{
    public interface IAssemblyObserver
    {
        void Observe(Assembly assembly);
    }
}
