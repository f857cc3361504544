namespace CalraVia.Core.ParametersManagement
{
    /// <summary>
    /// The item (category or parameter) a tree node is linked to, known by its id.
    /// </summary>
    public class TreeLinkedItem
    {
        public string Id { get; set; }
    }
}
