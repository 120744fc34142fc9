/*
 * Signs and verifies a set of files listed in an XML document of "file" elements, each with a
 * "name" attribute. Signing first puts each file's signature in that element's "signature"
 * attribute, then signs the whole list and stores that signature on the root. This order matters
 * because the list signature covers the per-file signatures. Verifying reverses it: the root
 * signature is checked against the document with that attribute removed, then each file against
 * its own attribute. Keys are CXmlCryptoService objects, and subclasses change loading and
 * per-file checking through the virtual methods.
 */
using System;
using System.IO;
using System.Xml;

namespace LANTAVIA.Libraries.Signature
{
	/// <summary>
	/// Summary description for CXmlSignedFileProvider.
	/// </summary>
	public class CXmlSignedFileProvider
	{
    private const	string cFile = "file";                 
    private const	string cSignature = "signature";
    protected const	string cName = "name";

    private const string cEmptyFileList = "<?xml version=\"1.0\" encoding=\"utf-8\" ?>" +
                                          "<files></files>";

    // construction
    public CXmlSignedFileProvider()
    {
    }

    // implementation
    protected CXmlCryptoService CreateCryptoService(string keySource, bool keyFromFile, bool publicOnly)
    {
      if (!keyFromFile) return new CXmlCryptoService (keySource, false);
      
      if (Path.GetExtension(keySource) == ".snk") 
        return new CSnkFileCryptoService(keySource, publicOnly);

      return new CXmlCryptoService (keySource, true);
    }

    protected bool SignFileList(CXmlCryptoService privateKey, XmlDocument document)
    {
      CCryptoServiceProvider provider = new CCryptoServiceProvider();
      // The signature covers the document before its own attribute is added; VerifyFileList
      // removes that attribute before checking to match.
      byte[] signatureInfo = provider.Sign(document.OuterXml, privateKey);

      XmlNode elt = document.DocumentElement;
      XmlAttribute att = document.CreateAttribute(cSignature);
      att.Value = CCryptoServiceProvider.ByteArrayToString(signatureInfo);
      elt.Attributes.Append(att);
      return true;
    }

    protected bool SignFiles(string targetDir, CXmlCryptoService privateKey, XmlNodeList fileList)
    {
      CFileCryptoProvider fileProvider = new CFileCryptoProvider();
      for (int count = 0; count < fileList.Count; ++count)
      {
        XmlNode elt = fileList[count];
        // Names are resolved against targetDir. An existing signature attribute is overwritten, so
        // re-signing a list replaces old values.
        string filename = CXmlReader.GetValue(elt, string.Empty, cName);
        string pathAndFilename = Path.Combine(targetDir, filename);
        byte[] signatureInfo = fileProvider.Sign(pathAndFilename, privateKey);
        XmlAttribute att = elt.Attributes[cSignature];
        if (att == null)
        {
          att = elt.OwnerDocument.CreateAttribute(cSignature);
          elt.Attributes.Append(att);
        }
        att.Value = CCryptoServiceProvider.ByteArrayToString(signatureInfo);
      }
      return true;
    }

    protected bool VerifyFromSource(string sourceDir, CXmlCryptoService publicKey, string fileListSource)
    {
      try
			{
				XmlDocument document = new XmlDocument();
        document.XmlResolver = null;
        LoadFromSource(document, fileListSource);
        XmlNodeList fileList = document.DocumentElement.GetElementsByTagName(cFile);
        // A list with no file elements is rejected rather than counted as valid.
        if (fileList.Count == 0) return false;
        // A null key skips the list signature check and leaves everything to VerifyFiles.
        if ((publicKey != null) && 
          (!VerifyFileList(publicKey, document))) return false;
        return VerifyFiles(sourceDir, publicKey, fileList);
			}
			catch(Exception)
			{
        // only statement
			}
			return false;
    }

    // virtual
    protected virtual bool VerifyFileList(CXmlCryptoService publicKey, XmlDocument document)
    {
      XmlNode document_element = document.DocumentElement;
      string signature = CXmlReader.GetValue(document_element, string.Empty, cSignature);
      // The attribute is removed before serializing so OuterXml matches the text SignFileList
      // signed; this changes the loaded document. A missing attribute yields an empty signature
      // string.
      document_element.Attributes.RemoveNamedItem(cSignature);

      CCryptoServiceProvider provider = new CCryptoServiceProvider();
      return provider.Verify(document.OuterXml, publicKey, CCryptoServiceProvider.StringToByteArray(signature));
    }

