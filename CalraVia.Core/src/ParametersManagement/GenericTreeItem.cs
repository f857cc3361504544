using System.Collections.Generic;

namespace CalraVia.Core.ParametersManagement
{
    /// <summary>
    /// A node of a tree shown for selection: the item it stands for, its text, its check state and
    /// its child nodes.
    /// </summary>
    public class GenericTreeItem
    {
        private List<GenericTreeItem> _children = new List<GenericTreeItem>();

        /// <summary>
        /// The category or parameter this node stands for.
        /// </summary>
        public TreeLinkedItem LinkedItem { get; set; }

        public string Desc { get; set; }

        /// <summary>
        /// Null while the user has not chosen.
        /// </summary>
        public bool? IsChecked { get; set; }

        public List<GenericTreeItem> Children
        {
            get { return _children; }
            set { _children = value; }
        }
    }
}
