/*
 * Runs device operations for one device family through a shared ProtocolManager GUI. It reads
 * device and protocol settings from the application properties and builds the multi-device
 * description that the protocol layer receives. It then queues operations and launches the GUI
 * that carries them out. ParseProtocolInfo must run before CreateMultiDeviceInfo, which reads the
 * stored protocol info, and CreateMultiDeviceInfo must run before the operation methods, which all
 * pass AppHelper.Mdev. The configuration upload and download each pack the project XML as an
 * encrypted extra file, queue file transfers followed by a reboot, and empty their working folders
 * in a finally block. The upload then rebuilds a zipped project in the CONF folder from the file
 * it receives back.
 */
using System;
using System.IO;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using System.Xml;
using CalraVia.Core.FileManagement;
using CalraVia.Core.Utils;
using CalraVia.GUIDirector.Managers;
using CalraVia.GUIDirector.Protocol.ProtocolInfos;
using static CalraVia.GUIDirector.Utilities.GenericUtilities;
using CalraVia.GUIMasterCommon;
using CalraVia.Protocol.ProtocolManager.Parameters;
using CalraVia.Protocol.ProtocolManager;
using CalraVia.Protocol.ProtocolManager.Model;
using CalraVia.Protocol.ProtocolManager.Providers;
using CalraVia.GUIDirector.Localization;
using CalraVia.Converters.XmlToXml;
using CalraVia.GUIDirector.Protocol;
using CalraVia.GUIDirector.Utilities;

namespace CalraVia.GUIDirector.Protocol.ProtocolManagers
{
    partial class PelsarioManager : IProtocolManager
    {
        /// <summary>
        /// Name of the file in the DOWNLOAD folder that DownloadConfiguration sends as tsFile in
        /// its UPGRADE_FILE operation.
        /// </summary>
        private const string skinFileName = "skin.essential.xtz";
   
        public event ParametersUpdatedhandler ParametersUpdated;
    
        /// <summary>
        /// Created once in the constructor and shared by every operation method to launch the
        /// protocol GUI. Dispose sets it to null, so calling an operation afterwards throws a
        /// NullReferenceException.
        /// </summary>
        protected ProtocolManager _protocolManager;

        internal PelsarioManager()
        {
            _protocolManager = new ProtocolManager();
        }

        #region IProtocolManager Members

        public void ParseProtocolInfo()
        {

            // Replaces the global protocol info with values read from fixed paths under
            // appParams/protocol. The passwords come from device/passwords, and
            // ServicePackPassword is taken from the zipFrwPassword entry. SupportedProtocols is
            // read as an integer and converted by ParseSupportedProtocols.
            AppAttributes.ProtocolInformations = new PELSARIOProtocolInfos
            {
                ManagedFirmwareVersion = PropertyParser.GetProperty("appParams/protocol/managedFirmwareVersion"),
                DeviceFriendlyName = PropertyParser.GetProperty("appParams/protocol/device/deviceFriendlyName"),
                DeviceCodeUSB = PropertyParser.GetProperty("appParams/protocol/device/deviceCodeUSB"),
                DeviceID = PropertyParser.GetProperty("appParams/protocol/device/deviceID"),
                SupportedProtocols = ParseSupportedProtocols(PropertyParser.GetIntProperty("appParams/protocol/supportedProtocols")),
                UsbVIdsPids = PropertyParser.GetNodeChildrenAttributeValueList("appParams/protocol/usbVidsPids", "value"),
                ConfPwd = PropertyParser.GetProperty("appParams/protocol/device/passwords/confPwd"),
                DefaultPwd = PropertyParser.GetProperty("appParams/protocol/device/passwords/defaultPwd"),
                ExtraPwd = PropertyParser.GetProperty("appParams/protocol/device/passwords/extraPwd"),
                ServicePackPassword = PropertyParser.GetProperty("appParams/protocol/device/passwords/zipFrwPassword")
            };

        }

