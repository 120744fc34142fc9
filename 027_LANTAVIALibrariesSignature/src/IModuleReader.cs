namespace LANTAVIA.Libraries.Signature
{
 /// <summary>
 /// Summary description for IModuleReader.
 /// </summary>
  public interface IModuleReader
  {
    // interface
    string ReadLicenseItem(string key, string attrib);
    string ReadLicenseItem(string key, string attrib, string defValue);
    
    // properties
    bool IsGeneral { get;}
    string Name { get;}
    string GlobalPublicKey { get;} // primary signature key
    string[] GetRights { get;}
    string[] GetLimits { get;}
  }
}
