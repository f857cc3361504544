using System.Collections;
using System.Collections.Generic;
using System.Windows.Forms;
using CalraVia.Core.SDCCore;

namespace CalraVia.BTTree.Model
{
  /// <summary>
  /// The nodes of one tree as the parser built them: the root nodes with their branches, every
  /// node by id, and the images the nodes show.
  /// </summary>
  public class BTTreeNodeCollection
  {
    private List<BTTreeTreeNode> _rootNodes;
    private Hashtable _htNodes;
    private ImageList _imageList;

    /// <summary>
    /// htNodes holds every node of the branches of rootNodes, roots included, keyed by id.
    /// </summary>
    public BTTreeNodeCollection(List<BTTreeTreeNode> rootNodes, Hashtable htNodes, ImageList imageList)
    {
      _rootNodes = rootNodes;
      _htNodes = htNodes;
      _imageList = imageList;
    }

    public List<BTTreeTreeNode> RootNodes
    {
      get { return _rootNodes; }
    }

    public ImageList ImageList
    {
      get { return _imageList; }
    }

    /// <summary>
    /// The node of that id, or null when the tree has none.
    /// </summary>
    public BTTreeTreeNode GetNode(string id)
    {
      return (id == null) ? null : _htNodes[id] as BTTreeTreeNode;
    }

    /// <summary>
    /// Every node, each root followed by its branch, in the order of the file.
    /// </summary>
    public List<BTTreeTreeNode> GetRowListOfNodes()
    {
      var list = new List<BTTreeTreeNode>();
      _rootNodes.ForEach(root => AddBranch(root, list));
      return list;
    }

    /// <summary>
    /// The node of that id, with its whole branch when extendToChild is set; empty for an unknown id.
    /// </summary>
    public List<BTTreeTreeNode> GetAffectedNodes(string id, bool extendToChild)
    {
      var list = new List<BTTreeTreeNode>();
      BTTreeTreeNode node = GetNode(id);
      if (node != null)
      {
        if (extendToChild)
        {
          AddBranch(node, list);
        }
        else
        {
          list.Add(node);
        }
      }
      return list;
    }

    /// <summary>
    /// Detaches every node from its parent node, so that the nodes can be put in the tree view again.
    /// </summary>
    public void ClearAllNodes()
    {
      GetRowListOfNodes().ForEach(node => node.Nodes.Clear());
    }

    /// <summary>
    /// Shows or hides the nodes named in the list; the other nodes keep their state.
    /// </summary>
    public void UpdateNodeStatus(List<GUIItemStatus> nodesStatus)
    {
      foreach (GUIItemStatus status in nodesStatus)
      {
        BTTreeTreeNode node = GetNode(status.Id);
        if (node != null)
        {
          node.Visible = status.Status;
        }
      }
    }

    /// <summary>
    /// The first visible root node, or null when every root is hidden.
    /// </summary>
    public BTTreeTreeNode GetFirstVisibleRootNode()
    {
      return _rootNodes.Find(root => root.Visible);
    }

    public void SetClassToAllNodes(string nodeClass)
    {
      GetRowListOfNodes().ForEach(node => node.NodeClass = nodeClass);
    }

    private static void AddBranch(BTTreeTreeNode node, List<BTTreeTreeNode> list)
    {
      list.Add(node);
      node.ChildNodes.ForEach(child => AddBranch(child, list));
    }
  }
}
