namespace CalraVia.Core.SDCCore
{
    /// <summary>
    /// Shown or hidden state of an item of the GUI (a tree node, a parameter), by id.
    /// </summary>
    public class GUIItemStatus
    {
        public GUIItemStatus(string id, string description, bool status)
        {
            Id = id;
            Description = description;
            Status = status;
        }

        public string Id { get; private set; }

        public string Description { get; private set; }

        /// <summary>
        /// True when the item is shown.
        /// </summary>
        public bool Status { get; private set; }
    }
}
