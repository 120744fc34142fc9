using System;
using System.Collections;
using System.Reflection;

namespace LANTAVIA.Libraries.Core
{
  /// <summary>
  /// Answers the current domain's TypeResolve event with the type resolvers added to it,
  /// as long as it is not disposed.
  /// </summary>
  public class CAssemblyTypeResolveHandler : IDisposable
  {
    private ArrayList m_Resolvers = new ArrayList();
    private bool m_Attached = false;

    #region ctor
    public CAssemblyTypeResolveHandler()
    {
      AppDomain.CurrentDomain.TypeResolve += new ResolveEventHandler(OnTypeResolve);
      m_Attached = true;
    }
    #endregion

    /// <summary>
    /// The first of the assemblies that defines the type, or null.
    /// </summary>
    public static Assembly Resolve(Assembly[] assemblies, string typeName)
    {
      if ((assemblies == null) || string.IsNullOrEmpty(typeName))
        return null;
      foreach (Assembly assembly in assemblies)
      {
        if (assembly == null)
          continue;
        try
        {
          if (assembly.GetType(typeName, false) != null)
            return assembly;
        }
        catch (Exception)
        {
        }
      }
      return null;
    }

    public void Add(IAssemblyTypeResolver resolver)
    {
      if (resolver != null)
        m_Resolvers.Add(resolver);
    }

    private Assembly OnTypeResolve(object sender, ResolveEventArgs args)
    {
      foreach (IAssemblyTypeResolver resolver in m_Resolvers)
      {
        Assembly assembly = resolver.Resolve(args.Name);
        if (assembly != null)
          return assembly;
      }
      return null;
    }

    #region IDisposable Members
    public void Dispose()
    {
      if (!m_Attached)
        return;
      AppDomain.CurrentDomain.TypeResolve -= new ResolveEventHandler(OnTypeResolve);
      m_Attached = false;
      m_Resolvers.Clear();
    }
    #endregion
  }

  /// <summary>
  /// Answers the current domain's AssemblyResolve event with the assembly resolvers added
  /// to it, as long as it is not disposed.
  /// </summary>
  public class CAssemblyResolveHandler : IDisposable
  {
    private ArrayList m_Resolvers = new ArrayList();
    private bool m_Attached = false;

    #region ctor
    public CAssemblyResolveHandler()
    {
      AppDomain.CurrentDomain.AssemblyResolve += new ResolveEventHandler(OnAssemblyResolve);
      m_Attached = true;
    }
    #endregion

    public void Add(IAssemblyResolver resolver)
    {
      if (resolver != null)
        m_Resolvers.Add(resolver);
    }

    private Assembly OnAssemblyResolve(object sender, ResolveEventArgs args)
    {
      foreach (IAssemblyResolver resolver in m_Resolvers)
      {
        Assembly assembly = resolver.Resolve(args.Name);
        if (assembly != null)
          return assembly;
      }
      return null;
    }

    #region IDisposable Members
    public void Dispose()
    {
      if (!m_Attached)
        return;
      AppDomain.CurrentDomain.AssemblyResolve -= new ResolveEventHandler(OnAssemblyResolve);
      m_Attached = false;
      m_Resolvers.Clear();
    }
    #endregion
  }
}
