// Stand-in for the protocol manager library CalraVia.Protocol.ProtocolManager (device communication,
// not in the repository), written from its callers in the main program; the device is a folder
// (stubs/FolderDevice).
namespace CalraVia.Protocol.ProtocolManager.Model
{
    /// <summary>
    /// How the device is picked on the network; the device folder is the one device there is.
    /// </summary>
    public enum UPNPSelectionMode
    {
        AUTO,
        NONE,
        Partial
    }
}
