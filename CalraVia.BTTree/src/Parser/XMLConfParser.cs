using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Windows.Forms;
using System.Xml;
using CalraVia.BTTree.Model;
using CalraVia.Core.Utils;

namespace CalraVia.BTTree.Parser
{
  /// <summary>
  /// Builds the nodes of a tree from its XML file: each "node" element under the "bttree" root is a
  /// root node, its "node" children nest to any depth. A root node with dynamic="true" makes its
  /// whole branch dynamic.
  /// </summary>
  internal static class XMLConfParser
  {
    private const string BTTREE_XML_ROOT_NODES = "bttree/node";
    private const string BTTREE_XML_ATTRIBUTE_DYNAMIC = "dynamic";

    /// <summary>
    /// Reads the nodes and loads their images: the image file imagePath/imageName, under callerId,
    /// else the tree's own image of that name.
    /// </summary>
    internal static BTTreeNodeCollection ParseConfXml(XmlDocument doc, string callerId, string imageRoot, string defaultClass, bool localize)
    {
      var htNodes = new Hashtable();
      var rootNodes = new List<BTTreeTreeNode>();
      foreach (XmlNode node in doc.SelectNodes(BTTREE_XML_ROOT_NODES))
      {
        bool isDynamic = XmlPropertiesFileParser.GetAttributeValueFromXMLNode(node, BTTREE_XML_ATTRIBUTE_DYNAMIC, false);
        var root = new BTTreeTreeNode(node, true, imageRoot, defaultClass, isDynamic, htNodes, localize);
        htNodes.Add(root.Id, root);
        rootNodes.Add(root);
      }

      var collection = new BTTreeNodeCollection(rootNodes, htNodes, new ImageList() { ColorDepth = ColorDepth.Depth32Bit });
      foreach (BTTreeTreeNode node in collection.GetRowListOfNodes())
      {
        string key = node.ImageFullPath;
        if (key != null && !collection.ImageList.Images.ContainsKey(key))
        {
          Image image = File.Exists(key) ? BTUtil.SafeLoadImage(callerId, key) : global::BTTree.Images.ResourceManager.GetImage(node.ImageName);
          if (image == null)
          {
            continue;
          }
          collection.ImageList.Images.Add(key, image);
        }
        node.ImageKey = key;
        node.SelectedImageKey = key;
      }
      return collection;
    }
  }
}
