// Stand-in for the protocol manager library CalraVia.Protocol.ProtocolManager (device communication,
// not in the repository), written from its callers in the main program; the device is a folder
// (stubs/FolderDevice).
using CalraVia.Core.ParametersManagement;

namespace CalraVia.Protocol.ProtocolManager.Providers
{
    /// <summary>
    /// Raised with the device's parameters when their values have been read again.
    /// </summary>
    public delegate void ParametersUpdatedhandler(ParametersTree pars);
}
