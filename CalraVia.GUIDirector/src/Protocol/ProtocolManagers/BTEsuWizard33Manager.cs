/*
 * Lets the application drive a device configuration wizard through the IProtocolManager contract.
 * ParseProtocolInfo reads protocol, device, tuning and credential settings from the application
 * parameters, and CreateMultiDeviceInfo copies them into the shared Mdev_BTEsuWiz33 device
 * description, so they must run in that order before any wizard run. Each of the upload, download,
 * update and device-info methods builds one ProtocolOperationInfo, adds its file rules through
 * SetRulesBTEsuWiz33 and queues it with ProtocolHelper. It then runs the embedded wizard with the
 * same argument set and gets a success flag back. Upload and download also move files between the
 * data, conversion and temporary folders around that run.
 */
using System;
using System.Collections.Generic;
using System.Text;

using CalraVia.GUIMasterCommon;
using CalraVia.GUIDirector.Managers;
using CalraVia.GUIDirector.Protocol.ProtocolInfos;
using CalraVia.GUIDirector.Protocol.ProtocolManagers;
using CalraVia.GUIDirector.Utilities;


using CalraVia.Core;
using CalraVia.Core.Utils;
using CalraVia.Core.FileManagement;


using calravia.BtESUWizard.model;
using calravia.BtESUWizard.parameters;

using CalraVia.Protocol.ProtocolManager;
using ParametersUpdatedhandler = CalraVia.Protocol.ProtocolManager.Providers.ParametersUpdatedhandler;

using System.Windows.Forms;
using System.Xml;

using CalraVia.GUIDirector.Localization;
using System.IO;

using CalraVia.Converters.XmlToXml;

