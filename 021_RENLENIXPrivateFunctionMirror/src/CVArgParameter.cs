/*
 * Parses a function argument of the form name<varg attr="..."/> into an XML element whose text is
 * the name and whose attributes carry settings such as property. If the text fails to parse as XML
 * the element is null, and every lookup returns an empty string.
 */
using System;
using System.Xml;

namespace RENLENIX.PrivateFunction.Mirror
{
	public class CVArgParameter
	{
        private XmlNode m_VArg = null;

        protected CVArgParameter() { }
        protected CVArgParameter(XmlNode node)
        {
            m_VArg = node;
        }
        /// <summary>
        /// Replaces each %info% with &lt;varg info=" and appends "/&gt; once, so Temp%info%abc
        /// becomes Temp&lt;varg info="abc"/&gt;; text without the marker is returned unchanged.
        /// </summary>
        public static string FromOldFashionedMasterStyle(string funcArgument)
        {
            int pos = funcArgument.IndexOf("%info%");
            if (pos == -1)
            {
                return funcArgument;
            }
            return funcArgument.Replace("%info%", "<varg info=\"") + "\"/>";
        }
        /// <summary>
        /// Only text that ends in /&gt; and contains &lt;varg is loaded as XML, with the part
        /// before &lt;varg as the name; any other text becomes the text of a new element with no
        /// attributes.
        /// </summary>
        public static CVArgParameter Parse(string funcArgument)
        {
            string ident = funcArgument;
            funcArgument = FromOldFashionedMasterStyle(funcArgument);
            XmlDocument doc = new XmlDocument();
            doc.XmlResolver = null;
            XmlElement verg = doc.CreateElement("varg");
            try
            {
                funcArgument = funcArgument.TrimEnd();
                if (funcArgument.EndsWith("/>"))
                {
                    int pos = funcArgument.IndexOf("<varg");
                    if (pos != -1)
                    {
                        ident = funcArgument.Substring(0, pos);
                        doc.LoadXml(funcArgument.Substring(pos));
                        verg = doc.DocumentElement;
                    }
                }
                verg.InnerText = ident;
            }
            catch (Exception)
            {
                verg = null;
            }

            return new CVArgParameter(verg);
        }
        
        /// <summary>
        /// False for plain names, because only an element loaded from XML can carry attributes.
        /// </summary>
        public bool IsVar { get { return m_VArg != null && m_VArg.Attributes.Count != 0; } }
        public string Value 
        { 
            get 
            { 
                if (m_VArg == null) 
                    return string.Empty; 
                return m_VArg.InnerText; 
            } 
        }
        public string GetValue(string identifier)
        {
            if (identifier == string.Empty)
            {
                return Value;
            }
            if (m_VArg == null)
            {
                return string.Empty;
            }
            XmlAttribute attribute = m_VArg.Attributes[identifier];
            if (attribute == null)
            {
                return string.Empty;
            }
            return attribute.Value;
        }
    }
}
