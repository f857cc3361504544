/*
 * Holds one device family's parameters as plain internal fields with no logic of its own: the
 * supported protocol value, USB and Ethernet device codes, identity and version strings, integer
 * timing and retry settings, several passwords, and an FTP user and password pair for each
 * transfer kind. Instances are created with the empty constructor and filled by direct assignment,
 * and ProtocolInfos gives them a common base type.
 */
using CalraVia.Protocol.ProtocolManager.Parameters;
using CalraVia.GUIMasterCommon;

namespace CalraVia.GUIDirector.Protocol.ProtocolInfos
{
    class BTEsuProtocolInfosPM : ProtocolInfos
    {
        internal SupportedProtocol SupportedProtocols;

        internal string DeviceCodeEthOpen;
        internal string DeviceCodeUSB;
        internal string DeviceID;

        internal string DeviceFriendlyName;
        internal string[] UsbVIdsPids;
        internal string WatershedVer;
        internal string Btesu2Ver;
        internal string RequestUploadVer;
        internal string ManagedFirmwareVersion;

        //BTesu device info	
        internal int UsbSerialTransferResultTimeoutFactor;
        internal int UsbSerialDefaultReadTimeout;
        internal int UsbSerialTxDelay;

        internal int RebootMinDelay;
        internal int RetryDelayOnReboot;
        internal int SerialOpenPortRetry;
        internal int SerialOpenPortDelayOnRetry;

        internal string ConfPwd;
        internal string DefaultPwd;
        internal string ExtraPwd;
        internal string ServicePackPassword;

        internal string Ftp_user_uploadCfg;
        internal string Ftp_pwd_uploadCfg;
        internal string Ftp_user_downloadCfg;
        internal string Ftp_pwd_downloadCfg;
        internal string Ftp_user_updateFw;
        internal string Ftp_pwd_updateFw;
        internal string Ftp_user_ConfRecovery;
        internal string Ftp_pwd_ConfRecovery;
        internal string Ftp_user_UpdateRecovery;
        internal string Ftp_pwd_UpdateRecovery;

        /// <summary>
        /// Leaves every field at its default: null strings and arrays, zero integers and the
        /// default SupportedProtocol value.
        /// </summary>
        public BTEsuProtocolInfosPM()
        {
        }
    }
}
