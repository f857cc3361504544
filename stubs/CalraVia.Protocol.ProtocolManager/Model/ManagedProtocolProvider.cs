// Stand-in for the protocol manager library CalraVia.Protocol.ProtocolManager (device communication,
// not in the repository), written from its callers in the main program; the device is a folder
// (stubs/FolderDevice).
namespace CalraVia.Protocol.ProtocolManager.Model
{
    /// <summary>
    /// The protocol family a device is managed with.
    /// </summary>
    public enum ManagedProtocolProvider
    {
        NotSpecified,
        None,
        CONTROLIF,
        DEVICEPROTOCOL,
        BASHE,
        BTESU,
        MODBUS,
        NOSBADSIM4,
    }
}
