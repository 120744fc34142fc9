/*
 * Extracts files embedded in a satellite assembly into a target directory, driven by that
 * assembly's "FileList.xml" resource. Read loads the list, stores the assembly and namespace in
 * fields, and runs the base VerifyFromSource with a null key, so the list signature is not
 * checked. The overridden VerifyFiles then copies each listed resource to disk instead of checking
 * signatures. The fields must be set by Read before VerifyFiles runs.
 */
using System;
using System.IO;
using System.Reflection;
using System.Xml;
using LANTAVIA.Libraries.Core;

namespace LANTAVIA.Libraries.Signature
{
	/// <summary>
	/// Summary description for CXmlSignedFileSatelite.
	/// </summary>
	public class CXmlSignedFileSatelite : CXmlSignedFileProvider
	{
    private const	string cFileListXml = "FileList.xml";

    private string m_Namespace = string.Empty;
    private Assembly m_Assembly = null;

    // construction
    public CXmlSignedFileSatelite() : base()
    {
    }

    // implementation
    protected bool Read(string assemblyName, string nameSpace, CSateliteInfo sateliteInfo, string targetDir)
    {
      try
			{
				CResourceStreamReader reader = new CResourceStreamReader(assemblyName, sateliteInfo);
        string xmlSource = reader.ReadXml(nameSpace, cFileListXml);
        // VerifyFiles reads these fields, so they are set before VerifyFromSource is called.
        m_Assembly = reader.Assembly; m_Namespace = nameSpace;
        return VerifyFromSource (targetDir, null, xmlSource);
			}
			catch(Exception)
			{
        // only statement
			}
			return false;
    }

    // overridden
    protected override bool VerifyFiles(string directory, CXmlCryptoService publicKey, XmlNodeList fileList)
    {
      CFileCryptoProvider fileProvider = new CFileCryptoProvider();
      CResourceStreamReader reader = new CResourceStreamReader(m_Assembly);

      for (int count = 0; count < fileList.Count; ++count)
      {
        XmlNode elt = fileList[count];
        string filename = CXmlReader.GetValue(elt, string.Empty, cName);
        string target = Path.Combine(directory, filename);
        // Each file name is also its resource name within m_Namespace. File.Create replaces any
        // existing target file.
        Stream source = reader.Read(m_Namespace, filename);
        BinaryReader br = new BinaryReader(source);

        FileStream fs = File.Create(target);
				BinaryWriter bw = new BinaryWriter(fs);
        // The whole resource is copied in one ReadBytes call sized by the stream length, so the
        // stream must support Length.
        int availables = (int) br.BaseStream.Length;
				bw.Write(br.ReadBytes(availables));
				bw.Close();
        br.Close();
      }
      return true;
    }

    protected override CXmlCryptoService CreateCryptoService(string source)
    {
      return new CXmlCryptoService (source);
    }

    /// <summary>
    /// The list arrives as XML text from the resource rather than as a path, so it is parsed with
    /// LoadXml.
    /// </summary>
    protected override void LoadFromSource(XmlDocument document, string source)
    {
      document.LoadXml (source);
    }

    // interface
    public bool Read(CSateliteInfo sateliteInfo, string targetDir)
		{
      // The assembly name is derived from the satellite namespace, as in the plain
      // CSateliteXmlReader Read.
      string nameSpace = sateliteInfo.SateliteNamespace;
			string assemblyName = CAssemblyLoader.NamespaceToAssemblyName(nameSpace);
			return Read(assemblyName, nameSpace, sateliteInfo, targetDir);
    }
  }
}
