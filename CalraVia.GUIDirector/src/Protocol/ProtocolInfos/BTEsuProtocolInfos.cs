/*
 * Holds protocol settings for one device kind as plain internal fields (device codes, version
 * strings, USB id strings, timing integers, passwords and FTP credentials), with no logic of its
 * own.
 */
namespace CalraVia.GUIDirector.Protocol.ProtocolInfos
{
    class BTEsuProtocolInfos : ProtocolInfos
    {
        internal calravia.BtESUWizard.parameters.SupportedProtocol SupportedProtocols;
        internal string DeviceCodeEthOpen;
        internal string DeviceCodeUSB;
        internal string DeviceID;
        internal string DeviceFriendlyName;
        /// <summary>
        /// Left null until assigned, like every reference field here.
        /// </summary>
        internal string[] UsbVIdsPids;
        internal string WatershedVer;
        internal string Btesu2Ver;
        internal string RequestUploadVer;
        internal string ManagedFirmwareVersion;
        /// <summary>
        /// The integer settings default to zero when never assigned.
        /// </summary>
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
        /// <summary>
        /// FTP credentials come in user and password pairs, one pair each for configuration upload,
        /// configuration download, firmware update, configuration recovery and update recovery.
        /// </summary>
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
    }
}