namespace CalraVia.GUIDirector.Protocol.ProtocolManagers
{
    /// <summary>
    /// Members the wizard cannot serve throw NotSupportedException, so callers holding this as an
    /// IProtocolManager must not call them.
    /// </summary>
    internal class BTEsuWizard33Manager : IProtocolManager
    {
        /// <summary>
        /// One wizard instance is shared by every operation method; Dispose sets it to null, and
        /// any later call then fails on the null reference.
        /// </summary>
        private calravia.BtESUWizard.BtESUWizard _btesuWiz;

        
        internal BTEsuWizard33Manager()
        {
            _btesuWiz = new calravia.BtESUWizard.BtESUWizard();
        }
     
        
        /// <summary>
        /// Values are read by configuration path, so a renamed node in the parameters file changes
        /// what the wizard later receives. GetIntProperty values feed tuning and the
        /// supported-protocols enum.
        /// </summary>
        public void ParseProtocolInfo()
        {            
            AppAttributes.ProtocolInformations = new BTEsuProtocolInfos()
            {
                // global
                Btesu2Ver = GenericUtilities.PropertyParser.GetProperty("appParams/protocol/btesu2Ver"),
                WatershedVer = GenericUtilities.PropertyParser.GetProperty("appParams/protocol/watershedVer"),
                RequestUploadVer = GenericUtilities.PropertyParser.GetProperty("appParams/protocol/requestUploadVer"),
                ManagedFirmwareVersion = GenericUtilities.PropertyParser.GetProperty("appParams/protocol/managedFirmwareVersion"),

                // device
                DeviceFriendlyName = GenericUtilities.PropertyParser.GetProperty("appParams/protocol/device/deviceFriendlyName"),
                DeviceCodeEthOpen = GenericUtilities.PropertyParser.GetProperty("appParams/protocol/device/deviceCodeEthOpen"),
                DeviceCodeUSB = GenericUtilities.PropertyParser.GetProperty("appParams/protocol/device/deviceCodeUSB"),
                DeviceID = GenericUtilities.PropertyParser.GetProperty("appParams/protocol/device/deviceID"),

                // supported protocols
                SupportedProtocols = ParseSupportedProtocols(GenericUtilities.PropertyParser.GetIntProperty("appParams/protocol/supportedProtocols")),

                // usbvidpid
                UsbVIdsPids = GenericUtilities.PropertyParser.GetNodeChildrenAttributeValueList("appParams/protocol/usbVidsPids", "value"),

                // tuning
                RebootMinDelay = GenericUtilities.PropertyParser.GetIntProperty("appParams/protocol/device/tuning/rebootMinDelay"),
                UsbSerialTransferResultTimeoutFactor = GenericUtilities.PropertyParser.GetIntProperty("appParams/protocol/device/tuning/usbSerialTransferResultTimeoutFactor"),
                UsbSerialDefaultReadTimeout = GenericUtilities.PropertyParser.GetIntProperty("appParams/protocol/device/tuning/usbSerialDefaultReadTimeout"),
                UsbSerialTxDelay = GenericUtilities.PropertyParser.GetIntProperty("appParams/protocol/device/tuning/usbSerialTxDelay"),
                RetryDelayOnReboot = GenericUtilities.PropertyParser.GetIntProperty("appParams/protocol/device/tuning/retryDelayOnReboot"),
                SerialOpenPortRetry = GenericUtilities.PropertyParser.GetIntProperty("appParams/protocol/device/tuning/serialOpenPortRetry"),
                SerialOpenPortDelayOnRetry = GenericUtilities.PropertyParser.GetIntProperty("appParams/protocol/device/tuning/serialOpenPortDelayOnRetry"),

                // passwords
                ConfPwd = GenericUtilities.PropertyParser.GetProperty("appParams/protocol/device/passwords/confPwd"),
                DefaultPwd = GenericUtilities.PropertyParser.GetProperty("appParams/protocol/device/passwords/defaultPwd"),
                ExtraPwd = GenericUtilities.PropertyParser.GetProperty("appParams/protocol/device/passwords/extraPwd"),
                ServicePackPassword = GenericUtilities.PropertyParser.GetProperty("appParams/protocol/device/passwords/zipFrwPassword"),
                Ftp_user_uploadCfg = GenericUtilities.PropertyParser.GetProperty("appParams/protocol/device/passwords/ftp/ftp_user_uploadCfg"),
                Ftp_pwd_uploadCfg = GenericUtilities.PropertyParser.GetProperty("appParams/protocol/device/passwords/ftp/ftp_pwd_uploadCfg"),
                Ftp_user_downloadCfg = GenericUtilities.PropertyParser.GetProperty("appParams/protocol/device/passwords/ftp/ftp_user_downloadCfg"),
                Ftp_pwd_downloadCfg = GenericUtilities.PropertyParser.GetProperty("appParams/protocol/device/passwords/ftp/ftp_pwd_downloadCfg"),
                Ftp_user_updateFw = GenericUtilities.PropertyParser.GetProperty("appParams/protocol/device/passwords/ftp/ftp_user_updateFw"),
                Ftp_pwd_updateFw = GenericUtilities.PropertyParser.GetProperty("appParams/protocol/device/passwords/ftp/ftp_pwd_updateFw"),
                Ftp_user_ConfRecovery = GenericUtilities.PropertyParser.GetProperty("appParams/protocol/device/passwords/ftp/ftp_user_ConfRecovery"),
                Ftp_pwd_ConfRecovery = GenericUtilities.PropertyParser.GetProperty("appParams/protocol/device/passwords/ftp/ftp_pwd_ConfRecovery"),
                Ftp_user_UpdateRecovery = GenericUtilities.PropertyParser.GetProperty("appParams/protocol/device/passwords/ftp/ftp_user_UpdateRecovery"),
                Ftp_pwd_UpdateRecovery = GenericUtilities.PropertyParser.GetProperty("appParams/protocol/device/passwords/ftp/ftp_pwd_UpdateRecovery")
            };
        }

        
        public void CreateMultiDeviceInfo()
        {
            var mdev = new MultiDeviceInfo();
            // The cast with as yields null if ParseProtocolInfo has not run or stored another
            // type, and the next line then throws NullReferenceException.
            var pInfo = AppAttributes.ProtocolInformations as BTEsuProtocolInfos;
            mdev.DefaultAllowedProtocols = pInfo.SupportedProtocols;
            
            var sdev = new SingleDeviceInfo();
            sdev.BTESU2Ver = pInfo.Btesu2Ver;
            sdev.ManagedFirmwareVersion = pInfo.ManagedFirmwareVersion;
            sdev.RequestUploadVer = pInfo.RequestUploadVer;
            sdev.UsbVidsPids = pInfo.UsbVIdsPids;
            sdev.WatershedVer = pInfo.WatershedVer;
            // Restore files are taken from the plugin user tool folder and tied to the project
            // password.
            sdev.SetCfgRestoreFiles(AppFolderManager.GetFolder(FolderTypes.PluginUserToolFolder), "btxtrpsw", AppAttributes.ProjectPassword, true);
            sdev.SetDeviceCodes(pInfo.DeviceCodeEthOpen, pInfo.DeviceCodeUSB, pInfo.DeviceID);
            sdev.SetPasswords(pInfo.ConfPwd, pInfo.ServicePackPassword, pInfo.Ftp_user_uploadCfg, pInfo.Ftp_pwd_uploadCfg, pInfo.Ftp_user_downloadCfg, pInfo.Ftp_pwd_downloadCfg, pInfo.Ftp_user_updateFw, pInfo.Ftp_pwd_updateFw, pInfo.Ftp_user_ConfRecovery, pInfo.Ftp_pwd_ConfRecovery, pInfo.Ftp_user_UpdateRecovery, pInfo.Ftp_pwd_UpdateRecovery);
            sdev.SetTuningParameters(pInfo.UsbSerialTransferResultTimeoutFactor, pInfo.UsbSerialDefaultReadTimeout, pInfo.UsbSerialTxDelay, pInfo.RetryDelayOnReboot, pInfo.RebootMinDelay, pInfo.SerialOpenPortRetry, pInfo.SerialOpenPortDelayOnRetry);
            mdev.AddDevice(sdev);

            // Every later RunEmbedded call passes this shared object, so rebuilding it replaces
            // the device data for all following operations.
            AppHelper.Mdev_BTEsuWiz33 = mdev;
        }


