using System;

namespace CalraVia.GUI.CommonComponents.Grids.Misc
{
    /// <summary>
    /// The page a page manager (tabs) selected.
    /// </summary>
    public class PageManagerEventArgs : EventArgs
    {
        public PageManagerEventArgs(int selectedId)
        {
            SelectedId = selectedId;
        }

        /// <summary>
        /// Index of the selected page.
        /// </summary>
        public int SelectedId { get; private set; }
    }
}
