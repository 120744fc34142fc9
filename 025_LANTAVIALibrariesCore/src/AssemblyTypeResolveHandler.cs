/*
 * Adapts two sources of assemblies to IAssemblyTypeResolver: the assemblies loaded in the current
 * application domain, or a fixed array given at construction. Both pass the type name to
 * CAssemblyTypeResolveHandler.Resolve.
 */
using System;
using System.Reflection;

namespace LANTAVIA.Libraries.Core
{
  public class CCurrentDomainAssemblyTypeResolver : IAssemblyTypeResolver
  {
    #region IAssemblyTypeResolver Members

    public Assembly Resolve(string typeName)
    {
      // The domain's assembly list is read again on each call, so assemblies loaded later are
      // included.
      return CAssemblyTypeResolveHandler.Resolve(AppDomain.CurrentDomain.GetAssemblies(), typeName);
    }

    #endregion
  }

  public class CKnownAssemblyTypeResolver : IAssemblyTypeResolver
  {
    private Assembly[] m_Assemblies = null;

    #region ctor
    private CKnownAssemblyTypeResolver()
    {
    }
    public CKnownAssemblyTypeResolver(Assembly[] assemblies)
    {
      m_Assemblies = assemblies;
    }
    #endregion

    #region IAssemblyTypeResolver Members
    public Assembly Resolve(string typeName)
    {
      return CAssemblyTypeResolveHandler.Resolve(m_Assemblies, typeName);
    }
    #endregion
  }
}
