using System;
using System.IO;
using System.Reflection;

namespace LANTAVIA.Libraries.Core
{
  public class CAssemblyInfoReader : IAssemblyInfo
  {
    private Assembly m_Assembly = null;
    private string m_SateliteVersion = string.Empty;
    private string m_DefaultNamespace = string.Empty;
 
    public CAssemblyInfoReader(Type type)
      : this(type.Assembly)
    {
    }
    public CAssemblyInfoReader(Assembly assembly)
    {
      m_Assembly = assembly;
    }
    protected CAssemblyInfoReader(CAssemblyInfoReader reader)
    {
      m_Assembly = reader.m_Assembly;
    }
    protected Object GetAttribute(Type type)
    {
      if (m_Assembly == null)
        return null;
      object[] attribs = m_Assembly.GetCustomAttributes(type, false);
      if (attribs.Length == 0)
        return null;
      return attribs[0];
    }
    public static string PublicKeyTokenToString(byte[] publicKeyToken)
    {
      return CByteArrayConverter.ToHexString(publicKeyToken);
    }
    public string GetNamespace(string classType)
    {
      if (m_Assembly == null)
        return string.Empty;
      Type type = m_Assembly.GetType(classType);
      if (type == null)
        return string.Empty;
      return type.Namespace;
    }
    public byte[] GetPublicKey()
    {
      if (m_Assembly == null)
        return null;
      return m_Assembly.GetName().GetPublicKey();
    }
    #region IAssemblyInfo Members

    public string Title
    {
      get
      {
        if (m_Assembly == null)
          return string.Empty;
        object attrib = GetAttribute(typeof(AssemblyTitleAttribute));
        if (attrib != null)
        {
          AssemblyTitleAttribute titleAttribute = (AssemblyTitleAttribute)attrib;
          if (titleAttribute.Title != string.Empty)
            return titleAttribute.Title;
        }
        return Path.GetFileNameWithoutExtension(m_Assembly.CodeBase);
      }
    }

    public string Description
    {
      get
      {
        object attrib = GetAttribute(typeof(AssemblyDescriptionAttribute));
        if (attrib == null)
          return string.Empty;
        return ((AssemblyDescriptionAttribute)attrib).Description;
      }
    }

    public string Company
    {
      get
      {
        object attrib = GetAttribute(typeof(AssemblyCompanyAttribute));
        if (attrib == null)
          return string.Empty;
        return ((AssemblyCompanyAttribute)attrib).Company;
      }
    }

    public string Product
    {
      get
      {
        object attrib = GetAttribute(typeof(AssemblyProductAttribute));
        if (attrib == null)
          return string.Empty;
        return ((AssemblyProductAttribute)attrib).Product;
      }
    }

    public string Copyright
    {
      get
      {
        object attrib = GetAttribute(typeof(AssemblyCopyrightAttribute));
        if (attrib == null)
          return string.Empty;
        return ((AssemblyCopyrightAttribute)attrib).Copyright;
      }
    }
    public string Version
    {
      get
      {
        if (m_Assembly == null)
          return string.Empty;
        return m_Assembly.GetName().Version.ToString();
      }
    }
    public string PublicKeyToken
    {
      get
      {
        if (m_Assembly == null)
          return string.Empty;
        return PublicKeyTokenToString(m_Assembly.GetName().GetPublicKeyToken());
      }
    }
    public string Culture
    {
      get
      {
        if (m_Assembly == null)
          return string.Empty;
        string culture = m_Assembly.GetName().CultureInfo.Name;
        if (culture == string.Empty)
          culture = "neutral";
        return culture;
      }
    }

    public string FullName
    {
      get
      {
        if (m_Assembly == null)
          return string.Empty;
        return m_Assembly.FullName;
      }
    }

    #endregion
  }

  public class CAssemblyLoader
  {
    private const string cInvaliFileChars = "[\\\\/:*?\"<>|]";
    private static readonly string[] cKeys = new string[]
      {
        "Version", 
			  "PublicKeyToken", 
			  "Culture"
			};

    private Assembly m_Assembly = null;

