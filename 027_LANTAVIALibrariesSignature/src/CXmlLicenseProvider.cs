/*
 * Parses a license XML document and exposes it to the CLicenseProvider base, both as
 * document-level items and as a list of modules. ReadFromSource loads the document through
 * LoadFromSource and collects "module" elements, falling back to "license" elements, then calls
 * the inherited Read. The base walks modules through ModuleCount and GetModuleReader.
 * GetModuleReader stores the chosen node in m_Module and returns this same object as
 * IModuleReader, so every module reader shares one cursor that each call moves. Rights and limits
 * lists come from the concrete subclass.
 */
using System;
using System.IO;
using System.Xml;

namespace LANTAVIA.Libraries.Signature
{
	/// <summary>
	/// Summary description for CXmlLicenseProvider.
	/// </summary>
	public abstract class CXmlLicenseProvider : CLicenseProvider, IModuleReader
	{
    protected abstract string[] GetRights { get; }
    protected abstract string[] GetLimits { get; }

    private const string cName = "name";
    private const string cLicense = "license";
    private const string cModule = "module";
    
    // member variables
    private XmlDocument m_Document = null;
    private XmlNodeList m_ModuleList = null;
    private XmlNode m_Module = null;

    // construction
    public CXmlLicenseProvider()
    {    
    }

    // implementation
    protected bool ReadFromSource(string source)
    {
      try
			{
        m_Document = new XmlDocument();
        // A null resolver stops loading from fetching external DTDs or entities.
        m_Document.XmlResolver = null;
        LoadFromSource(m_Document, source);
        
        m_ModuleList = m_Document.DocumentElement.GetElementsByTagName(cModule);
        // Module elements are searched under the root only. When there are none, license elements
        // anywhere in the document, the root included, become the list, so a file without modules
        // is read as a single module.
        if (m_ModuleList.Count == 0) m_ModuleList = m_Document.GetElementsByTagName(cLicense);

        return Read();
			}
			catch(Exception)
			{
        // only statement
			}         
			return false;
    }

    // virtual
    protected override string ReadLicenseItem(string key, string attrib)
    {
      return CXmlReader.GetValue(m_Document.DocumentElement, key, attrib);
    }

    protected override int ModuleCount
    {
      get 
      {
        if (m_ModuleList == null) return 0;
        return m_ModuleList.Count; 
      }
    }

    protected override IModuleReader GetModuleReader(int index)
    {
      // An out-of-range index clears the cursor, so later IModuleReader calls fall back to their
      // defaults through CXmlReader's null-node handling.
      if ((index < 0) || (index >= ModuleCount))
      {
        m_Module = null;
        return null;
      }
      m_Module = m_ModuleList[index];
      return this;
    }

    protected virtual void LoadFromSource(XmlDocument document, string source)
    {
      document.Load(source);
    }

    // static
    public static string CreateFileName(string appPath, string appName)
    {
      return Path.Combine(appPath, appName + ".xml");
    }

    // interface
    public bool Read(string filename)
    {
      // A missing file is reported as false before any parsing happens.
      if (!File.Exists(filename)) return false;
      return ReadFromSource(filename); 
    }

    // IModuleReader implementation
    string IModuleReader.ReadLicenseItem(string key, string attrib, string defValue)
    {
      return CXmlReader.GetValue(m_Module, key, attrib, defValue);
    }

    string IModuleReader.ReadLicenseItem(string key, string attrib)
    {
      return ((IModuleReader)this).ReadLicenseItem (key, attrib, string.Empty);
    }

    bool IModuleReader.IsGeneral 
    { 
      get { return ((IModuleReader)this).Name == "General"; }
    }

    string IModuleReader.Name 
    { 
      // The name is the module element's "name" attribute. Without one, the module counts as
      // General.
      get { return CXmlReader.GetValue(m_Module, string.Empty, cName, "General");	}
    }

    string IModuleReader.GlobalPublicKey
    {
      get { return m_PublicKey; }
    }

    string[] IModuleReader.GetRights
    {
      get { return GetRights; }
    }

    string[] IModuleReader.GetLimits
    {
      get { return GetLimits; }
    }
  }
}
