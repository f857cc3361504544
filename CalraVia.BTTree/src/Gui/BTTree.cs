using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using CalraVia.BTTree.Model;

namespace CalraVia.BTTree.Gui
{
  /// <summary>
  /// The tree panel: a TreeView filling the control. InitComponent builds it; the manager fills it
  /// and restyles its nodes, and NodeSelected reports the node the user selects.
  /// </summary>
  public class BTTree : UserControl
  {
    public event TreeViewEventHandler NodeSelected;

    public TreeView treeView;

    public void InitComponent()
    {
      SuspendLayout();
      treeView = new TreeView();
      treeView.Dock = DockStyle.Fill;
      treeView.HideSelection = false;
      treeView.AfterSelect += treeView_AfterSelect;
      Controls.Add(treeView);
      Dock = DockStyle.Fill;
      ResumeLayout(false);
    }

    /// <summary>
    /// The tag the theme styles the tree view by.
    /// </summary>
    public void SetTreeviewTag(string tag)
    {
      treeView.Tag = tag;
    }

    public void SetImageList(ImageList imageList)
    {
      treeView.ImageList = imageList;
    }

    public void ClearNodes()
    {
      treeView.Nodes.Clear();
    }

    public void ExpandAll()
    {
      treeView.ExpandAll();
    }

    public void SelectNode(BTTreeTreeNode node)
    {
      treeView.SelectedNode = node;
    }

    public void SetTextNode(BTTreeTreeNode node, string text)
    {
      node.Text = text;
    }

    /// <summary>
    /// Relabels the node from the texts of the current language.
    /// </summary>
    public void SetTextNode(BTTreeTreeNode node)
    {
      node.Text = node.GetNodeDescription();
    }

    public bool SetFontColor(List<BTTreeTreeNode> nodes, Color color)
    {
      nodes.ForEach(node => node.ForeColor = color);
      return nodes.Count > 0;
    }

    public bool SetFontStyle(List<BTTreeTreeNode> nodes, FontStyle style)
    {
      nodes.ForEach(node => node.NodeFont = new Font(node.NodeFont ?? treeView.Font, style));
      return nodes.Count > 0;
    }

    public bool SetFontSize(List<BTTreeTreeNode> nodes, float size)
    {
      nodes.ForEach(node =>
      {
        Font font = node.NodeFont ?? treeView.Font;
        node.NodeFont = new Font(font.FontFamily, size, font.Style);
      });
      return nodes.Count > 0;
    }

    /// <summary>
    /// Takes the node out of the tree view; false when it is not shown.
    /// </summary>
    public bool RemoveNode(BTTreeTreeNode node)
    {
      if (node == null || node.TreeView != treeView)
      {
        return false;
      }
      node.Remove();
      return true;
    }

    /// <summary>
    /// Styles the control and its nodes, each by its class, with the theme of the trees.
    /// </summary>
    public void ApplyTheme()
    {
      if (BTTreeUtility.ThemeParser != null)
      {
        BTTreeUtility.ThemeParser.ApplyTheme(this);
      }
    }

    public void BeginUpdate()
    {
      treeView.BeginUpdate();
    }

    public void EndUpdateAndRefresh()
    {
      treeView.EndUpdate();
      treeView.Refresh();
    }

    public void UnInit()
    {
      treeView.AfterSelect -= treeView_AfterSelect;
      treeView.Nodes.Clear();
      Dispose();
    }

    private void treeView_AfterSelect(object sender, TreeViewEventArgs e)
    {
      if (NodeSelected != null)
      {
        NodeSelected(this, e);
      }
    }
  }
}
