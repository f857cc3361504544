// Stand-in for the protocol manager library CalraVia.Protocol.ProtocolManager (device communication,
// not in the repository), written from its callers in the main program; the device is a folder
// (stubs/FolderDevice).
using System;
using System.Collections.Generic;
using System.IO;
using System.Windows.Forms;
using CalraVia.GUI.Template.v2;
using CalraVia.Protocol.ProtocolManager.Model;
using FolderDevice;

namespace CalraVia.Protocol.ProtocolManager
{
    /// <summary>
    /// Runs the operations queued on the device information in a modal dialog.
    /// </summary>
    public class ProtocolManager
    {
        public ProtocolManager()
        {
        }

        /// <summary>
        /// Shows the dialog that lists the operations of every device of mdev, runs them on the
        /// device folder and shows the result of each. completed is true when all succeeded and the
        /// user closed with OK. The files an upload receives go to the operation's folder, else to
        /// extraFolder, else to CalraViaReceived in the temporary folder. With exitOnFail the dialog
        /// closes at the first failure. The language, the device selection mode, the log folder and
        /// level, the time zone, the check mode and the post-wizard initialisation do not matter to
        /// the folder device.
        /// </summary>
        public void LaunchGUI(Form parent, BTThemeParser theme, string swName, string language, string brand, string extraFolder,
                              MultiDeviceInfo mdev, UPNPSelectionMode mode, string logFolder, short logLevel, string timeZone,
                              int checkMode, bool exitOnFail, bool runPostWizardInit, out bool completed)
        {
            Device device = new Device();
            string received = string.IsNullOrEmpty(extraFolder) ? Path.Combine(Path.GetTempPath(), "CalraViaReceived") : extraFolder;
            List<DeviceStep> steps = new List<DeviceStep>();
            foreach (SingleDeviceInfo deviceInfo in mdev.DeviceInfos)
            {
                foreach (ProtocolOperationInfo operation in deviceInfo.Operations)
                {
                    string folder = string.IsNullOrEmpty(operation.Folder) ? received : operation.Folder;
                    steps.Add(new DeviceStep(operation.OperationType.ToString(), CreateRun(device, deviceInfo, operation, folder)));
                }
            }
            completed = OperationsDialog.Run(parent, theme, swName + " - " + brand, steps, exitOnFail);
        }

        /// <summary>
        /// Downloads (DOWNLOADCONFIG, UPGRADE_FILE, DOWNLOAD_MY_UPGRADE) store the files carried;
        /// UPLOADCONFIG receives the configuration and the directories of the rx rules; MY_UPGRADE
        /// sends its files as a request and receives the directories they name, Upload only receives
        /// them, SetRowCfgAndWait only sends the request; the firmware updates store the files carried
        /// and install the managed firmware version.
        /// </summary>
        private static Func<string> CreateRun(Device device, SingleDeviceInfo deviceInfo, ProtocolOperationInfo operation, string folder)
        {
            switch (operation.OperationType)
            {
                case OperationType.UPLOADCONFIG:
                    return () => device.Fetch(operation.Files, operation.RulesRx, true, folder, operation.FileListRx);
                case OperationType.MY_UPGRADE:
                    return () => device.Queue(operation.Files) + "; " + device.Fetch(operation.Files, operation.RulesRx, false, folder, operation.FileListRx);
                case OperationType.Upload:
                    return () => device.Fetch(operation.Files, operation.RulesRx, false, folder, operation.FileListRx);
                case OperationType.SetRowCfgAndWait:
                    return () => device.Queue(operation.Files);
                case OperationType.UPDATEFIRMWARE:
                case OperationType.USB_FW_UPDATE:
                    return () => device.Store(operation.Files, operation.RulesTx) + "; " + device.InstallFirmware(deviceInfo.ManagedFirmwareVersion);
                case OperationType.DEVICEINFO:
                case OperationType.GET_INFO:
                    return () => deviceInfo.Describe(device);
                case OperationType.REBOOT:
                    return device.Reboot;
                case OperationType.CleanRxQueue:
                    return device.CleanRxQueue;
                default:
                    return () => device.Store(operation.Files, operation.RulesTx);
            }
        }
    }
}
