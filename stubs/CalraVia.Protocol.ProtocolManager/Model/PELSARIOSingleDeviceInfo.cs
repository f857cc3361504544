// Stand-in for the protocol manager library CalraVia.Protocol.ProtocolManager (device communication,
// not in the repository), written from its callers in the main program; the device is a folder
// (stubs/FolderDevice).
namespace CalraVia.Protocol.ProtocolManager.Model
{
    /// <summary>
    /// A Pelsario device: its USB object-model serial, the DFU ids its firmware is updated by, and
    /// its passwords.
    /// </summary>
    public class PELSARIOSingleDeviceInfo : SingleDeviceInfo
    {
        public string ObjectModelUSBSerial { get; set; }

        public string DfuVid { get; set; }

        public string DfuPid { get; set; }

        public string ServicePackPassword { get; set; }

        public string ConfPwd { get; set; }
    }
}
