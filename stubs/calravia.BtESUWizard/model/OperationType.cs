// Stand-in for the embedded BtESU wizard library calravia.BtESUWizard (not in the repository),
// written from its callers in the main program; the device is a folder (stubs/FolderDevice).
namespace calravia.BtESUWizard.model
{
    /// <summary>
    /// What an operation does on the device (see BtESUWizard.RunEmbedded for each one).
    /// </summary>
    public enum OperationType
    {
        Rx,
        Tx,
        UpdateCfg,
        TestConnectivity
    }
}
