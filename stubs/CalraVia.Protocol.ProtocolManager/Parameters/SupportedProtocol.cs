// Stand-in for the protocol manager library CalraVia.Protocol.ProtocolManager (device communication,
// not in the repository), written from its callers in the main program; the device is a folder
// (stubs/FolderDevice).
using System;

namespace CalraVia.Protocol.ProtocolManager.Parameters
{
    /// <summary>
    /// The transports a device may be reached by; the settings give them as a number.
    /// </summary>
    [Flags]
    public enum SupportedProtocol
    {
        PELSARIO = 1
    }
}
