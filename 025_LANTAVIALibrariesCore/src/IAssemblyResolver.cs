/*
 * Declares a contract that returns an Assembly for a given full name string.
 */
using System.Reflection;

namespace LANTAVIA.Libraries.Core
{
    public interface IAssemblyResolver
    {
        Assembly Resolve(string fullname);
    }
}
