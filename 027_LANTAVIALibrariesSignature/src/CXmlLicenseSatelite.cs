/*
 * Reads license XML from text instead of files by overriding LoadFromSource to parse strings. Each
 * Read overload gets the XML text from a different place and passes it to the shared
 * ReadFromSource. The sources are a direct string, the "License.xml" resource of a satellite found
 * by CSateliteInfo or by path, and a registry key read through CRegistryReader. Each overload
 * returns false as soon as fetching fails.
 */
using System.Xml;

namespace LANTAVIA.Libraries.Signature
{
	/// <summary>
	/// Summary description for CXmlLicenseSatelite.
	/// </summary>
	public abstract class CXmlLicenseSatelite : CXmlLicenseProvider
	{
    private const string cLicenceXml = "License.xml";

    // construction
    public CXmlLicenseSatelite()
    {    

    }

    // overridden
    protected override void LoadFromSource(XmlDocument document, string sourceXml)
    {
      document.LoadXml(sourceXml);
    }

    // interface
    public bool Read(string sourceXml)
		{
			return ReadFromSource(sourceXml);
    }

    public bool Read(CSateliteInfo sateliteInfo, string substitute)
    {
      CSateliteXmlReader reader = new CSateliteXmlReader();
      if (!reader.Read(cLicenceXml, sateliteInfo, substitute)) return false;
      return ReadFromSource(reader.XmlString);
    }

    public bool Read(CSateliteInfo sateliteInfo)
    {
      CSateliteXmlReader reader = new CSateliteXmlReader();
      if (!reader.Read(cLicenceXml, sateliteInfo)) return false;
      return ReadFromSource(reader.XmlString);
    }

    /// <summary>
    /// A non-null requiredPublicKey must match the assembly's public key before the resource is
    /// read.
    /// </summary>
    public bool Read(string fullAssemblyPath, string nameSpace, byte[] requiredPublicKey)
    {
      CSateliteXmlReader reader = new CSateliteXmlReader();
      if (!reader.Read(cLicenceXml, fullAssemblyPath, nameSpace, requiredPublicKey)) return false;
      return ReadFromSource(reader.XmlString);
    }

    public bool Read(string regKeyPath, CSateliteInfo sateliteInfo)
    {
      CRegistryReader reader = new CRegistryReader();
      if (!reader.Read(regKeyPath, sateliteInfo)) return false;
      return ReadFromSource(reader.XmlString);
    }

    public bool Read(string regKeyPath, ISNCryptoService publicKey)
    {
      CRegistryReader reader = new CRegistryReader();
      if (!reader.Read(regKeyPath, publicKey)) return false;
      return ReadFromSource(reader.XmlString);
    }
  }
}