        /// <summary>
        /// Receives the device configuration, then rebuilds the local project archive from the
        /// received files. The out flag is false when the wizard reports a failure; in that case
        /// the data folder is left untouched.
        /// </summary>
        public void UploadConfiguration(Form parent, out bool operationsCorrectlyCompleted)
        {
            OperationType opType = OperationType.Rx;

            List<BTFileInfo> listRx = ExtraFilesManager.GetRxFiles();
            GenericUtilities.LogBTFileInfoList(listRx, "[BTEsuWizard33Manager][UploadConfiguration]");

            // GetRxFiles is called again here, so the logged list and the list given to the
            // operation are separate results.
            var opInfo = new ProtocolOperationInfo(opType, ExtraFilesManager.GetRxFiles(), 5000);
            //Add need to set rule for upload
            SetRulesBTEsuWiz33(opInfo, opType);
            // RunEmbedded takes no operation argument, only the shared Mdev_BTEsuWiz33, so the
            // operation is registered through ProtocolHelper before the run.
            ProtocolHelper.AddOperationWithReset(opInfo);
            _btesuWiz.RunEmbedded(parent, GenericUtilities.ThemeParser, AppAttributes.SoftwareFriendlyName, AppAttributes.Language, AppAttributes.Brand, AppFolderManager.GetFolder(FolderTypes.ResFolder), AppFolderManager.GetFolder(FolderTypes.PluginUsrTool), AppHelper.Mdev_BTEsuWiz33, UPNPSelectionMode.A, AppFolderManager.GetFolder(FolderTypes.LogFolder), (short)LogManager.GetLogLevel(), AppAttributes.TimeZone, GlobalProperties.GetCheckMode(), out operationsCorrectlyCompleted);
            // Stopping here keeps the existing data folder when the transfer did not complete.
            if (!operationsCorrectlyCompleted)
                return;

            // Ripristino le cartelle
            AppFolderManager.ClearFolder(FolderTypes.DataFolder, BTUtil.DeleteOptions.All);
            // Salvo localmente il progetto
            foreach (BTFileInfo fileinfo in AppHelper.FirstDeviceInfoBTEsuWiz33.Operations[0].FileListRx)
            {
                // The files walked here are the ones recorded on the first operation of the first
                // device info, not listRx.
                if (fileinfo.FileType == BTFileInfo.BTFileType.CfgFileType)
                {
                    // The configuration archive is written into the data folder as the project
                    // XML.
                    ExtraFilesManager.ManageConfZip(fileinfo, Path.Combine(AppFolderManager.GetFolder(FolderTypes.DataFolder), GUIDirectorConstants.PROJECTXML));
                }
                else
                {
                    string destinationFileName = null;
                    // Dir is trimmed before matching, so padded values still hit "4". Any other
                    // directory leaves destinationFileName null when passed to ManageExtra.
                    switch (fileinfo.ExtraXmlInfo.Dir.Trim())
                    {
                        case "4":
                            destinationFileName = Path.Combine(AppFolderManager.GetFolder(FolderTypes.DataFolder), "tiwebscript.osj");
                            break;
                    }
                    // Each non-configuration file is still handed to ManageExtra, including those
                    // whose directory matched no case.
                    ExtraFilesManager.ManageExtra(fileinfo, destinationFileName);
                }
            }

            // salvo localmente il progetto
            {
                if (operationsCorrectlyCompleted)
                {
                    // The whole data folder, project XML and extras together, is zipped with the
                    // project password into the default project file.
                    string fullProject = Path.Combine(AppFolderManager.GetFolder(FolderTypes.DataFolder), AppAttributes.DefaultProjectFileName);
                    BTUtil.Zip(fullProject, AppAttributes.ProjectPassword, AppFolderManager.GetFolder(FolderTypes.DataFolder), "*.*");
                }
            }
        }

