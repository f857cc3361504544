// Stand-in for the protocol manager library CalraVia.Protocol.ProtocolManager (device communication,
// not in the repository), written from its callers in the main program; the device is a folder
// (stubs/FolderDevice).
using System.Collections.Generic;
using CalraVia.Protocol.ProtocolManager.Parameters;

namespace CalraVia.Protocol.ProtocolManager.Model
{
    /// <summary>
    /// The devices an application manages, the protocol family and transports they use, and their
    /// place in the system.
    /// </summary>
    public class MultiDeviceInfo
    {
        private readonly List<SingleDeviceInfo> _deviceInfos = new List<SingleDeviceInfo>();

        public ManagedProtocolProvider ManagedProtocolProvider { get; set; }

        public SupportedProtocol DefaultAllowedProtocols { get; set; }

        public DeviceContext DeviceContext { get; set; }

        public IEnumerable<SingleDeviceInfo> DeviceInfos
        {
            get { return _deviceInfos; }
        }

        public void AddDevice(SingleDeviceInfo deviceInfo)
        {
            _deviceInfos.Add(deviceInfo);
        }

        public void ClearDevices()
        {
            _deviceInfos.Clear();
        }
    }
}
