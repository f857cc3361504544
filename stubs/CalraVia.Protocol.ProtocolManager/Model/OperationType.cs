// Stand-in for the protocol manager library CalraVia.Protocol.ProtocolManager (device communication,
// not in the repository), written from its callers in the main program; the device is a folder
// (stubs/FolderDevice).
namespace CalraVia.Protocol.ProtocolManager.Model
{
    /// <summary>
    /// What an operation does on the device (see ProtocolManager.LaunchGUI for each one).
    /// </summary>
    public enum OperationType
    {
        UPLOADCONFIG,
        DOWNLOADCONFIG,
        UPDATEFIRMWARE,
        DEVICEINFO,
        USB_FW_UPDATE,
        GET_INFO,
        UPGRADE_FILE,
        MY_UPGRADE,
        DOWNLOAD_MY_UPGRADE,
        REBOOT,
        SetRowCfgAndWait,
        Upload,
        CleanRxQueue
    }
}
