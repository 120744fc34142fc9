/*
 * Declares a contract that returns an Assembly when given a type name string.
 */
using System.Reflection;

namespace LANTAVIA.Libraries.Core
{
    public interface IAssemblyTypeResolver
    {
        Assembly Resolve(string typeName);
    }
}
