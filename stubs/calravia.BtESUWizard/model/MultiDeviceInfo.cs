// Stand-in for the embedded BtESU wizard library calravia.BtESUWizard (not in the repository),
// written from its callers in the main program; the device is a folder (stubs/FolderDevice).
using System.Collections.Generic;
using calravia.BtESUWizard.parameters;

namespace calravia.BtESUWizard.model
{
    /// <summary>
    /// The devices the wizard manages and the transports they may be reached by.
    /// </summary>
    public class MultiDeviceInfo
    {
        private readonly List<SingleDeviceInfo> _deviceInfos = new List<SingleDeviceInfo>();

        public SupportedProtocol DefaultAllowedProtocols { get; set; }

        public IEnumerable<SingleDeviceInfo> DeviceInfos
        {
            get { return _deviceInfos; }
        }

        public void AddDevice(SingleDeviceInfo deviceInfo)
        {
            _deviceInfos.Add(deviceInfo);
        }
    }
}