        /// <summary>
        /// Turns the given project into a zipped conf.xml, adds an optional script, and sends both
        /// to the device. Any exception is logged and reported as a false flag rather than
        /// rethrown.
        /// </summary>
        public void DownloadConfiguration(XmlDocument project, Form parent, out bool operationCorrectlyCompleted)
        {
            try
            {
                // Ripristino le cartelle
                AppFolderManager.ClearFolder(FolderTypes.DataFolder, BTUtil.DeleteOptions.All);
                // Both folders are emptied first, so files from an earlier run cannot end up in
                // the zip or the transfer list.
                AppFolderManager.ClearFolder(FolderTypes.ConversionFolder, BTUtil.DeleteOptions.All);
                // salvo temporaneamente il progetto
                string prjFullName = Path.Combine(AppFolderManager.GetFolder(FolderTypes.ConversionFolder), "prj.xml");
                // The project is written to disk because the converter and the zip step work on
                // files, not on the in-memory document.
                project.Save(prjFullName);

                // converto prj.xml in conf.xml
                // se presente il file di conversione lo eseguo
                if (AppAttributes.Prj2confFileName != string.Empty)
                {
                    string convFileName = Path.Combine(AppFolderManager.AppDataFolder, AppAttributes.Prj2confFileName);
                    var converter = new Converter();
                    converter.Init(prjFullName, convFileName, Localize.ResManager);

                    var files = converter.Convert();
                    string confFile = Path.Combine(AppFolderManager.GetFolder(FolderTypes.ConversionFolder), GUIDirectorConstants.CONFXML);
                    // Only the first converted file becomes conf.xml. The conversion folder was
                    // cleared at the start, so File.Copy does not meet an existing target.
                    File.Copy(files[0].FullPath, confFile);
                }

                // zippo il file di conf.xml
                string zipConfFullName = Path.Combine(AppFolderManager.GetFolder(FolderTypes.DataFolder), GUIDirectorConstants.CONFZIP);
                // Only conf.xml is zipped, because the pattern passed is its file name; prj.xml in
                // the same folder is left out.
                BTUtil.Zip(zipConfFullName, AppAttributes.ProjectPassword, AppFolderManager.GetFolder(FolderTypes.ConversionFolder), GUIDirectorConstants.CONFXML);
                
                // Ripristino le cartelle
                AppFolderManager.ClearFolder(FolderTypes.ConversionFolder, BTUtil.DeleteOptions.All);
                // aggiungo il file zippato da trasferire alla periferica
                BTFileInfo fileInfo = new BTFileInfo(AppFolderManager.GetFolder(FolderTypes.DataFolder), GUIDirectorConstants.CONFZIP, AppAttributes.ProjectPassword, BTFileInfo.BTFileType.CfgFileType);
                // The zipped configuration is registered as the configuration entry of the
                // transmit list used by GetTxFiles below.
                ExtraFilesManager.AddConfZipToTxList(fileInfo);

                // se presente aggiungo anche script
                string fullName = Path.Combine(AppFolderManager.GetFolder(FolderTypes.PluginUserToolDefFld), "tiwebscript.osj");
                if (File.Exists(fullName))
                {
                    BTFileInfo fileScript = null;
                    // Dir "4" is the same directory that UploadConfiguration maps back to
                    // tiwebscript.osj, so a script sent here is restored under that name on
                    // upload.
                    var scriptExtraInfo = new ExtraXmlInfo { Dir = "4", Id = "1", Name = "script", Type = "zip", Ver = "1.0.0" };
                    string nameWithPath = ExtraFileManager.BuildExtraFile(AppFolderManager.GetFolder(FolderTypes.PluginUserToolDefFld),
                                                                           AppFolderManager.GetFolder(FolderTypes.TempTxFolder),
                                                                           "btxtrpsw",
                                                                           scriptExtraInfo,
                                                                           true,
                                                                           false,
                                                                           "tiwebscript.osj");
                    // The file built in the temporary transmit folder is wrapped and given its
                    // extra XML info before it is added to the transmit list.
                    fileScript = new BTFileInfo(nameWithPath, "btxtrpsw");
                    fileScript.CreateExtraXMLFileInfo();

                    ExtraFilesManager.UpdateTxList(fileScript);
                }

                OperationType opType = OperationType.Tx;
                List<BTFileInfo> lstTx = ExtraFilesManager.GetTxFiles();
                GenericUtilities.LogBTFileInfoList(lstTx, "[BTEsuWizard33Manager][DownloadConfiguration]");

                var opInfo = new ProtocolOperationInfo(opType, ExtraFilesManager.GetTxFiles(), 5000);
                SetRulesBTEsuWiz33(opInfo, opType);
                ProtocolHelper.AddOperationWithReset(opInfo);
                // On a false flag the method returns, but the finally block below still runs.
                _btesuWiz.RunEmbedded(parent, GenericUtilities.ThemeParser, AppAttributes.SoftwareFriendlyName, AppAttributes.Language, AppAttributes.Brand, AppFolderManager.GetFolder(FolderTypes.ResFolder), AppFolderManager.GetFolder(FolderTypes.PluginUsrTool), AppHelper.Mdev_BTEsuWiz33, UPNPSelectionMode.A, AppFolderManager.GetFolder(FolderTypes.LogFolder), (short)LogManager.GetLogLevel(), AppAttributes.TimeZone, GlobalProperties.GetCheckMode(), out operationCorrectlyCompleted);
                if (!operationCorrectlyCompleted)
                    return;
            }
            catch (Exception ex)
            {
                LogManager.LogException(ex, "[BTEsuWizard33Manager][DownloadConfiguration]");
                // The flag must be set here because an exception can occur before RunEmbedded
                // assigns it.
                operationCorrectlyCompleted = false;
            }
            finally
            {             
                // Ripristino le cartelle
                AppFolderManager.ClearFolder(FolderTypes.DataFolder, BTUtil.DeleteOptions.All);
                // Runs on success, failure and exception alike, so no data, temporary or
                // conversion files survive a download.
                AppFolderManager.ClearFolder(FolderTypes.TempTxFolder, BTUtil.DeleteOptions.All);
                AppFolderManager.ClearFolder(FolderTypes.ConversionFolder, BTUtil.DeleteOptions.All);
            }
        }

