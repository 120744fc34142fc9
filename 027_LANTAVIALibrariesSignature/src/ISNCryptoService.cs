/*
 * Gives access to the RSACryptoServiceProvider holding an RSA key.
 */
namespace LANTAVIA.Libraries.Signature
{
 /// <summary>
 /// ISNCryptoService.
 /// </summary>
  public interface ISNCryptoService
  {
    System.Security.Cryptography.RSACryptoServiceProvider Provider { get;}
  }
}
