// Stand-in for the protocol manager library CalraVia.Protocol.ProtocolManager (device communication,
// not in the repository), written from its callers in the main program; the device is a folder
// (stubs/FolderDevice).
namespace CalraVia.Protocol.ProtocolManager.Model
{
    /// <summary>
    /// The place of the device in its system: on its own, or the master entry point of a
    /// matricial digital system.
    /// </summary>
    public enum DeviceContext
    {
        None,
        MasterEntryPoint
    }
}
