using System.Xml;

namespace CalraVia.Core.Utils
{
    /// <summary>
    /// Reads settings from XML files.
    /// </summary>
    public class XmlPropertiesFileParser
    {
        #region Attributes

        /// <summary>
        /// The attribute's value; the default when the node is null or has no such attribute.
        /// </summary>
        public static string GetAttributeValueFromXMLNode(XmlNode node, string attributeName, string defaultValue)
        {
            XmlAttribute attribute = node != null && node.Attributes != null ? node.Attributes[attributeName] : null;
            return attribute != null ? attribute.Value : defaultValue;
        }

        /// <summary>
        /// The attribute read as a boolean; the default when it is missing or not a boolean.
        /// </summary>
        public static bool GetAttributeValueFromXMLNode(XmlNode node, string attributeName, bool defaultValue)
        {
            bool value;
            return bool.TryParse(GetAttributeValueFromXMLNode(node, attributeName, null), out value) ? value : defaultValue;
        }

        /// <summary>
        /// The attribute read as an integer; the default when it is missing or not an integer.
        /// </summary>
        public static int GetAttributeValueFromXMLNode(XmlNode node, string attributeName, int defaultValue)
        {
            int value;
            return int.TryParse(GetAttributeValueFromXMLNode(node, attributeName, null), out value) ? value : defaultValue;
        }

        #endregion
    }
}