    [System.Runtime.InteropServices.DllImport("mscoree.dll", CharSet = System.Runtime.InteropServices.CharSet.Unicode)]
    private static extern bool StrongNameSignatureVerificationEx(string filePath, bool forceVerification, ref bool wasVerified);
    private bool AssemblyLoad(string name)
    {
      try
      {
        m_Assembly = Assembly.Load(name);
        return true;
      }
      catch (Exception)
      {
      }
      return false;
    }
    public static string CombineNamespace(string namespace1, string namespace2)
    {
      bool eonsNamespace = namespace1.EndsWith(".");
      bool bonsNamespace = namespace2.EndsWith(".");

      if ((eonsNamespace == false) && (bonsNamespace == false))
      {
        if (namespace1.Length == 0)
          return namespace2;
        if (namespace2.Length == 0)
          return namespace1;

        return namespace1 + "." + namespace2;
      }

      if (eonsNamespace)
        if (bonsNamespace)
          namespace1 = namespace1.Trim(new char[] { '.' });

      return namespace1 + namespace2;
    }
    public static bool ParseAssemblyName(string assemblyName, ref string name, ref string version, ref string publickeytoken, ref string culture)
    {
      string[] fields = assemblyName.Split(new char[] { ',' });
      if ((fields.Length == 0) || (fields[0] == string.Empty))
        return false;

      for (int i = 0; i < fields.Length; i++)
        fields[i] = fields[i].Trim();

      name = fields[0];
      string[] values = new string[cKeys.Length];
      for (int i = 0; i < cKeys.Length; i++)
        for (int j = 1; j < fields.Length; j++)
        {
          string field = fields[j];
          if (field == string.Empty)
            continue;
          if (!field.StartsWith(cKeys[i]))
            continue;

          values[i] = fields[j].Split(new char[] { '=' })[1].Trim();
          fields[j] = string.Empty;
          break;
        }

      version = (values[0] == null) ? string.Empty : values[0];
      publickeytoken = ((values[1] == null) || (values[1] == "null")) ? string.Empty : values[1];
      culture = ((values[2] == null) || (values[2] == "neutral")) ? string.Empty : values[2];

      return true;
    }
    public static string CreateAssemblyName(string name, string version, string publickeytoken, string culture)
    {
      if (version == string.Empty)
        return string.Format("{0}", name);

      if (publickeytoken == string.Empty)
        publickeytoken = "null";
      if (culture == string.Empty)
        culture = "neutral";

      return string.Format("{0}, Culture = {1}, Version = {2}, PublicKeyToken = {3}",
        name, culture, version, publickeytoken);
    }
    public static string ReplaceAssemblyName(string assemblyName, string name, string version, string publickeytoken, string culture)
    {
      string[] assembly = new string[4] { string.Empty, string.Empty, string.Empty, string.Empty };
      string[] replace = new string[4] { name, version, publickeytoken, culture };

      if ((ParseAssemblyName(assemblyName, ref assembly[0], ref assembly[1], ref assembly[2], ref assembly[3]) == false))
        return string.Empty;

      for (int i = 0; i < replace.Length; i++)
        if (replace[i] == "*")
          replace[i] = assembly[i];

      return CreateAssemblyName(replace[0], replace[1], replace[2], replace[3]);
    }
    public static string NamespaceToAssemblyName(string nameSpace)
    {
      return nameSpace.Replace(".", string.Empty);
    }
    public static string MakeValidFileName(string fileName, bool removeBlanks)
    {
      string result = removeBlanks ? fileName.Replace(" ", string.Empty) : fileName;
      return System.Text.RegularExpressions.Regex.Replace(result, cInvaliFileChars, string.Empty);
    }
    public bool Load(string name, string version, string publickeytoken, string culture)
    {
      string assemblyName = CreateAssemblyName(name, version, publickeytoken, culture);
      return AssemblyLoad(assemblyName);
    }
    public bool Load(string name, string version, string publickey)
    {
      return Load(name, version, publickey, string.Empty);
    }
    public bool Load(string name)
    {
      if (name.IndexOf(",") != -1)
        return AssemblyLoad(name);

      return Load(name, string.Empty, string.Empty, string.Empty);
    }
    public bool LoadFile(string filename, string version, string publickeytoken, string culture)
    {
      try
      {
        if (Path.GetExtension(filename) == string.Empty)
          filename += ".dll";
        if (File.Exists(filename) == false)
          return false;

        if (Path.IsPathRooted(filename) == false)
          filename = Path.GetFullPath(filename);

        bool verify = (version != string.Empty) && (publickeytoken != string.Empty);
        if (verify)
        {
          bool wasVerified = false;
          if (StrongNameSignatureVerificationEx(filename, false, ref wasVerified) == false)
            return false;
        }

        m_Assembly = Assembly.LoadFile(filename);
        if (verify)
        {
          AssemblyName assemblyName = m_Assembly.GetName();

          if (assemblyName.Version.ToString() != version)
            return false;

          string portableKeyToken = CAssemblyInfoReader.PublicKeyTokenToString(assemblyName.GetPublicKeyToken());

          return (portableKeyToken == publickeytoken);
        }
        return true;
      }
      catch (Exception)
      {
      }
      return false;
    }
    public bool LoadFile(string filename, string version, string publickeytoken)
    {
      return LoadFile(filename, version, publickeytoken, string.Empty);
    }
    public bool LoadFile(string filename)
    {
      return LoadFile(filename, string.Empty, string.Empty, string.Empty);
    }

