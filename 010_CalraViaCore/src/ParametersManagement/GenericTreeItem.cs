using System.Collections.Generic;

namespace CalraVia.Core.ParametersManagement
{
    /// <summary>
    /// A node of a tree of items (categories and parameters) the user can tick.
    /// </summary>
    public class GenericTreeItem
    {
        private List<GenericTreeItem> _children = new List<GenericTreeItem>();

        public string Desc { get; set; }

        /// <summary>
        /// Ticked state; null when never set.
        /// </summary>
        public bool? IsChecked { get; set; }

        public List<GenericTreeItem> Children
        {
            get { return _children; }
        }
    }
}
