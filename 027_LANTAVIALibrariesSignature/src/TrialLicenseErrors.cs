/*
 * Tracks a trial period by storing the first registration date under a SOFTWARE subkey of
 * HKEY_LOCAL_MACHINE built from company and product. The date is stored twice: as plain text and
 * RSA-encrypted. Register writes both values only when the key does not yet exist.
 * GetElapsedTrialDays decrypts the stored bytes and accepts the date only when they match the
 * plain value, returning elapsed days or a negative code. Those codes map to TrialLicenseErrors
 * and then to message keys. The RSA key is either written to the registry as tag-swapped XML or,
 * when UseKeyContainer is set, kept in a machine key container.
 */
using System;
using System.Security.Cryptography;
using System.Text;
using Microsoft.Win32;

namespace LANTAVIA.Libraries.Signature
{
  /// <summary>
  /// The values equal the negative codes returned by GetElapsedTrialDays, which
  /// ElapsedTrialDaysToTrialLicenseErrors matches numerically.
  /// </summary>
  public enum TrialLicenseErrors
  {
    None = 0,
    Expired = -1,
    Unregistered = -2,
    MissingDate = -3,
    InvalidDate = -4
  }

  /// <summary>
	/// Summary description for CTrialDays.
	/// </summary>
	public class CTrialDays
	{
    /// <summary>
    /// This is static and shared by every caller. Register and GetElapsedTrialDays must see the
    /// same setting, because one writes the key where the other looks for it.
    /// </summary>
    public static bool UseKeyContainer = false;

    private const string cRegisteredDate = "RegisteredDate";
    private const string cRegisteredDateKey = "RegisteredDateKey";
    private const string cRegisteredKeyInfo = "RegisteredKData";
    private const string cRegisteredDateFormat = "dd.MM.yyyy";
    private const int cMaxTrialDaysKey = 30; // 30 days trial license

    public const string cLicenseTrialExpiredKey = "LicenseTrialExpired";
    public const string cLicenseTrialUnregisteredKey = "LicenseTrialUnregistered";
    public const string cLicenseTrialMissingDateKey = "LicenseTrialMissingDate";
    public const string cLicenseTrialInvalidDateKey = "LicenseTrialInvalidDate";

    /// <summary>
    /// With aDirUnrecognisable true, the RSAKeyValue and Modulus tags are swapped for marker
    /// strings; false restores them. The two calls undo each other only while the key XML does not
    /// already contain the markers, and other elements keep their tags.
    /// </summary>
    private static string ReplaceTags(string aXmlRsaInfo, bool aDirUnrecognisable)
    {
      if (aDirUnrecognisable)
      {
        aXmlRsaInfo = aXmlRsaInfo.Replace("<RSAKeyValue>", "#LANTAVIA#");
        aXmlRsaInfo = aXmlRsaInfo.Replace("</RSAKeyValue>", "#-LANTAVIA#");
        aXmlRsaInfo = aXmlRsaInfo.Replace("<Modulus>", "#GenericHart5#");
        aXmlRsaInfo = aXmlRsaInfo.Replace("</Modulus>", "#-GenericHart5#");
      }
      else
      {
        aXmlRsaInfo = aXmlRsaInfo.Replace("#LANTAVIA#", "<RSAKeyValue>");
        aXmlRsaInfo = aXmlRsaInfo.Replace("#-LANTAVIA#", "</RSAKeyValue>");
        aXmlRsaInfo = aXmlRsaInfo.Replace("#GenericHart5#", "<Modulus>");
        aXmlRsaInfo = aXmlRsaInfo.Replace("#-GenericHart5#", "</Modulus>");
      }
      return aXmlRsaInfo;
    }

    /// <summary>
    /// Out-of-range input, negative error codes included, gives 0. For example, 12 elapsed days
    /// leaves 18, and 31 gives 0.
    /// </summary>
    public static int RemainingTrialDays(int aElapsedTrialDays)
    {
      if ((aElapsedTrialDays < 0) || (aElapsedTrialDays > cMaxTrialDaysKey))
        return 0;
      return (cMaxTrialDaysKey - aElapsedTrialDays);
    }

    /// <summary>
    /// Codes -1 to -4 map to their errors and counts above 30 to Expired. Everything else, other
    /// negatives included, maps to None; for example, 30 is still None.
    /// </summary>
    public static TrialLicenseErrors ElapsedTrialDaysToTrialLicenseErrors(int aElapsedTrialDays)
    {
      TrialLicenseErrors lErr = TrialLicenseErrors.None;
      switch (aElapsedTrialDays)
      {
        case -1: lErr = TrialLicenseErrors.Expired; break;
        case -2: lErr = TrialLicenseErrors.Unregistered; break;
        case -3: lErr = TrialLicenseErrors.MissingDate; break;
        case -4: lErr = TrialLicenseErrors.InvalidDate; break;
        default:
          if (aElapsedTrialDays > cMaxTrialDaysKey)
            lErr = TrialLicenseErrors.Expired;
          break;
      }
      return lErr;
    }