    protected virtual bool VerifyFiles(string sourceDir, CXmlCryptoService publicKey, XmlNodeList fileList)
    {
      CFileCryptoProvider fileProvider = new CFileCryptoProvider();
      for (int count = 0; count < fileList.Count; ++count)
      {
        XmlNode elt = fileList[count];
        string filename = CXmlReader.GetValue(elt, string.Empty, cName);
        string signature = CXmlReader.GetValue(elt, string.Empty, cSignature);

        string pathAndFilename = Path.Combine(sourceDir, filename);
        // Stops at the first file whose signature fails, so later files are not checked.
        if (!fileProvider.Verify(pathAndFilename, publicKey, CCryptoServiceProvider.StringToByteArray(signature))) return false;
      }
      return true;
    }

    protected virtual CXmlCryptoService CreateCryptoService(string source)
    {
      return new CXmlCryptoService (source, true);
    }

    protected virtual void LoadFromSource(XmlDocument document, string source)
    {
      document.Load (source);
    }


    // interface
    public bool Sign(string targetDir, string listFile, string privateKeySource, bool keyFromFile)
    {
      // Returns false before loading when the list file is missing, the key source is empty, or a
      // key file is expected but absent. Because && binds tighter than ||, the file check applies
      // only when keyFromFile is true.
      if (!File.Exists(listFile)) return false;
      if ((privateKeySource == string.Empty) || (keyFromFile == true) && (!File.Exists (privateKeySource))) return false;

      // Key creation runs before the try block, so its exceptions reach the caller.
      CXmlCryptoService privateKey = CreateCryptoService(privateKeySource, keyFromFile, false);
      try
			{
				XmlDocument document = new XmlDocument();
        document.XmlResolver = null;
        document.Load (listFile);        
        XmlNodeList fileList = document.DocumentElement.GetElementsByTagName(cFile);
        if (fileList.Count == 0) return false;

        // Path.Combine returns listFile unchanged when it is rooted, as it is when called from the
        // other Sign overload. The signed list then overwrites the input file.
        string signedFile = Path.Combine(targetDir, listFile);

        if ((!SignFiles(targetDir, privateKey, fileList)) || 
          (!SignFileList(privateKey, document))) return false;

        // The document is saved only after both signing steps succeed. Any exception from signing
        // or saving returns false.
        document.Save(signedFile);
        return true;
			}
			catch(Exception)
			{
        // only statement
			}
      return false; 
    }

    public bool Sign(string targetDir, string listFile, string[] files, string privateKeySource, bool keyFromFile)
    {
      // An empty array returns false. Otherwise a fresh list is built from the names, saved to
      // targetDir and listFile as a full path, and signed by the other overload, which rewrites
      // that same file.
      if (files.Length == 0) return false;
      try
			{
				XmlDocument document = new XmlDocument();
        document.LoadXml (cEmptyFileList);
        XmlNode document_element = document.DocumentElement;

        for (int count = 0; count < files.Length; ++count)
        {
          XmlNode elt = document.CreateElement (cFile);
          XmlAttribute att = document.CreateAttribute(cName);
          att.Value = files[count];
          elt.Attributes.Append(att);
          document_element.AppendChild(elt);
        }

        string tmpFile = Path.GetFullPath(Path.Combine(targetDir, listFile));
        document.Save (tmpFile);

        return Sign(targetDir, tmpFile, privateKeySource, keyFromFile);
			}
			catch(Exception)
			{
        // only statement
			}
      return false; 
    }

    public bool Verify(string sourceDir, string listFile, string publicKeySource, bool keyFromFile)
    {
      string fileListSource = Path.Combine(sourceDir, listFile);
      if (!File.Exists(fileListSource)) return false;
      // Applies the same key source checks as Sign, with && binding before ||.
      if ((publicKeySource == string.Empty) || (keyFromFile == true) && (!File.Exists (publicKeySource))) return false;

      CXmlCryptoService publicKey = CreateCryptoService(publicKeySource, keyFromFile, true);
      return VerifyFromSource(sourceDir, publicKey, fileListSource); 
    }

    /// <summary>
    /// The public key comes from a named key in a satellite resource, so no key source checks are
    /// made. The list file must still exist under sourceDir.
    /// </summary>
    public bool Verify(string sourceDir, string listFile, CSateliteInfo sateliteInfo, string keyName)
    {
      string fileListSource = Path.Combine(sourceDir, listFile);
      if (!File.Exists(fileListSource)) return false;
      
      CXmlResourceCryptoService publicKey = new CXmlResourceCryptoService(sateliteInfo, keyName);
      return VerifyFromSource(sourceDir, publicKey, fileListSource); 
    }
  }
}
