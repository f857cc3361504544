// Stand-in for the embedded BtESU wizard library calravia.BtESUWizard (not in the repository),
// written from its callers in the main program; the device is a folder (stubs/FolderDevice).
namespace calravia.BtESUWizard.model
{
    /// <summary>
    /// How the device is picked on the network; the device folder is the one device there is.
    /// </summary>
    public enum UPNPSelectionMode
    {
        A
    }
}
