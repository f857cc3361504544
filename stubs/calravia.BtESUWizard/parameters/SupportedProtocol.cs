// Stand-in for the embedded BtESU wizard library calravia.BtESUWizard (not in the repository),
// written from its callers in the main program; the device is a folder (stubs/FolderDevice).
using System;

namespace calravia.BtESUWizard.parameters
{
    /// <summary>
    /// The transports a device may be reached by; the settings give them as a number.
    /// </summary>
    [Flags]
    public enum SupportedProtocol
    {
    }
}