    /// <summary>
    /// None, or any unlisted value, returns an empty key.
    /// </summary>
    public static string TrialLicenseErrorsToMessageKey(TrialLicenseErrors aTrialLicenseError)
    {
      string lTrialLicErr = "";
      switch (aTrialLicenseError)
      {
        case TrialLicenseErrors.Expired: lTrialLicErr = cLicenseTrialExpiredKey; break;
        case TrialLicenseErrors.Unregistered: lTrialLicErr = cLicenseTrialUnregisteredKey; break;
        case TrialLicenseErrors.MissingDate: lTrialLicErr = cLicenseTrialMissingDateKey; break;
        case TrialLicenseErrors.InvalidDate: lTrialLicErr = cLicenseTrialInvalidDateKey; break;
      }
      return lTrialLicErr;
    }

    public static int GetElapsedTrialDays(string aCompany, string aProduct)
    {
      RegistryKey lRegKey = null;
      string lRegisteredDate = null;
      byte[] lRegisteredDateKey = null;
      string lRegisteredKeyInfo = null;
      string lKeyContainerName = null;

      // The container name is plain concatenation, so company "A" and product "B" give "AB".
      if (UseKeyContainer)
        lKeyContainerName = aCompany + aProduct;
      string regKeySoftware = "SOFTWARE\\\\" + aCompany + "\\\\" + aProduct;

      try
      {
        lRegKey = Registry.LocalMachine.OpenSubKey(regKeySoftware);
        // A missing key means Register has not run here, and is reported as -2, Unregistered.
        if (lRegKey == null)
          return -2;

        // Any exception while reading, such as a cast failing on a value of another type, is
        // swallowed. The values not yet read stay null, which the next check reports as -3.
        lRegisteredDate = (string)lRegKey.GetValue(cRegisteredDate);
        lRegisteredDateKey = (byte[])lRegKey.GetValue(cRegisteredDateKey);
        lRegisteredKeyInfo = (string)lRegKey.GetValue(cRegisteredKeyInfo);
      }
      catch
      {
      }
      finally
      {
        if (lRegKey != null) lRegKey.Close();
      }

      // Key info is required only when no key container is used, since the container otherwise
      // holds the key.
      if ((lRegisteredDate == null) || (lRegisteredDateKey == null) ||
          ((lRegisteredKeyInfo == null) && (lKeyContainerName == null)))
        return -3; // no valid license
      
      // decrypte the registered date
      string lDecryptedDate = RSADecryptBytesToString(lRegisteredKeyInfo, lRegisteredDateKey, lKeyContainerName);
      // Exceptions from decryption or ParseExact are not caught here and reach the caller. Only a
      // decrypted string that differs from the plain date gives -4.
      if (lDecryptedDate != lRegisteredDate)
        return -4; // the registered date is not valid

      // get the date
      DateTime lRegDate = DateTime.ParseExact(lRegisteredDate, cRegisteredDateFormat, null);
      DateTime lDate = DateTime.Today;
      // Days counts whole days from the stored date to today. A stored date after today gives a
      // negative count, such as -1, which ElapsedTrialDaysToTrialLicenseErrors maps to Expired.
      TimeSpan lPeriod = lDate.Subtract(lRegDate);

      return lPeriod.Days;
    }

    public static byte[] RSAEncrypt(byte[] aDataToEncrypt, RSAParameters aRSAKeyInfo, bool aDoOAEPPadding)
    {
      // create a new instance of RSACryptoServiceProvider
      RSACryptoServiceProvider lRSA = new RSACryptoServiceProvider();
      // The new provider's generated key is replaced by the imported parameters. Passing false for
      // padding selects PKCS#1 v1.5 rather than OAEP.
      lRSA.ImportParameters(aRSAKeyInfo);

      // encrypt the passed byte array and specify OAEP padding
      return lRSA.Encrypt(aDataToEncrypt, aDoOAEPPadding);
    }