        /// <summary>
        /// Queues an UpdateCfg operation over the configuration restore files, not a firmware
        /// image, and returns the wizard's success flag.
        /// </summary>
        public void UpdateFirmware(Form parent, out bool operationCorrectlyCompleted)
        {
            OperationType opType = OperationType.UpdateCfg;

            // Unlike upload and download, no timeout argument is given here.
            ProtocolOperationInfo updateCfgOpInfo = new ProtocolOperationInfo(opType, ExtraFilesManager.GetCfgRestoreFiles());
            SetRulesBTEsuWiz33(updateCfgOpInfo, opType);
            ProtocolHelper.AddOperationWithReset(updateCfgOpInfo);
            _btesuWiz.RunEmbedded(parent, GenericUtilities.ThemeParser, AppAttributes.SoftwareFriendlyName, AppAttributes.Language, AppAttributes.Brand, AppFolderManager.GetFolder(FolderTypes.ResFolder), AppFolderManager.GetFolder(FolderTypes.PluginUsrTool), AppHelper.Mdev_BTEsuWiz33, UPNPSelectionMode.A, AppFolderManager.GetFolder(FolderTypes.LogFolder), (short)LogManager.GetLogLevel(), AppAttributes.TimeZone, GlobalProperties.GetCheckMode(), out operationCorrectlyCompleted);
        }

        /// <summary>
        /// Only drops the reference to the wizard; nothing on it is called.
        /// </summary>
        public void Dispose()
        {
            if (_btesuWiz != null)
            {
                _btesuWiz = null;
            }
        }

