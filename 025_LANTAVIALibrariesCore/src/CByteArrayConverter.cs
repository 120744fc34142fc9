/*
 * Static conversions between byte arrays and strings in three forms: text through the default
 * encoding, lowercase hexadecimal, and Base64. A null array becomes an empty string and an empty
 * string becomes an empty array.
 */
using System;
using System.Text;

namespace LANTAVIA.Libraries.Core
{
  public class CByteArrayConverter
  {
    public static string ToString(byte[] bytes)
    {
      if (bytes == null)
        return string.Empty;

      // Encoding.Default depends on the platform, so FromString must run under the same default
      // for the bytes to round-trip.
      Encoding encoder = Encoding.Default;
      return encoder.GetString(bytes);
    }
    public static byte[] FromString(string byteString)
    {
      if (byteString == string.Empty)
      {
        byte[] byteResult = new byte[0];
        return byteResult;
      }

      Encoding encoder = Encoding.Default;
      return encoder.GetBytes(byteString);
    }

    public static string ToHexString(byte[] bytes)
    {
      if (bytes == null)
        return string.Empty;

      StringBuilder oSB = new StringBuilder();
      foreach (Byte b in bytes)
        oSB.Append(string.Format("{0:x2}", b));

      return oSB.ToString();
    }
    public static byte[] FromHexString(string hexString)
    {
      if (hexString == string.Empty)
      {
        byte[] byteResult = new byte[0];
        return byteResult;
      }

      // An odd length gets a leading zero, so "abc" becomes {0x0a, 0xbc}. Convert.ToByte throws on
      // characters that are not hexadecimal.
      if ((hexString.Length % 2) == 1)
        hexString = '0' + hexString;

      Byte[] bytes = new Byte[hexString.Length / 2];
      int num = 0;
      for (int i = 0; i < bytes.Length; i++, num += 2)
        bytes[i] = Convert.ToByte(hexString.Substring(num, 2), 16);

      return bytes;
    }
    public static string ToBase64String(byte[] bytes)
    {
      if (bytes == null)
        return string.Empty;

      return Convert.ToBase64String(bytes);
    }
    public static byte[] FromBase64String(string base64String)
    {
      if (base64String == string.Empty)
      {
        byte[] byteResult = new byte[0];
        return byteResult;
      }

      return Convert.FromBase64String(base64String);
    }
  }
}
