/*
 * Holds a Modbus node's ID and name, fixed at construction, plus a visibility flag that callers
 * may change.
 */
namespace CalraVia.GUIMasterCommon
{
    public class ModBusNode
    {
        public string Name { get; private set; }
        public string ID { get; private set; }
        public bool IsVisible { get; set; }

        public ModBusNode(string id, string name, bool isVisible)
        {
            ID = id;
            Name = name;
            IsVisible = isVisible;
        }
    }
}