        public virtual void CreateMultiDeviceInfo()
        {
            // Builds a fresh description holding exactly one device and publishes it as
            // AppHelper.Mdev, which every LaunchGUI call below passes on.
            MultiDeviceInfo multiDevInfo = new MultiDeviceInfo();

            multiDevInfo.ManagedProtocolProvider = ManagedProtocolProvider.BASHE;
            multiDevInfo.DefaultAllowedProtocols = SupportedProtocol.PELSARIO;
            multiDevInfo.ClearDevices();

            PELSARIOProtocolInfos devInfo = AppAttributes.ProtocolInformations as PELSARIOProtocolInfos;
            // This replaces the PELSARIO default set just above, so the configured
            // SupportedProtocols decide what is allowed. devInfo is null if ParseProtocolInfo has
            // not run first, and then this line throws.
            multiDevInfo.DefaultAllowedProtocols = devInfo.SupportedProtocols;

            PELSARIOSingleDeviceInfo singleDeviceInfo = new PELSARIOSingleDeviceInfo();

            singleDeviceInfo.SetDeviceCodes(null, devInfo.DeviceCodeUSB, devInfo.DeviceID);
            singleDeviceInfo.ObjectModelUSBSerial = devInfo.DeviceCodeUSB;
            // Each UsbVIdsPids entry is split on a semicolon, and only the first entry is used:
            // the part before the semicolon becomes DfuVid and the part after becomes DfuPid. For
            // "1234;5678" that gives DfuVid "1234" and DfuPid "5678". An empty list or an entry
            // without a semicolon throws here.
            singleDeviceInfo.DfuVid = devInfo.UsbVIdsPids[0].Split(';')[0];
            singleDeviceInfo.DfuPid = devInfo.UsbVIdsPids[0].Split(';')[1];
            singleDeviceInfo.ManagedFirmwareVersion = devInfo.ManagedFirmwareVersion;
            singleDeviceInfo.ServicePackPassword = devInfo.ServicePackPassword;
            singleDeviceInfo.ConfPwd = devInfo.ConfPwd;
            multiDevInfo.AddDevice(singleDeviceInfo);

            GlobalProperties.GetDebugMode();

            AppHelper.Mdev = multiDevInfo;
        }

        public void UpdateFirmware(Form parent, out bool operationCorrectlyCompleted)
        {
            // Queued through AddOperationWithReset, as the first operation in every method here.
            // The configuration methods append their later steps with AddOperation.
            ProtocolOperationInfo firmwareUpdateInfo = new ProtocolOperationInfo(OperationType.USB_FW_UPDATE);
            ProtocolHelper.AddOperationWithReset(firmwareUpdateInfo);

            // Hands the queued operation, together with AppHelper.Mdev, to the protocol GUI. The
            // theme, names, language, log folder and level, time zone and check mode all come from
            // global settings, and success is reported only through the out flag.
            _protocolManager.LaunchGUI(parent, 
                GenericUtilities.ThemeParser,
                AppAttributes.SoftwareFriendlyName, AppAttributes.Language, AppAttributes.Brand, 
                    "", AppHelper.Mdev, UPNPSelectionMode.NONE,
                AppFolderManager.GetFolder(FolderTypes.LOG),
                (short)LogManager.GetLogLevel(),
                AppAttributes.TimeZone,
                GlobalProperties.GetCheckMode(),
                false, true, out operationCorrectlyCompleted);
        }

        public void Dispose()
        {
            // Only drops the reference; nothing is closed or released here.
            if(_protocolManager != null) { _protocolManager = null; }
        }

        public void DeviceInfo(Form parent, out bool operationCorrectlyCompleted)
        {
            // Same flow as UpdateFirmware but with a GET_INFO operation; the only result returned
            // to the caller is the out flag.
            ProtocolOperationInfo deviceInfo = new ProtocolOperationInfo(OperationType.GET_INFO);
            ProtocolHelper.AddOperationWithReset(deviceInfo);

            _protocolManager.LaunchGUI(parent, 
                GenericUtilities.ThemeParser,
                AppAttributes.SoftwareFriendlyName, AppAttributes.Language, 
                AppAttributes.Brand, "", AppHelper.Mdev, UPNPSelectionMode.NONE, 
                AppFolderManager.GetFolder(FolderTypes.LOG),
               (short)LogManager.GetLogLevel(),
                AppAttributes.TimeZone, GlobalProperties.GetCheckMode(), 
                false, true, out operationCorrectlyCompleted);
        }

