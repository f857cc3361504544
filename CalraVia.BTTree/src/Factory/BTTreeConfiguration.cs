using System.Xml;
using CalraVia.Core.SDCCore;
using CalraVia.Core.Utils;

namespace CalraVia.BTTree.Factory
{
  /// <summary>
  /// The configuration of a tree, from its element under the module XML's items
  /// (&lt;bttree id=".." xmlfilename="tree.xml"/&gt;): the tree file, relative to the base path.
  /// </summary>
  public class BTTreeConfiguration : SDCComponentConfiguration
  {
    private const string BTTREE_CONFIGURATION_XMLFILENAME = "xmlfilename";

    private string _xmlFileName;

    public BTTreeConfiguration(XmlNode node)
    {
      _xmlFileName = XmlPropertiesFileParser.GetAttributeValueFromXMLNode(node, BTTREE_CONFIGURATION_XMLFILENAME, string.Empty);
    }

    public string XmlFileName
    {
      get { return _xmlFileName; }
    }
  }
}
