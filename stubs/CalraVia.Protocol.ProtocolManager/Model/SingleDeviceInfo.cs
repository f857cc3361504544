// Stand-in for the protocol manager library CalraVia.Protocol.ProtocolManager (device communication,
// not in the repository), written from its callers in the main program; the device is a folder
// (stubs/FolderDevice).
using System.Collections.Generic;
using CalraVia.Core.ParametersManagement;
using FolderDevice;

namespace CalraVia.Protocol.ProtocolManager.Model
{
    /// <summary>
    /// One device: the codes it answers to, the firmware version the application manages, its
    /// parameters and the queue of operations the next LaunchGUI runs on it.
    /// </summary>
    public class SingleDeviceInfo
    {
        private readonly List<ProtocolOperationInfo> _operations = new List<ProtocolOperationInfo>();
        private string _ethernetCode;
        private string _usbCode;
        private string _deviceId;

        public List<ProtocolOperationInfo> Operations
        {
            get { return _operations; }
        }

        public ParametersTree DeviceParametersSet { get; set; }

        /// <summary>
        /// The version a firmware update installs.
        /// </summary>
        public string ManagedFirmwareVersion { get; set; }

        public void AddOperation(ProtocolOperationInfo operation)
        {
            _operations.Add(operation);
        }

        public void SetDeviceCodes(string ethernetCode, string usbCode, string deviceId)
        {
            _ethernetCode = ethernetCode;
            _usbCode = usbCode;
            _deviceId = deviceId;
        }

        internal string Describe(Device device)
        {
            return device.Describe(_deviceId, _usbCode, _ethernetCode);
        }
    }
}
