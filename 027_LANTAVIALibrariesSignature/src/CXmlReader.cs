/*
 * Static helpers that read a string value from an XML node.
 */
using System.Xml;

namespace LANTAVIA.Libraries.Signature
{
	/// <summary>
	/// Summary description for CXmlReader.
	/// </summary>
	public abstract class CXmlReader
	{
    /// <summary>
    /// Uses key as an XPath relative to node, or node itself when key is empty. It then returns the
    /// named attribute's value or, with no attribute name, the inner text. A null node, an
    /// unmatched path or a missing attribute each give defValue. Example: key "limit" and attrib
    /// "max" on &lt;m&gt;&lt;limit max="5"/&gt;&lt;/m&gt; return "5".
    /// </summary>
    public static string GetValue(XmlNode node, string key, string attrib, string defValue)
    {
      if (node == null) return defValue;

      XmlNode elem = (key == string.Empty) ? node : node.SelectSingleNode(key);
      if (elem == null) return defValue;

      if (attrib != string.Empty)
      {
        XmlAttribute attr = elem.Attributes[attrib];
        if (attr == null) return defValue;
        return attr.Value;
      }
      
      return elem.InnerText;
    }

    public static string GetValue(XmlNode node, string key, string attrib)
    {
      return GetValue (node, key, attrib, string.Empty);
    }

    public static string GetValue(XmlNode node, string key)
    {
      return GetValue (node, key, string.Empty, string.Empty);
    }
  }
}
