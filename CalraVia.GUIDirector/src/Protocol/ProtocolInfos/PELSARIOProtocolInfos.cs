using CalraVia.Protocol.ProtocolManager.Parameters;

namespace CalraVia.GUIDirector.Protocol.ProtocolInfos
{
    /// <summary>
    /// Parameter set for PELSARIO devices: a subset of the BTEsu fields, with no Ethernet code,
    /// timing, or FTP credentials.
    /// </summary>
    class PELSARIOProtocolInfos : ProtocolInfos
    {
        internal SupportedProtocol SupportedProtocols;
        internal string DeviceCodeUSB;
        internal string DeviceID;

        internal string DeviceFriendlyName;
        internal string[] UsbVIdsPids;
        internal string ManagedFirmwareVersion;

        internal string ConfPwd;
        internal string DefaultPwd;
        internal string ExtraPwd;
        internal string ServicePackPassword;

        public PELSARIOProtocolInfos()
        {
        }
    }
}
