/*
 * Loads an XML string embedded as a resource in a satellite assembly and keeps it for the
 * XmlString property. The public Read overloads get an assembly name from the satellite namespace,
 * optionally swapping one segment, or take a full assembly path. They then hand off to the
 * protected readers, which open the assembly through CResourceStreamReader. Each path returns true
 * only when a non-empty string was read. Any exception yields false, and XmlString then keeps
 * whatever was last stored.
 */
using System;
using LANTAVIA.Libraries.Core;

namespace LANTAVIA.Libraries.Signature
{
	/// <summary>
	/// Summary description for CSateliteXmlReader.
	/// </summary>
	public class CSateliteXmlReader
	{
    // member variables
    private string m_XmlString = string.Empty;

    // construction
    public CSateliteXmlReader()
    {    
    }

    // implementation
    protected bool Read(string xmlStringKey, string assemblyName, string nameSpace, CSateliteInfo sateliteInfo)
    {
      try
			{
				CResourceStreamReader reader = new CResourceStreamReader(assemblyName, sateliteInfo);
				m_XmlString = reader.ReadXml(nameSpace, xmlStringKey);
				// An empty resource counts as failure, even though m_XmlString has already been
				// overwritten with it.
				return (m_XmlString.Length > 0);
			}
			catch(Exception)
			{
        // only statement
			}
			return false;
    }

    protected bool ReadFrom(string xmlStringKey, string fullAssemblyPath, string nameSpace, byte[] requiredPublicKey)
    {
      try
			{
        CResourceStreamReader reader = new CResourceStreamReader(fullAssemblyPath);

        // A null key skips the check. Otherwise the loaded assembly's public key must match byte
        // for byte, with CArrayComparer returning 0, or nothing is read.
        if (requiredPublicKey != null)
        {
          byte[] pk = reader.Assembly.GetName().GetPublicKey();
          if (CArrayComparer.Compare(pk, requiredPublicKey) != 0) return false;
        }

				m_XmlString = reader.ReadXml(nameSpace, xmlStringKey);
				return (m_XmlString.Length > 0);
			}
			catch(Exception)
			{
        // only statement
			}
			return false;
    }

    // interface
    public bool Read(string xmlStringKey, CSateliteInfo sateliteInfo, string substitute)
    {
      string nameSpace = sateliteInfo.SateliteNamespace;
			string rootNamespace = nameSpace;
			string mainNamespace = sateliteInfo.MainNamespace;
			// The last segment of MainNamespace, dot included (".Core" from "A.B.Core"), is
			// replaced everywhere in the satellite namespace by "." plus substitute. So
			// "A.B.Core.License" with "Tools" gives "A.B.Tools.License". Only the assembly name is
			// taken from this; the resource is still read under the original namespace. With no
			// dot, the namespace is used unchanged.
			int nomeLenMinus = mainNamespace.LastIndexOf('.');
			if (nomeLenMinus >= 0)
			{
				string lastNamespace = mainNamespace.Substring(nomeLenMinus);
				rootNamespace = nameSpace.Replace(lastNamespace, '.' + substitute);
			}
			string assemblyName = CAssemblyLoader.NamespaceToAssemblyName(rootNamespace);

			return Read(xmlStringKey, assemblyName, nameSpace, sateliteInfo);
    }

    public bool Read(string xmlStringKey, CSateliteInfo sateliteInfo)
    {
      string nameSpace = sateliteInfo.SateliteNamespace;
			string assemblyName = CAssemblyLoader.NamespaceToAssemblyName(nameSpace);

			return Read(xmlStringKey, assemblyName, nameSpace, sateliteInfo);
    }

    public bool Read(string xmlStringKey, string fullAssemblyPath, string nameSpace, byte[] requiredPublicKey)
    {
      return ReadFrom(xmlStringKey, fullAssemblyPath, nameSpace, requiredPublicKey);
    }

    // properties
    public string XmlString
    {
      get { return m_XmlString; }
    }
  }
}