        public virtual void UploadConfiguration(Form parent, out bool operationCorrectlyCompleted)
        {
            try
            {
            // Sends the project from the default project file to the device as a "project" extra
            // file through MY_UPGRADE, then reboots. It rebuilds the project file from the file
            // the operation receives back.
            ExtraFilesManager.ResetTxFileList();
            BTFileInfo fi = null;
            BTFileInfo skinFile = null;

            // Both folders are emptied first so that files left by an earlier run cannot be
            // packed. The finally block empties TMP again along with TMP_CONF, but it keeps CONF,
            // because the rebuilt project file is stored there.
            AppFolderManager.ClearFolder(FolderTypes.CONF, BTUtil.DeleteOptions.All);
            AppFolderManager.ClearFolder(FolderTypes.TMP, BTUtil.DeleteOptions.All);
            String confFileName = GUIDirectorConstants.CONFXML;

            //Unzip in a working dir
            String defaultPrjPath = Path.Combine(AppFolderManager.GetFolder(FolderTypes.TMP_PROJECT), AppAttributes.DefaultProjectFileName);
            // Extracts the upload project entry from the password-protected default project
            // archive into TMP. The next lines rename it to the configuration file name, which is
            // the name BuildExtraFile is told to pack.
            BTUtil.UnzipSingleFile(defaultPrjPath, AppAttributes.ProjectPassword, AppFolderManager.GetFolder(FolderTypes.TMP), GUIDirectorConstants.PROJECTXML_UPLOAD);
          
            String tempConfFile = Path.Combine(AppFolderManager.GetFolder(FolderTypes.TMP), confFileName);
            File.Move(Path.Combine(AppFolderManager.GetFolder(FolderTypes.TMP), GUIDirectorConstants.PROJECTXML_UPLOAD), tempConfFile);
            
            // Marks the package as directory "project". After the transfer, the received file is
            // found again by this same Dir value, so the two must match.
            ExtraXmlInfo eXmlInfo = new ExtraXmlInfo();
            eXmlInfo.Dir = "project";
            eXmlInfo.Id = "1";
            eXmlInfo.Name = "project";
            eXmlInfo.Type = "project";
            eXmlInfo.Ver = "1.0.0";

            // Packs the TMP folder into an encrypted extra file written to TMP_CONF, then
            // registers it in the transmit list that MY_UPGRADE sends.
            String encFile = ExtraFileManager.BuildExtraFile(AppFolderManager.GetFolder(FolderTypes.TMP), AppFolderManager.GetFolder(FolderTypes.TMP_CONF), AppAttributes.ExtraPwd, eXmlInfo, false, false, confFileName);
            fi = new BTFileInfo(encFile, AppAttributes.ExtraPwd);
            fi.CreateExtraXMLFileInfo();
            ExtraFilesManager.UpdateTxList(fi);
            
            //Extra Files
            skinFile = new BTFileInfo(Path.Combine(AppFolderManager.GetFolder(FolderTypes.DOWNLOAD), "resources.xtz"), AppAttributes.ExtraPwd);
            skinFile.CreateExtraXMLFileInfo();

            // The resources file from DOWNLOAD goes in its own UPGRADE_FILE operation, queued
            // before MY_UPGRADE; it is not added to the transmit list.
            ProtocolOperationInfo upgradeConfFileInfo = new ProtocolOperationInfo(OperationType.UPGRADE_FILE,
                                                                new List<BTFileInfo>() { skinFile });
            ProtocolHelper.AddOperationWithReset(upgradeConfFileInfo);

            OperationType operationType = OperationType.MY_UPGRADE;
            // txList only feeds the log line. The MY_UPGRADE operation below gets the transmit
            // list from a second GetTxFiles call and is given TMP as its folder.
            List<BTFileInfo> txList = ExtraFilesManager.GetTxFiles();

            GenericUtilities.LogBTFileInfoList(txList, "[PelsarioManager][UploadConfiguration]");

            ProtocolOperationInfo upgradeOperationInfo = new ProtocolOperationInfo(operationType,
                ExtraFilesManager.GetTxFiles(), AppFolderManager.GetFolder(FolderTypes.TMP));

            ProtocolHelper.AddOperation(upgradeOperationInfo);

            // REBOOT is appended last, so it is queued after the configuration exchange.
            ProtocolOperationInfo rebootInfo = new ProtocolOperationInfo(OperationType.REBOOT);
            ProtocolHelper.AddOperation(rebootInfo);

            _protocolManager.LaunchGUI(parent, 
                GenericUtilities.ThemeParser,
                AppAttributes.SoftwareFriendlyName, AppAttributes.Language, AppAttributes.Brand, "", 
                    AppHelper.Mdev, UPNPSelectionMode.NONE, 
                AppFolderManager.GetFolder(FolderTypes.LOG),
                (short)LogManager.GetLogLevel(),
                AppAttributes.TimeZone, GlobalProperties.GetCheckMode(),
                false, true, out operationCorrectlyCompleted);

            // On failure the method returns at once, leaving CONF as it was cleared above; the
            // finally block still empties TMP and TMP_CONF.
            if (!operationCorrectlyCompleted) { return;}
            
            //File downloaded from MyUpgrade call is a zip file! But now it must be converted in browsable book

            BTFileInfo confFileFromServ = System.Linq.Enumerable.FirstOrDefault(upgradeOperationInfo.FileListRx,
            f => f.ExtraXmlInfo.Dir.Equals("project"));

            // The received file is the first one whose extra info Dir equals "project".
            // FirstOrDefault yields null when none matches; this line then throws, and the catch
            // block ends the application.
            BTUtil.UnzipSingleFile(confFileFromServ.FullPath, AppAttributes.ExtraPwd, AppFolderManager.GetFolder(FolderTypes.CONF), GUIDirectorConstants.CONFXML, false, true);
            tempConfFile = Path.Combine(AppFolderManager.GetFolder(FolderTypes.CONF), GUIDirectorConstants.CONFXML);

            // The conf2prj XSLT turns the received configuration back into project form. Only the
            // first file the converter returns is used.
            String xsltFile = Path.Combine(AppFolderManager.AppDataFolder, AppAttributes.Conf2prjFileName);

            Converter conv = new Converter();
            conv.Init(tempConfFile, xsltFile, CalraVia.GUIDirector.Localization.Localize.ResManager);
            List<BTFileInfo> fileList = conv.Convert();

            // Copying to a .tmp name, deleting the original and moving the copy back puts the
            // converted output under the configuration file name. The converter's own output file
            // stays where it was.
            File.Copy(fileList[0].FullPath, tempConfFile + ".tmp");
            File.Delete(tempConfFile);
            File.Move(tempConfFile + ".tmp", tempConfFile);

            // The converted file is renamed to the project XML name and then zipped with the
            // project password into the default project file in CONF.
            File.Move(tempConfFile, Path.Combine(AppFolderManager.GetFolder(FolderTypes.CONF), GUIDirectorConstants.PROJECTXML));

            String projectFileSrc = Path.Combine(AppFolderManager.GetFolder(FolderTypes.CONF), AppAttributes.DefaultProjectFileName);
            BTUtil.Zip(projectFileSrc, AppAttributes.ProjectPassword, AppFolderManager.GetFolder(FolderTypes.CONF), GUIDirectorConstants.PROJECTXML);
            }
            catch (Exception ex)
            {
                // Any failure is logged, shown with its stack trace, and an application exit is
                // requested. Application.Exit returns to this method, so the out flag is still set
                // to false, as the method must assign it on every path.
                LogManager.LogException(ex, "[PelsarioManager][UploadConfiguration]");

                MessageBox.Show(ex.Message + "\n\n" + ex.StackTrace);
                Application.Exit();
                operationCorrectlyCompleted = false;
                return;
            }
            finally
            {
                // Runs on success, on early return and after the catch alike, so the temporary
                // packages never outlive the call.
                AppFolderManager.ClearFolder(FolderTypes.TMP_CONF, BTUtil.DeleteOptions.All);
                AppFolderManager.ClearFolder(FolderTypes.TMP, BTUtil.DeleteOptions.All);
                
            }
            
        }

