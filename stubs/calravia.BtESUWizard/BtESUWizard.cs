// Stand-in for the embedded BtESU wizard library calravia.BtESUWizard (not in the repository),
// written from its callers in the main program; the device is a folder (stubs/FolderDevice).
using System;
using System.Collections.Generic;
using System.IO;
using System.Windows.Forms;
using CalraVia.GUI.Template.v2;
using calravia.BtESUWizard.model;
using FolderDevice;

namespace calravia.BtESUWizard
{
    /// <summary>
    /// The wizard embedded in an application: runs the operations queued on the device information
    /// in a modal dialog.
    /// </summary>
    public class BtESUWizard
    {
        public BtESUWizard()
        {
        }

        /// <summary>
        /// Shows the dialog that lists the operations of every device of mdev, runs them on the
        /// device folder and shows the result of each. completed is true when all succeeded and the
        /// user closed with OK. The files Rx receives go to pluginUsrToolFolder (else to
        /// CalraViaReceived in the temporary folder). The language, the resources folder, the device
        /// selection mode, the log folder and level, the time zone and the check mode do not matter to
        /// the folder device.
        /// </summary>
        public void RunEmbedded(Form parent, BTThemeParser theme, string swName, string language, string brand, string resFolder,
                                string pluginUsrToolFolder, MultiDeviceInfo mdev, UPNPSelectionMode mode, string logFolder, short logLevel,
                                string timeZone, int checkMode, out bool completed)
        {
            Device device = new Device();
            string received = string.IsNullOrEmpty(pluginUsrToolFolder) ? Path.Combine(Path.GetTempPath(), "CalraViaReceived") : pluginUsrToolFolder;
            List<DeviceStep> steps = new List<DeviceStep>();
            foreach (SingleDeviceInfo deviceInfo in mdev.DeviceInfos)
            {
                foreach (ProtocolOperationInfo operation in deviceInfo.Operations)
                {
                    steps.Add(new DeviceStep(operation.OperationType.ToString(), CreateRun(device, deviceInfo, operation, received)));
                }
            }
            completed = OperationsDialog.Run(parent, theme, swName + " - " + brand, steps, false);
        }

        /// <summary>
        /// Tx stores the files carried; Rx receives the configuration and the directories of the rx
        /// rules; UpdateCfg stores the restore files carried and installs the managed firmware
        /// version; TestConnectivity shows the device information.
        /// </summary>
        private static Func<string> CreateRun(Device device, SingleDeviceInfo deviceInfo, ProtocolOperationInfo operation, string folder)
        {
            switch (operation.OperationType)
            {
                case OperationType.Rx:
                    return () => device.Fetch(operation.Files, operation.RulesRx, true, folder, operation.FileListRx);
                case OperationType.UpdateCfg:
                    return () => device.Store(operation.Files, operation.RulesTx) + "; " + device.InstallFirmware(deviceInfo.ManagedFirmwareVersion);
                case OperationType.TestConnectivity:
                    return () => deviceInfo.Describe(device);
                default:
                    return () => device.Store(operation.Files, operation.RulesTx);
            }
        }
    }
}
