namespace CalraVia.GalviVex.Model
{
    /// <summary>
    /// A node of the parameters file (the tree node it is shown for).
    /// </summary>
    internal class Node
    {
        internal string NodeId { get; set; }

        internal NodeViewMode Mode { get; set; }
    }
}