        public void DownloadConfiguration(XmlDocument project, Form parent, out bool operationCorrectlyCompleted)
        {
            try
            {
            // Sends the given project to the device. The XmlDocument is converted with the
            // prj2conf XSLT into a configuration, packed as a "project" extra file, and sent with
            // optional ringtones through DOWNLOAD_MY_UPGRADE, followed by a reboot.
            ExtraFilesManager.ResetTxFileList();
            BTFileInfo fi = null;
            BTFileInfo skinFile = null;
            BTFileInfo langFile = null;
            BTFileInfo tsFile = null;
            BTFileInfo ringtonesFiles = null;

            
            String confFileName = GUIDirectorConstants.CONFXML;

            AppFolderManager.ClearFolder(FolderTypes.CONF, BTUtil.DeleteOptions.All);
            AppFolderManager.ClearFolder(FolderTypes.TMP, BTUtil.DeleteOptions.All);
            String tempConfFile = Path.Combine(AppFolderManager.GetFolder(FolderTypes.TMP), confFileName);
            // The caller's document is saved to TMP under the configuration name. It is then
            // overwritten in place by the converted output, using the same copy, delete and move
            // steps as UploadConfiguration.
            project.Save( tempConfFile);

            String confXslt = Path.Combine(AppFolderManager.AppDataFolder, AppAttributes.Prj2confFileName);

            Converter conv = new Converter();
            conv.Init(tempConfFile, confXslt, CalraVia.GUIDirector.Localization.Localize.ResManager);
            List<BTFileInfo> fileList = conv.Convert();

            File.Copy(fileList[0].FullPath, tempConfFile + ".tmp");
            File.Delete(tempConfFile);
            File.Move(tempConfFile + ".tmp", tempConfFile);

            ExtraXmlInfo eXmlInfo = new ExtraXmlInfo();
            eXmlInfo.Dir = "project";
            eXmlInfo.Id = "1";
            eXmlInfo.Name = "project";
            eXmlInfo.Type = "project";
            eXmlInfo.Ver = "1.0.0";

            // Same packing as in the upload: TMP becomes an encrypted "project" extra file in
            // TMP_CONF, added to the transmit list.
            String encFile = ExtraFileManager.BuildExtraFile(AppFolderManager.GetFolder(FolderTypes.TMP), AppFolderManager.GetFolder(FolderTypes.TMP_CONF), AppAttributes.ExtraPwd, eXmlInfo, false, false, confFileName);
            fi = new BTFileInfo(encFile, AppAttributes.ExtraPwd);
            fi.CreateExtraXMLFileInfo();
            ExtraFilesManager.UpdateTxList(fi);
            
            //Extra Files
            //FROM DOWNLOAD FOLDER!!
            skinFile = new BTFileInfo(Path.Combine(AppFolderManager.GetFolder(FolderTypes.DOWNLOAD), "resources.xtz"), AppAttributes.ExtraPwd);
            skinFile.CreateExtraXMLFileInfo();


            // The language pack is taken from the UPGRADE folder and named after LanguageGroup, so
            // the group "EU" gives "EU.xtz". resources.xtz and the skin file come from DOWNLOAD
            // instead.
            langFile = new BTFileInfo(Path.Combine(AppFolderManager.GetFolder(FolderTypes.UPGRADE), String.Format("{0}.xtz", AppAttributes.LanguageGroup)), AppAttributes.ExtraPwd);
            langFile.CreateExtraXMLFileInfo();

            tsFile = new BTFileInfo(Path.Combine(AppFolderManager.GetFolder(FolderTypes.DOWNLOAD), skinFileName), AppAttributes.ExtraPwd);
            tsFile.CreateExtraXMLFileInfo();

            //CHECK IF RINGTONES EXISTS: IF FALSE DO NOT SEND IFG TO THE PRODUCT (e.g. NO SOUND CARD INSTALLED)
            //FROM UPGRADE FOLDER!!!
            string[] ringtones = Directory.GetFiles(AppFolderManager.GetFolder(FolderTypes.UPGRADE), "ringtones.xml");
            // The ringtones working folder is created even when no ringtones are sent. In that
            // case the TMP_CONF clearing in the finally block removes it.
            String workingFolder = Path.Combine(AppFolderManager.GetFolder(FolderTypes.TMP_CONF), "ringtones");
            Directory.CreateDirectory(workingFolder);

            // GetFiles with the exact name "ringtones.xml" finds at most one file at the top of
            // UPGRADE. The count is therefore 0 or 1, and the flag is true only when that file
            // exists.
            bool shallSendRingtones = ringtones.Count() == 1;

            if (shallSendRingtones)
            {
                foreach (String ringtone in ringtones)
                {
                    //currently 1 only file available ringtones.xml
                    File.Copy(ringtone, Path.Combine(workingFolder, Path.GetFileName(ringtone)));
                }

                // Every .wav file at the top of UPGRADE is copied next to ringtones.xml. The whole
                // folder then becomes one "ringtones" extra file in the transmit list.
                String[] soundFiles = Directory.GetFiles(AppFolderManager.GetFolder(FolderTypes.UPGRADE), "*.wav");

                foreach (String soundFile in soundFiles)
                {
                    File.Copy(soundFile, Path.Combine(workingFolder, Path.GetFileName(soundFile)));
                }

                ExtraXmlInfo extraRingtonesInfo = new ExtraXmlInfo();
                extraRingtonesInfo.Dir = "ringtones";
                extraRingtonesInfo.Id = "1";
                extraRingtonesInfo.Name = "ringtones";
                extraRingtonesInfo.Type = "ringtones";
                extraRingtonesInfo.Ver = "1.0.0";

                String ringtonePath = ExtraFileManager.BuildExtraFile(workingFolder, AppFolderManager.GetFolder(FolderTypes.TMP_CONF), AppAttributes.ExtraPwd, extraRingtonesInfo);
                ringtonesFiles = new BTFileInfo(ringtonePath, AppAttributes.ExtraPwd);
                ringtonesFiles.CreateExtraXMLFileInfo();
                ExtraFilesManager.UpdateTxList(ringtonesFiles);
                
                //CLEAR TMP FOLDER BEFORE WITH RINGTONES!!!!....
                BTUtil.SafeDeleteDirectory(workingFolder);
                
            }
            
            // Starts the queue with the three single files. The project and ringtones packages are
            // not in this list; they travel through the transmit list with DOWNLOAD_MY_UPGRADE.
            ProtocolOperationInfo downloadConfFileInfo = new ProtocolOperationInfo(OperationType.UPGRADE_FILE,
                                                                new List<BTFileInfo>() { skinFile, langFile, tsFile });
            ProtocolHelper.AddOperationWithReset(downloadConfFileInfo);

            OperationType operationType = OperationType.DOWNLOAD_MY_UPGRADE;
            List<BTFileInfo> txList = ExtraFilesManager.GetTxFiles();

            GenericUtilities.LogBTFileInfoList(txList, "[PelsarioManager][DownloadConfiguration]");

            // This operation receives the transmit list plus the numeric argument 5000, where the
            // upload passes the TMP folder.
            ProtocolOperationInfo downloadOperationInfo = new ProtocolOperationInfo(operationType,
                ExtraFilesManager.GetTxFiles(), 5000);
       
            ProtocolHelper.AddOperation(downloadOperationInfo);

            ProtocolOperationInfo rebootInfo = new ProtocolOperationInfo(OperationType.REBOOT);
            ProtocolHelper.AddOperation(rebootInfo);

            _protocolManager.LaunchGUI(parent, 
                GenericUtilities.ThemeParser,
                AppAttributes.SoftwareFriendlyName, AppAttributes.Language, AppAttributes.Brand, "", 
                    AppHelper.Mdev, UPNPSelectionMode.NONE, 
                AppFolderManager.GetFolder(FolderTypes.LOG),
                (short)LogManager.GetLogLevel(),
                AppAttributes.TimeZone,
                GlobalProperties.GetCheckMode(), false, true, out operationCorrectlyCompleted);

            // No work follows on success either, so this return only leaves the try block early;
            // the finally block runs in both cases.
            if (!operationCorrectlyCompleted) { return; }
            }
            catch (Exception ex)
            {
                LogManager.LogException(ex, "[PelsarioManager][DownloadConfiguration]");

                MessageBox.Show(ex.Message + "\n\n" + ex.StackTrace );
                Application.Exit();
                operationCorrectlyCompleted = false;
                return;
            }
            finally
            {
                // CONF is cleared here as well, unlike after an upload, because a download leaves
                // no result there to keep.
                AppFolderManager.ClearFolder(FolderTypes.CONF, BTUtil.DeleteOptions.All);

                AppFolderManager.ClearFolder(FolderTypes.TMP_CONF, BTUtil.DeleteOptions.All);

                AppFolderManager.ClearFolder(FolderTypes.TMP, BTUtil.DeleteOptions.All);
            }
        
        }

        #endregion

        private static SupportedProtocol ParseSupportedProtocols(Int32 val)
        {
            // Converts the integer through its decimal text, so Enum.Parse reads it as a numeric
            // value. For example, 3 becomes (SupportedProtocol)3 even if no member has that value,
            // while a number outside the enum's underlying type range throws.
            return (SupportedProtocol)Enum.Parse(typeof(SupportedProtocol), val.ToString());
        }
    }
}
