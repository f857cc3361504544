using System.IO;
using System.Linq;
using System.Xml;
using CalraVia.Core.Exceptions;

namespace CalraVia.Core.Utils
{
    /// <summary>
    /// Reads settings from XML files.
    /// </summary>
    public class XmlPropertiesFileParser
    {
        private const string APP_PARAMS_FILE_NAME = "appParams.xml";

        private readonly XmlDocument _doc = new XmlDocument();

        private XmlPropertiesFileParser(string fileName)
        {
            _doc.XmlResolver = null;
            _doc.Load(fileName);
        }

        /// <summary>
        /// Reads the application's settings, appParams.xml in the folder.
        /// </summary>
        public static XmlPropertiesFileParser GetAppParamsParserInstance(string folder)
        {
            return new XmlPropertiesFileParser(Path.Combine(folder, APP_PARAMS_FILE_NAME));
        }

        #region Settings

        /// <summary>
        /// The text of the node.
        /// </summary>
        /// <exception cref="BTException">The file has no such node.</exception>
        public string GetProperty(string xpath)
        {
            XmlNode node = _doc.SelectSingleNode(xpath);
            if (node == null)
                throw new BTException(string.Format("Setting {0} not found", xpath));

            return node.InnerText;
        }

        /// <summary>
        /// The text of the node; the default when the file has no such node.
        /// </summary>
        public string GetProperty(string xpath, string defaultValue)
        {
            return ExistNode(xpath) ? GetProperty(xpath) : defaultValue;
        }

        public int GetIntProperty(string xpath)
        {
            return int.Parse(GetProperty(xpath));
        }

        public bool GetBoolProperty(string xpath)
        {
            return bool.Parse(GetProperty(xpath));
        }

        public bool ExistNode(string xpath)
        {
            return _doc.SelectSingleNode(xpath) != null;
        }

        /// <summary>
        /// The attribute of each child element of the node, in document order; a child without the
        /// attribute gives the default. No node gives an empty list.
        /// </summary>
        public string[] GetNodeChildrenAttributeValueList(string xpath, string attributeName, string defaultValue)
        {
            XmlNode node = _doc.SelectSingleNode(xpath);
            if (node == null)
                return new string[0];

            return node.ChildNodes.OfType<XmlElement>().Select(child => GetAttributeValueFromXMLNode(child, attributeName, defaultValue)).ToArray();
        }

        public string[] GetNodeChildrenAttributeValueList(string xpath, string attributeName)
        {
            return GetNodeChildrenAttributeValueList(xpath, attributeName, null);
        }

        public string GetNodeAttribute(string xpath, string attributeName, string defaultValue)
        {
            return GetAttributeValueFromXMLNode(_doc.SelectSingleNode(xpath), attributeName, defaultValue);
        }

        public bool GetNodeAttribute(string xpath, string attributeName, bool defaultValue)
        {
            return GetAttributeValueFromXMLNode(_doc.SelectSingleNode(xpath), attributeName, defaultValue);
        }

        #endregion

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
