// Stand-in for the protocol manager library CalraVia.Protocol.ProtocolManager (device communication,
// not in the repository), written from its callers in the main program; the device is a folder
// (stubs/FolderDevice).
using System.Collections.Generic;
using System.IO;
using System.Linq;
using CalraVia.Core.FileManagement;

namespace CalraVia.Protocol.ProtocolManager.Model
{
    /// <summary>
    /// A device of the BTesu family: version thresholds, USB ids, credentials and timings of its
    /// transports, and the configuration-restore files a firmware update sends.
    /// </summary>
    public class BTESUSingleDeviceInfo : SingleDeviceInfo
    {
        private List<BTFileInfo> _cfgRestoreFiles = new List<BTFileInfo>();

        public string BTESU2Ver { get; set; }

        public string RequestUploadVer { get; set; }

        public string WatershedVer { get; set; }

        /// <summary>
        /// "vid;pid" of each USB device of the family.
        /// </summary>
        public string[] UsbVidsPids { get; set; }

        public List<BTFileInfo> CfgRestoreFiles
        {
            get { return _cfgRestoreFiles; }
        }

        /// <summary>
        /// The restore files are the extras of the folder (opened with extraPwd), with their
        /// descriptors read when createExtraXmlInfo; none when the folder does not exist. The project
        /// password does not matter to the folder device.
        /// </summary>
        public void SetCfgRestoreFiles(string folder, string extraPwd, string projectPwd, bool createExtraXmlInfo)
        {
            _cfgRestoreFiles = !Directory.Exists(folder)
                ? new List<BTFileInfo>()
                : Directory.GetFiles(folder, "*" + BTFileInfo.ExtraExtension).OrderBy(f => f).Select(f => new BTFileInfo(f, extraPwd)).ToList();
            if (createExtraXmlInfo)
            {
                _cfgRestoreFiles.ForEach(f => f.CreateExtraXMLFileInfo());
            }
        }

        /// <summary>
        /// Configuration, service pack and FTP credentials of each operation; the folder device asks
        /// for none.
        /// </summary>
        public void SetPasswords(string confPwd, string servicePackPwd, string ftpUserUploadCfg, string ftpPwdUploadCfg,
                                 string ftpUserDownloadCfg, string ftpPwdDownloadCfg, string ftpUserUpdateFw, string ftpPwdUpdateFw,
                                 string ftpUserConfRecovery, string ftpPwdConfRecovery, string ftpUserUpdateRecovery, string ftpPwdUpdateRecovery)
        {
        }

        /// <summary>
        /// Timings of the USB-serial and serial transports; the folder device answers at once.
        /// </summary>
        public void SetTuningParameters(int transferTimeoutFactor, int defaultReadTimeout, int txDelay, int retryDelayOnReboot,
                                        int rebootMinDelay, int serialOpenPortRetry, int serialOpenPortDelayOnRetry)
        {
        }
    }
}