        /// <summary>
        /// Copies transmit or receive rules onto an operation according to its type. Tx and Rx read
        /// the configured rule lists, and UpdateCfg derives one rule per restore file. Any other
        /// type adds no rules.
        /// </summary>
        private static void SetRulesBTEsuWiz33(ProtocolOperationInfo operation, OperationType opType)
        {
            switch (opType)
            {
                case OperationType.Tx:
                    foreach (ExtraFileRule efr in AppAttributes.ExtraRulesBTEsuWizardTx)
                    {
                        // Transmit rules carry an action and whether the file depends on the
                        // configuration. Receive rules below carry only an action.
                        operation.AddRuleTx(efr.Dir, efr.TxAction, efr.ConfDependent);
                    }
                    break;
                case OperationType.Rx:
                    foreach (ExtraFileRule efr in AppAttributes.ExtraRulesBTEsuWizardRx)
                    {
                        operation.AddRuleRx(efr.Dir, efr.RxAction);
                    }
                    break;
                case OperationType.UpdateCfg:
                    foreach (BTFileInfo fileInfo in ExtraFilesManager.GetCfgRestoreFiles())
                    {
                        // Each restore file adds a rule for its own directory with no action and
                        // no configuration dependency. A directory such as "4" gives rule
                        // directory 4, while a non-numeric Dir makes int.Parse throw
                        // FormatException.
                        operation.AddRuleTx(int.Parse(fileInfo.ExtraXmlInfo.Dir), ExtraFileRule.TxActionVal.None, false);
                    }
                    break;
                default: break;                 
            }
        }

        #region IProtocolManager Membri di

        /// <summary>
        /// Declared to satisfy the interface; this class never raises it.
        /// </summary>
        public event ParametersUpdatedhandler ParametersUpdated;

        #endregion

        #region IProtocolManager Membri di

        /// <summary>
        /// Queues a connectivity test with no files and no rules, then runs the wizard.
        /// </summary>
        public void DeviceInfo(Form parent, out bool cancel)
        {
            var opType = OperationType.TestConnectivity;
            ProtocolOperationInfo opInfo = new ProtocolOperationInfo(opType);
            ProtocolHelper.AddOperationWithReset(opInfo);
            // cancel receives the same out value that the other methods treat as the success flag.
            _btesuWiz.RunEmbedded(parent, GenericUtilities.ThemeParser, AppAttributes.SoftwareFriendlyName, AppAttributes.Language, AppAttributes.Brand, AppFolderManager.GetFolder(FolderTypes.ResFolder), AppFolderManager.GetFolder(FolderTypes.PluginUsrTool), AppHelper.Mdev_BTEsuWiz33, UPNPSelectionMode.A, AppFolderManager.GetFolder(FolderTypes.LogFolder), (short)LogManager.GetLogLevel(), AppAttributes.TimeZone, GlobalProperties.GetCheckMode(), out cancel);
        }
        #endregion

        #region IProtocolManager, what the wizard does not support

        /// <summary>
        /// Each member in this region throws for every call, whatever its arguments.
        /// </summary>
        public bool RunInitOperation(Form parent, bool cancelMeansApplicationExit)
        {
            throw new NotSupportedException();
        }

        public void RecreateProtocolInstance()
        {
            throw new NotSupportedException();
        }

        public void StopMonitoring()
        {
            throw new NotSupportedException();
        }

        public void StartMonitoring()
        {
            throw new NotSupportedException();
        }

        public CalraVia.Protocol.ProtocolManager.ProtocolManager GetProtocolManagerInstance()
        {
            throw new NotSupportedException();
        }

        public object GetDataForControl(object obj)
        {
            throw new NotSupportedException();
        }

        public string PrintToFile()
        {
            throw new NotSupportedException();
        }

        public void CloseSession()
        {
            throw new NotSupportedException();
        }

        public void ActivateLogging(bool active)
        {
            throw new NotSupportedException();
        }

        #endregion

        #region Utility Methods
        /// <summary>
        /// Converts the configured integer into the enum through its decimal string. For example, 3
        /// becomes "3" and then the member with value 3. Enum.Parse accepts numeric strings even
        /// when no member has that value.
        /// </summary>
        private static SupportedProtocol ParseSupportedProtocols(int val)
        {
            return (SupportedProtocol)Enum.Parse(typeof(SupportedProtocol), val.ToString());
        }
        #endregion
    }
}
