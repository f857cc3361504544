/*
 * Describes tab pages and the options for editing them. Each page carries an id, a display name, a
 * sort order and a selection flag. The editing settings hold drag-and-drop and rename switches
 * plus per-page item-count bounds.
 */
using CalraVia.GalviVex.Managers;
using CalraVia.GalviVex.Utility;
namespace CalraVia.GalviVex.Model
{
    internal class PMTabPage
    {
        #region private fields and properties
        internal int Id { get; set; }

        internal string Name { get; set; }

        internal int Order { get; set; }
        
        internal bool Selected { get; set; }

        #endregion

        #region constructors
        /// <summary>
        /// Private, so pages are created only through the public constructor, which chains here so
        /// every page starts unselected.
        /// </summary>
        private PMTabPage() 
        {
            this.Selected = false;
        }

        internal PMTabPage(int id, string name, int order) : this()
        {
            this.Id = id;
            this.Name = name;
            this.Order = order;
        }
        #endregion
    }

    internal class TabPagesEditing
    {
        #region private fields and properties
        internal bool AllowDragDrop { get; set; }

        internal bool AllowRename { get; set; }

        internal bool EnableRenameShortcut { get; set; }

        internal int MinItemsInPage { get; set; }

        internal int MaxItemsInPage { get; set; }
        
        #endregion

        #region constructors
        internal TabPagesEditing()
        {
            this.AllowDragDrop = true;
            this.AllowRename = false;
            this.EnableRenameShortcut = false;

            // The defaults allow at least one item per page, and int.MaxValue leaves the upper
            // bound effectively unlimited.
            this.MinItemsInPage = 1;
            this.MaxItemsInPage = int.MaxValue;
        }

        
        #endregion
    }
}