    public Assembly Assembly
    {
      get { return m_Assembly; }
    }
    public IAssemblyInfo AssemblyInfo
    {
      get { return new CAssemblyInfoReader(m_Assembly); }
    }
  }

  public class CAssemblyLoadTracer : IAssemblyObserver
  {
    public void Observe(Assembly assembly)
    {
    }
  }

  public class CCurrentDomainAssemblyResolver : IAssemblyResolver
  {
    public Assembly Resolve(string fullname)
    {
      Assembly[] assemblies = AppDomain.CurrentDomain.GetAssemblies();
      foreach (Assembly assembly in assemblies)
        if (fullname == assembly.FullName)
          return assembly;
      return null;
    }
  }

  public class CKnownAssemblyResolver : IAssemblyResolver
  {
    #region ctor
    private CFileResolver m_FileResolver = null;

    private CKnownAssemblyResolver()
    {
    }
    public CKnownAssemblyResolver(CFileResolver fileResolver)
    {
      m_FileResolver = fileResolver;
    }
    #endregion

    public virtual Assembly Resolve(string fullname)
    {
      string name = string.Empty;
      string version = string.Empty;
      string culture = string.Empty;
      string publickeytoken = string.Empty;
      if (CAssemblyLoader.ParseAssemblyName(fullname, ref name, ref version, ref publickeytoken, ref culture) == false)
        return null;

      name += ".dll";
      Assembly assembly = null;

      int index = -1;
      while (assembly == null)
      {
        index = m_FileResolver.Find(index + 1, name);
        if (index == -1)
          return null;
        
        string path = m_FileResolver.Path(index, name);

        try
        {
          CAssemblyLoader assemHandler = new CAssemblyLoader();
          if (assemHandler.LoadFile(path, version, publickeytoken, culture))
            assembly = assemHandler.Assembly;
        }
        catch (Exception)
        {
        }
      }

      return assembly;
    }
  }

  public class CReferencedAssembliesResolver : CKnownAssemblyResolver
  {
    private Assembly m_Assembly = null;

    #region ctor
    public CReferencedAssembliesResolver(CFileResolver fileResolver)
      : base(fileResolver)
    {
      m_Assembly = Assembly.GetExecutingAssembly();
    }
    public CReferencedAssembliesResolver(Assembly assembly, CFileResolver fileResolver)
      : base(fileResolver)
    {
      m_Assembly = assembly;
    }
    #endregion

    public override Assembly Resolve(string fullname)
    {
      Assembly assembly = (m_Assembly != null) ? m_Assembly : Assembly.GetExecutingAssembly();
      AssemblyName[] assemblyNames = assembly.GetReferencedAssemblies();

      Assembly asm = null;
      foreach (AssemblyName assemblyName in assemblyNames)
      {
        if (assemblyName.FullName != fullname)
          continue;

        asm = base.Resolve(fullname);
        if (asm != null)
          return asm;
      }

      return null;
    }
  }
}