    public static byte[] RSAEncryptStringToBytes(RegistryKey aRegKey, string aStringToEncrypt, string aKeyContainerName)
    {
      UnicodeEncoding lUE = new UnicodeEncoding();
      // The string is encoded as UTF-16 little-endian bytes, matching the UnicodeEncoding used
      // when decrypting.
      byte[] lData = lUE.GetBytes(aStringToEncrypt);

      RSACryptoServiceProvider lRSA;
      if (aKeyContainerName == null)
      {
        // create a new instance of RSACryptoServiceProvider
        lRSA = new RSACryptoServiceProvider();
      }
      else
      {
        // Container name
        CspParameters cspParams = new CspParameters();
        cspParams.KeyContainerName = aKeyContainerName;
        cspParams.Flags = CspProviderFlags.UseMachineKeyStore;
        // This static setting applies to every later RSACryptoServiceProvider created without
        // CspParameters in the process.
        RSACryptoServiceProvider.UseMachineKeyStore = true;
        lRSA = new RSACryptoServiceProvider(cspParams);
      }

      // Only public parameters are needed to encrypt. The result is stored as the
      // RegisteredDateKey value.
      byte[] lRegisteredDateKey = RSAEncrypt(lData, lRSA.ExportParameters(false), false);
      aRegKey.SetValue(cRegisteredDateKey, lRegisteredDateKey);

      if (aKeyContainerName == null)
      {
        // Without a container, the full private key must be kept so the date can be decrypted
        // later, so it is stored in the registry in tag-swapped form.
        string lRSAKeyInfo = lRSA.ToXmlString(true);
        lRSAKeyInfo = ReplaceTags(lRSAKeyInfo, true);
        aRegKey.SetValue(cRegisteredKeyInfo, lRSAKeyInfo);
        // clear the keys in memory
        lRSA.PersistKeyInCsp = false;
        // Setting PersistKeyInCsp to false before Clear keeps the temporary key from being saved
        // in the provider's store.
        lRSA.Clear();
      }
      return lRegisteredDateKey;
    }

    public static byte[] RSADecrypt(byte[] aDataToDecrypt, RSAParameters aRSAKeyInfo, bool aDoOAEPPadding)
    {
      // create a new instance of RSACryptoServiceProvider
      RSACryptoServiceProvider lRSA = new RSACryptoServiceProvider();
      lRSA.ImportParameters(aRSAKeyInfo);

      // decrypt the passed byte array and specify OAEP padding
      return lRSA.Decrypt(aDataToDecrypt, aDoOAEPPadding);
    }

    public static string RSADecryptBytesToString(string aKeyInfo, byte[] aDataToDecrypt, string aKeyContainerName)
    {
      RSACryptoServiceProvider lRSA = null;
      if (aKeyContainerName == null)
      {
        // create a new instance of RSACryptoServiceProvider
        lRSA = new RSACryptoServiceProvider();
        // Tags are restored before FromXmlString, because the stored XML holds the marker strings.
        aKeyInfo = ReplaceTags(aKeyInfo, false);
        lRSA.FromXmlString(aKeyInfo);
      }
      else
      {
        // Container name
        CspParameters cspParams = new CspParameters();
        cspParams.KeyContainerName = aKeyContainerName;
        cspParams.Flags = CspProviderFlags.UseMachineKeyStore;
        RSACryptoServiceProvider.UseMachineKeyStore = true;
        lRSA = new RSACryptoServiceProvider(cspParams);
      }

      // Decrypting needs the private parameters, hence ExportParameters(true).
      byte[] lDataDecrypted = RSADecrypt(aDataToDecrypt, lRSA.ExportParameters(true), false);
      UnicodeEncoding lUE = new UnicodeEncoding();
      string lDataString = lUE.GetString(lDataDecrypted);

      if (aKeyContainerName == null)
      {
        // clear the keys in memory
        lRSA.PersistKeyInCsp = false;
        lRSA.Clear();
      }
      return lDataString;
    }

    // interface
    public static void Register(string aCompany, string aProduct)
    {
      RegistryKey lRegKey = null;
      string lKeyContainerName = null;
      if (UseKeyContainer)
        lKeyContainerName = aCompany + aProduct;
      
      try
      {
        string regKeySoftware = "SOFTWARE\\\\" + aCompany + "\\\\" + aProduct;
        // The key is opened writable. An existing key is left untouched, so registering again
        // never resets the trial date.
        lRegKey = Registry.LocalMachine.OpenSubKey(regKeySoftware, true);
        if (lRegKey == null)
        {
          lRegKey = Registry.LocalMachine.CreateSubKey(regKeySoftware);
          DateTime lDate = DateTime.Today;
          string lRegisteredDate = lDate.ToString(cRegisteredDateFormat);
          // The plain date is written before the encrypted copy. If encryption throws, the
          // exception is swallowed and the key keeps only the date, which GetElapsedTrialDays
          // reports as -3.
          lRegKey.SetValue(cRegisteredDate, lRegisteredDate);
          RSAEncryptStringToBytes(lRegKey, lRegisteredDate, lKeyContainerName);
        }
      }
      catch
      {
      }
      finally
      {
        if (lRegKey != null) lRegKey.Close();
      }
    }
  }
}
