using System;
using System.CodeDom.Compiler;
using System.Collections;
using System.IO;
using System.Reflection;

namespace LANTAVIA.Libraries.Core
{
  /// <summary>
  /// Compiles a source file into an assembly in memory and creates objects of its types.
  /// The assembly references the given files, or else every assembly loaded from a file.
  /// </summary>
  public class CDynamicAssembly
  {
    private string[] m_ReferencePaths = null;
    private Assembly m_Assembly = null;

    #region ctor
    public CDynamicAssembly()
    {
    }
    public CDynamicAssembly(string[] referencePaths)
    {
      m_ReferencePaths = referencePaths;
    }
    #endregion

    private string[] GetReferences()
    {
      if (m_ReferencePaths != null)
        return m_ReferencePaths;

      ArrayList references = new ArrayList();
      foreach (Assembly assembly in AppDomain.CurrentDomain.GetAssemblies())
      {
        try
        {
          if ((assembly is System.Reflection.Emit.AssemblyBuilder) || (assembly.Location == string.Empty))
            continue;
          references.Add(assembly.Location);
        }
        catch (NotSupportedException)
        {
        }
      }
      return (string[])references.ToArray(typeof(string));
    }

    /// <summary>
    /// Compiles the source file (C# or, by its extension .vb, Visual Basic) and writes the
    /// compiler's errors to the output; false when it does not compile.
    /// </summary>
    public bool Compile(string sourceFile, ICompilerOutput output)
    {
      m_Assembly = null;
      string language = (Path.GetExtension(sourceFile).ToLowerInvariant() == ".vb") ? "VisualBasic" : "CSharp";
      using (CodeDomProvider provider = CodeDomProvider.CreateProvider(language))
      {
        CompilerParameters parameters = new CompilerParameters(GetReferences());
        parameters.GenerateInMemory = true;
        parameters.GenerateExecutable = false;

        CompilerResults results = provider.CompileAssemblyFromFile(parameters, sourceFile);
        if (results.Errors.HasErrors)
        {
          if (output != null)
          {
            ArrayList lines = new ArrayList();
            foreach (CompilerError error in results.Errors)
              lines.Add(error.ToString());
            output.WriteLines((string[])lines.ToArray(typeof(string)));
          }
          return false;
        }
        m_Assembly = results.CompiledAssembly;
      }
      return true;
    }

    /// <summary>
    /// A new object of the compiled assembly's type, made by the constructor that fits the arguments.
    /// </summary>
    public object Construct(string classType, object[] args)
    {
      if (m_Assembly == null)
        throw new InvalidOperationException("no assembly compiled");
      Type type = m_Assembly.GetType(classType, true);
      return CDynamicConstructor.Create(type, args);
    }
  }
}
