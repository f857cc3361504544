// Stand-in for the protocol manager library CalraVia.Protocol.ProtocolManager (device communication,
// not in the repository), written from its callers in the main program; the device is a folder
// (stubs/FolderDevice).
namespace CalraVia.Protocol.ProtocolManager.Model
{
    /// <summary>
    /// The protocol family a device is managed with. The settings name a family BTesu, Modbus or
    /// PelsaRio, the director switches on BTESU, MODBUS and NOSBADSIM4: each pair is one value.
    /// </summary>
    public enum ManagedProtocolProvider
    {
        NotSpecified,
        None,
        CONTROLIF,
        DEVICEPROTOCOL,
        BASHE,
        BTESU,
        BTesu = BTESU,
        MODBUS,
        Modbus = MODBUS,
        NOSBADSIM4,
        PelsaRio = NOSBADSIM4
    }
}
