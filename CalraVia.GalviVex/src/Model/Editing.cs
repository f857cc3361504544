namespace CalraVia.GalviVex.Model
{
    /// <summary>
    /// What the user may change in a grid node: rows and tab pages, within their limits.
    /// </summary>
    internal class Editing
    {
        /// <summary>
        /// Defaults: rows cannot be added or removed, one page, no page settings (the rows sit
        /// directly under the data source).
        /// </summary>
        internal Editing()
        {
            AddOrRemoveItem = false;
            MaxItems = int.MaxValue;
            MaxPages = 1;
            MinPages = 1;
            TabPages = null;
        }

        internal bool AddOrRemoveItem { get; set; }

        internal int MaxItems { get; set; }

        internal int MaxPages { get; set; }

        internal int MinPages { get; set; }

        /// <summary>
        /// Settings of the tab pages; null when the node has none.
        /// </summary>
        internal TabPagesEditing TabPages { get; set; }
    }
}
