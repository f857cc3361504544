using System.Windows.Forms;
using CalraVia.BTTree.Model;
using CalraVia.Core.Resources;
using CalraVia.GUI.Template.v2;

namespace CalraVia.BTTree
{
  /// <summary>
  /// Helpers shared by the tree's manager and control.
  /// </summary>
  public static class BTTreeUtility
  {
    private static BTThemeParser _themeParser;

    /// <summary>
    /// The theme the tree controls are drawn with; null leaves them unstyled.
    /// </summary>
    public static BTThemeParser ThemeParser
    {
      get { return _themeParser; }
      set { _themeParser = value; }
    }

    /// <summary>
    /// The tree's own text table of the language (embedded resource BTTree.strings.&lt;langCode&gt;).
    /// </summary>
    public static TxtResourceManager GetResourceManager(string langCode)
    {
      return LanguageManager.InitLanguage("BTTree.Resources", string.Format("BTTree.strings.{0}", langCode), langCode);
    }

    /// <summary>
    /// Puts the visible root nodes of the collection in the tree view, each with its visible
    /// children at any depth. A hidden node hides its whole branch.
    /// </summary>
    public static void AddNodesToTreeView(TreeView treeView, BTTreeNodeCollection nodeCollection)
    {
      foreach (BTTreeTreeNode root in nodeCollection.RootNodes)
      {
        if (root.Visible)
        {
          AddChildNodes(root);
          treeView.Nodes.Add(root);
        }
      }
    }

    private static void AddChildNodes(BTTreeTreeNode node)
    {
      foreach (BTTreeTreeNode child in node.ChildNodes)
      {
        if (child.Visible)
        {
          AddChildNodes(child);
          node.Nodes.Add(child);
        }
      }
    }
  }
}
