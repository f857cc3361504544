namespace CalraVia.GUI.Template.v2.TreeView
{
    /// <summary>
    /// A tree node styled by the theme through its class (Default, NodeValid, NodeWarning,
    /// NodeNotValid, NodeModified, ...).
    /// </summary>
    public class BTTreeNode : System.Windows.Forms.TreeNode
    {
        protected string _nodeClass;

        /// <summary>
        /// Name of the theme style the node is drawn with.
        /// </summary>
        public string NodeClass
        {
            get { return _nodeClass; }
            set { _nodeClass = value; }
        }
    }
}
