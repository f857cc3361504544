// Stand-in for the protocol manager library CalraVia.Protocol.ProtocolManager (device communication,
// not in the repository), written from its callers in the main program; the device is a folder
// (stubs/FolderDevice).
using CalraVia.Core.ParametersManagement;

namespace CalraVia.Protocol.ProtocolManager.Model
{
    /// <summary>
    /// A parameter of a Modbus device, as a node of its parameter tree is linked to it: its id,
    /// its register address and the value read.
    /// </summary>
    public class ModbusParameter : TreeLinkedItem
    {
        public string Address { get; set; }

        public string Value { get; set; }
    }
}
