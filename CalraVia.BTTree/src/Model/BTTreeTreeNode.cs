/*
 * Builds one tree node, and all its descendants, from an XML element. Each attribute is read with
 * a fallback default. Missing id, or missing text on a node that is not linked, raises
 * BTException. Every child is registered by id in the shared Hashtable while the recursion runs.
 * GetNodeDescription produces the display text from the text id, optional localization and the
 * count.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Xml;
using CalraVia.BTTree.Localization;
using CalraVia.Core.Exceptions;
using CalraVia.GUI.Template.v2.TreeView;

namespace CalraVia.BTTree.Model
{
  public class BTTreeTreeNode : BTTreeNode
  {
    private const string BTTREE_XML_ATTRIBUTE_VISIBLE = "visible";

    private string _id;
    private string _imageName;
    private string _imagePath;
    private bool _isRoot;
    private string _fatherId;
    private List<BTTreeTreeNode> _childNodes = null;
    private string _linkedCategory = null;
    private bool _isDynamic;
    private int _count = 0;
    private bool _visible;

    public int Count
    {
      get
      {
        return _count;
      }
      set
      {
        _count = value;
      }
    }

    /// <summary>
    /// True when LinkedCategory is non-empty. Such nodes get their text from the linked side and
    /// are skipped by language and style resets.
    /// </summary>
    public bool isLinked
    {
      get
      {
        return !string.IsNullOrEmpty(_linkedCategory);
      }
    }

    public bool Visible
    {
      get { return _visible; }
      set { _visible = value; }
    }

    public List<BTTreeTreeNode> ChildNodes
    {
      get { return _childNodes; }
      set { _childNodes = value; }
    }

    public string Id
    {
      get { return _id; }
      set { _id = value; }
    }

    public string ImageName
    {
      get { return _imageName; }
      set { _imageName = value; }
    }

    public string ImagePath
    {
      get { return _imagePath; }
      set { _imagePath = value; }
    }

    public string FatherId
    {
      get { return _fatherId; }
      set { _fatherId = value; }
    }

    public bool IsRoot
    {
      get { return _isRoot; }
      set { _isRoot = value; }
    }

    public string TextId { get; set; }

    public string LinkedCategory
    {
      get { return _linkedCategory; }
      set { _linkedCategory = value; }
    }

    public bool IsDynamic
    {
      get { return _isDynamic; }
      set { _isDynamic = value; }
    }

    /// <summary>
    /// No image name gives null, and no path gives the bare name. For example, path "icons" with
    /// name "a.png" gives "icons/a.png".
    /// </summary>
    public string ImageFullPath
    {
      get
      {
        if (string.IsNullOrEmpty(_imageName))
        {
          return null;
        }
        if (string.IsNullOrEmpty(_imagePath))
        {
          return _imageName;
        }

        return Path.Combine(_imagePath, _imageName);
      }
    }

    internal bool LocalizeTag
    {
      get;
      set;
    }

    /// <summary>
    /// Localizes TextId only when LocalizeTag is set. The count is appended only when it is above
    /// 0, so "Items" with count 2 becomes "Items (2)", while 0 or -1 add nothing.
    /// </summary>
    internal string GetNodeDescription()
    {
      string nodeText = this.TextId;
      if (LocalizeTag)
      {
        nodeText = Localize.GetString(this.TextId);
      }
      return (_count > 0) ? string.Format("{0} ({1})", nodeText, _count.ToString()) : nodeText;
    }

    public BTTreeTreeNode()
    {
    }

    /// <summary>
    /// _count starts at -1, so the text set below carries no count suffix.
    /// </summary>
    public BTTreeTreeNode(XmlNode node, bool isroot, string imagePath, string nodeClass, string fatherId, bool isDynamic, Hashtable htNodes, bool localize)
    {
      _count = -1;
      _fatherId = fatherId;
      _isDynamic = isDynamic;
      LocalizeTag = localize;

      /// Reading node id
      string attributeName = "id";
      if (node.Attributes[attributeName] != null)
      {
        _id = node.Attributes[attributeName].Value;
      }
      else
      {
        throw new BTException(string.Format(Localize.GetString("err.attributeMandatory"), attributeName, node.Name));
      }

      /// Checking if node is linked to other bttree
      _linkedCategory = string.Empty;
      if (node.Attributes["linkedCategory"] != null)
      {
        _linkedCategory = node.Attributes["linkedCategory"].Value;
      }

      /// Reading node text.
      attributeName = "text";
      if (node.Attributes[attributeName] != null)
      {
        TextId = node.Attributes[attributeName].Value;

        /// Setting the node text.
        this.Text = GetNodeDescription();
      }
      else
      {
        // A linked node may omit text and starts blank. Any other node without text throws.
        if (!string.IsNullOrEmpty(_linkedCategory))
        {
          TextId = string.Empty;
          this.Text = string.Empty;
        }
        else
        {
          throw new BTException(string.Format(Localize.GetString("err.attributeMandatory"), attributeName, node.Name));
        }
      }

      /// Reading node image information.
      _imageName = "Image.bullet_ball_glass_blue"; //default value
      if (node.Attributes["imageName"] != null)
      {
        _imageName = node.Attributes["imageName"].Value;
      }
      // A node's own imagePath attribute overrides the path passed in.
      if (node.Attributes["imagePath"] != null)
      {
        _imagePath = node.Attributes["imagePath"].Value;
      }
      else
      {
        _imagePath = imagePath;
      }

      /// Setting if the node is the BTTree's root node.
      this._isRoot = isroot;
      // Root nodes have no father, whatever was passed in.
      if (this._isRoot)
      {
        _fatherId = null;
      }

      //Reading node class
      if (node.Attributes["class"] != null)
      {
        _nodeClass = node.Attributes["class"].Value;
      }
      else
      {
        _nodeClass = nodeClass;
      }

      //Reading node visibility
      _visible = true;
      if (node.Attributes[BTTREE_XML_ATTRIBUTE_VISIBLE] != null)
      {
        // An unparsable value leaves the node visible. "false" hides it, and "abc" keeps it
        // visible.
        if (!Boolean.TryParse(node.Attributes[BTTREE_XML_ATTRIBUTE_VISIBLE].Value, out _visible))
          _visible = true;
      }

      ///Looking for other node: BTTree is a tree, so more node could be present.
      if (this._childNodes == null)
      {
        this._childNodes = new List<BTTreeTreeNode>();
      }

      // Children receive the passed-in imagePath and nodeClass, not this node's own overrides, and
      // this node's id as father. Hashtable.Add throws ArgumentException on a duplicate id. Only
      // children are registered here, not this node.
      foreach (XmlNode childNode in node.SelectNodes("node"))
      {
        var child = new BTTreeTreeNode(childNode, false, imagePath, nodeClass, _id, _isDynamic, htNodes, localize);
        this._childNodes.Add(child);
        htNodes.Add(child.Id, child);
      }

      // if node is dynamic node and have not fatherId configured, use the node parent information
      if (this._isDynamic)
      {
        attributeName = "fatherId";
        if (node.Attributes[attributeName] != null)
        {
          this._fatherId = node.Attributes[attributeName].Value;
        }
      }
    }

    /// <summary>
    /// Overload with no father id.
    /// </summary>
    public BTTreeTreeNode(XmlNode node, bool isroot, string imagePath, string nodeClass, bool isDynamic, Hashtable htNodes, bool localize) :
      this(node, isroot, imagePath, nodeClass, null, isDynamic, htNodes, localize)
    {
    }

    /// <summary>
    /// Overload for a node that has no father id and is not dynamic.
    /// </summary>
    public BTTreeTreeNode(XmlNode node, bool isroot, string imagePath, string nodeClass, Hashtable htNodes, bool localize) :
      this(node, isroot, imagePath, nodeClass, null, false, htNodes, localize)
    {
    }
  }
}
