using System.Collections.Generic;

namespace CalraVia.Core.ParametersManagement
{
    /// <summary>
    /// The parameters of a device as a tree: categories, with their parameters below them.
    /// </summary>
    public class ParametersTree
    {
        private List<GenericTreeItem> _nodes = new List<GenericTreeItem>();

        /// <summary>
        /// The root nodes of the tree (categories and parameters).
        /// </summary>
        public List<GenericTreeItem> NodesTreeWithCategoriesAndParameters
        {
            get { return _nodes; }
            set { _nodes = value; }
        }
    }
}
