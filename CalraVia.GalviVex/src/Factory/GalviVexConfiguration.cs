using System.Xml;
using CalraVia.Core.SDCCore;

namespace CalraVia.GalviVex.Factory
{
    /// <summary>
    /// Configuration of a parameter grid, read from its item element of the module XML
    /// (&lt;galvivex id=".." xmlfilename="parameters file, relative to the base path"/&gt;).
    /// </summary>
    public class GalviVexConfiguration : SDCComponentConfiguration
    {
        private const string XML_ATTRIBUTES_XMLFILENAME = "xmlfilename";

        /// <summary>
        /// The attribute xmlfilename is required; without it the configuration is not read.
        /// </summary>
        public GalviVexConfiguration(XmlNode n)
        {
            XmlParametersPath = n.Attributes[XML_ATTRIBUTES_XMLFILENAME].Value;
        }

        /// <summary>
        /// Path of the parameters file, relative to the base path of the program.
        /// </summary>
        public string XmlParametersPath { get; private set; }
    }
}
