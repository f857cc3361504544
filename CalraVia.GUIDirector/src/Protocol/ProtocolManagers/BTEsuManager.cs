/*
 * Connects the application to a device protocol manager for one device type. ParseProtocolInfo
 * reads protocol, device, tuning and credential settings from the property file into
 * AppAttributes.ProtocolInformations. CreateMultiDeviceInfo turns those settings into a device
 * descriptor stored in AppHelper.Mdev. Each device operation (upload, download, firmware update,
 * device info) queues one ProtocolOperationInfo through ProtocolHelper, attaches file rules via
 * SetRules, and opens the protocol manager's GUI with the same fixed arguments plus that
 * descriptor. The calls must run in that order, since each step reads the shared state the
 * previous one leaves behind.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.IO;
using System.Xml;

using CalraVia.GUIDirector.Localization;
using CalraVia.GUIDirector.Utilities;
using static CalraVia.GUIDirector.Utilities.GenericUtilities;
using CalraVia.GUIDirector.Managers;
using CalraVia.GUIDirector.Properties;
using CalraVia.GUIDirector.Protocol.ProtocolInfos;

using CalraVia.GUIMasterCommon;

using CalraVia.Protocol.ProtocolManager;
using CalraVia.Protocol.ProtocolManager.Model;
using CalraVia.Protocol.ProtocolManager.Parameters;
using CalraVia.Protocol.ProtocolManager.Providers;

using CalraVia.Core;
using CalraVia.Core.Utils;

namespace CalraVia.GUIDirector.Protocol.ProtocolManagers {
	/// <summary>
	/// Implements IProtocolManager, but only protocol-info parsing, descriptor creation, the four
	/// device operations, Dispose and GetProtocolManagerInstance do any work; the other members
	/// throw NotSupportedException.
	/// </summary>
	class BTEsuManager:IProtocolManager {

		#region IProtocolManager Members

		/// <summary>
		/// The single ProtocolManager whose LaunchGUI runs every operation; it is created in the
		/// constructor and set to null by Dispose.
		/// </summary>
		ProtocolManager _protocolManager;

		internal BTEsuManager() {
			_protocolManager = new ProtocolManager();
		}
				
		/// <summary>
		/// The object initializer builds the whole info object before assigning it, so if any
		/// property getter throws, ProtocolInformations keeps its previous value. String settings
		/// use GetProperty and numeric ones use GetIntProperty, all under appParams/protocol.
		/// </summary>
		public void ParseProtocolInfo() {

			AppAttributes.ProtocolInformations = new BTEsuProtocolInfosPM() {
				Btesu2Ver = PropertyParser.GetProperty("appParams/protocol/btesu2Ver"),
				WatershedVer = PropertyParser.GetProperty("appParams/protocol/watershedVer"),
				RequestUploadVer = PropertyParser.GetProperty("appParams/protocol/requestUploadVer"),
				ManagedFirmwareVersion = PropertyParser.GetProperty("appParams/protocol/managedFirmwareVersion"),
				DeviceFriendlyName = PropertyParser.GetProperty("appParams/protocol/device/deviceFriendlyName"),
				DeviceCodeEthOpen = PropertyParser.GetProperty("appParams/protocol/device/deviceCodeEthOpen"),
				DeviceCodeUSB = PropertyParser.GetProperty("appParams/protocol/device/deviceCodeUSB"),
				DeviceID = PropertyParser.GetProperty("appParams/protocol/device/deviceID"),
				SupportedProtocols = ParseSupportedProtocols(PropertyParser.GetIntProperty("appParams/protocol/supportedProtocols")),
				UsbVIdsPids = PropertyParser.GetNodeChildrenAttributeValueList("appParams/protocol/usbVidsPids", "value"),
				RebootMinDelay = PropertyParser.GetIntProperty("appParams/protocol/device/tuning/rebootMinDelay"),
				UsbSerialTransferResultTimeoutFactor = PropertyParser.GetIntProperty("appParams/protocol/device/tuning/usbSerialTransferResultTimeoutFactor"),
				UsbSerialDefaultReadTimeout = PropertyParser.GetIntProperty("appParams/protocol/device/tuning/usbSerialDefaultReadTimeout"),
				UsbSerialTxDelay = PropertyParser.GetIntProperty("appParams/protocol/device/tuning/usbSerialTxDelay"),
				RetryDelayOnReboot = PropertyParser.GetIntProperty("appParams/protocol/device/tuning/retryDelayOnReboot"),
				SerialOpenPortRetry = PropertyParser.GetIntProperty("appParams/protocol/device/tuning/serialOpenPortRetry"),
				SerialOpenPortDelayOnRetry = PropertyParser.GetIntProperty("appParams/protocol/device/tuning/serialOpenPortDelayOnRetry"),

				ConfPwd	= PropertyParser.GetProperty("appParams/protocol/device/passwords/confPwd"),
				DefaultPwd = PropertyParser.GetProperty("appParams/protocol/device/passwords/defaultPwd"),
				ExtraPwd = PropertyParser.GetProperty("appParams/protocol/device/passwords/extraPwd"),
				ServicePackPassword = PropertyParser.GetProperty("appParams/protocol/device/passwords/zipFrwPassword"),
				Ftp_user_uploadCfg = PropertyParser.GetProperty("appParams/protocol/device/passwords/ftp/ftp_user_uploadCfg"),
				Ftp_pwd_uploadCfg = PropertyParser.GetProperty("appParams/protocol/device/passwords/ftp/ftp_pwd_uploadCfg"),
				Ftp_user_downloadCfg = PropertyParser.GetProperty("appParams/protocol/device/passwords/ftp/ftp_user_downloadCfg"),
				Ftp_pwd_downloadCfg = PropertyParser.GetProperty("appParams/protocol/device/passwords/ftp/ftp_pwd_downloadCfg"),
				Ftp_user_updateFw = PropertyParser.GetProperty("appParams/protocol/device/passwords/ftp/ftp_user_updateFw"),
				Ftp_pwd_updateFw = PropertyParser.GetProperty("appParams/protocol/device/passwords/ftp/ftp_pwd_updateFw"),
				Ftp_user_ConfRecovery = PropertyParser.GetProperty("appParams/protocol/device/passwords/ftp/ftp_user_ConfRecovery"),
				Ftp_pwd_ConfRecovery = PropertyParser.GetProperty("appParams/protocol/device/passwords/ftp/ftp_pwd_ConfRecovery"),
				Ftp_user_UpdateRecovery = PropertyParser.GetProperty("appParams/protocol/device/passwords/ftp/ftp_user_UpdateRecovery"),
				Ftp_pwd_UpdateRecovery = PropertyParser.GetProperty("appParams/protocol/device/passwords/ftp/ftp_pwd_UpdateRecovery"),
			};
		}

		/// <summary>
		/// Converts the integer to its decimal text and parses that text as an enum value; for
		/// example, 3 becomes "3" and then (SupportedProtocol)3. Enum.Parse accepts numeric text
		/// even when no named member has that value.
		/// </summary>
		static SupportedProtocol ParseSupportedProtocols (int val) {

			return (SupportedProtocol)Enum.Parse(typeof(SupportedProtocol), val.ToString());
		}

        /// <summary>
        /// Requires ParseProtocolInfo to have run. If ProtocolInformations is not a
        /// BTEsuProtocolInfosPM, the as-cast yields null and the first use of protInfo throws
        /// NullReferenceException.
        /// </summary>
        public void CreateMultiDeviceInfo() {

            MultiDeviceInfo multiDeviceInfo = new MultiDeviceInfo();
			// Marks the descriptor as handled by the device-protocol provider.
			multiDeviceInfo.ManagedProtocolProvider = ManagedProtocolProvider.DEVICEPROTOCOL;

			BTEsuProtocolInfosPM protInfo = AppAttributes.ProtocolInformations as BTEsuProtocolInfosPM; 

			// The configured supported-protocols value becomes the default allowed set for all
			// devices in the descriptor.
			multiDeviceInfo.DefaultAllowedProtocols = protInfo.SupportedProtocols;

			BTESUSingleDeviceInfo btesuSingleDeviceInfo = new BTESUSingleDeviceInfo();

			btesuSingleDeviceInfo.BTESU2Ver = protInfo.Btesu2Ver;

			btesuSingleDeviceInfo.ManagedFirmwareVersion = protInfo.ManagedFirmwareVersion;
			btesuSingleDeviceInfo.RequestUploadVer = protInfo.RequestUploadVer;

			btesuSingleDeviceInfo.UsbVidsPids = protInfo.UsbVIdsPids;
			btesuSingleDeviceInfo.WatershedVer = protInfo.WatershedVer;

			// Uses AppAttributes.ExtraPwd and the current project password, not values from
			// protInfo, so these reflect AppAttributes at the moment this method runs.
			btesuSingleDeviceInfo.SetCfgRestoreFiles(AppFolderManager.GetFolder(FolderTypes.AppFolder), AppAttributes.ExtraPwd, AppAttributes.ProjectPassword, true);

			btesuSingleDeviceInfo.SetDeviceCodes(protInfo.DeviceCodeEthOpen, protInfo.DeviceCodeUSB, protInfo.DeviceID);

			btesuSingleDeviceInfo.SetPasswords(protInfo.ConfPwd, protInfo.ServicePackPassword, protInfo.Ftp_user_uploadCfg, protInfo.Ftp_pwd_uploadCfg,
			                                   protInfo.Ftp_user_downloadCfg, protInfo.Ftp_pwd_downloadCfg, protInfo.Ftp_user_updateFw, protInfo.Ftp_pwd_updateFw,
			                                   protInfo.Ftp_user_ConfRecovery, protInfo.Ftp_pwd_ConfRecovery, protInfo.Ftp_user_UpdateRecovery, protInfo.Ftp_pwd_UpdateRecovery);

			
			btesuSingleDeviceInfo.SetTuningParameters(protInfo.UsbSerialTransferResultTimeoutFactor, protInfo.UsbSerialDefaultReadTimeout,
			                                          protInfo.UsbSerialTxDelay, protInfo.RetryDelayOnReboot, protInfo.RebootMinDelay, protInfo.SerialOpenPortRetry, protInfo.SerialOpenPortDelayOnRetry);
			// The descriptor holds exactly one device, and AppHelper.Mdev is the object every
			// LaunchGUI call in this class receives.
			multiDeviceInfo.AddDevice(btesuSingleDeviceInfo);
			AppHelper.Mdev = multiDeviceInfo;
		}

		/// <summary>
		/// Reads the configuration from the device: it queues a receive operation, runs the GUI,
		/// and on success rebuilds the app-data folder from the received files. It then zips that
		/// folder into the default project file.
		/// </summary>
		public void UploadConfiguration(Form parent, out bool operationsCorrectlyCompleted) {

			OperationType operation = OperationType.UPLOADCONFIG;

			// This list is fetched only for logging; the operation below is built from a second
			// GetRxFiles call.
			List<CalraVia.Core.FileManagement.BTFileInfo> receiveList = ExtraFilesManager.GetRxFiles();
			GenericUtilities.LogBTFileInfoList(receiveList, "[BTEsuWizard33Manager][UploadConfiguration]");

			ProtocolOperationInfo uploadOpInfo = new ProtocolOperationInfo(operation, ExtraFilesManager.GetRxFiles(), 5000,
			                                                               AppFolderManager.GetFolder(FolderTypes.CommonExtraFolder));
			// Adds one receive rule per entry of AppAttributes.ExtraRulesRx.
			SetRules(uploadOpInfo, operation);

			// Every operation method in this class queues its operation this way before calling
			// LaunchGUI.
			ProtocolHelper.AddOperationWithReset(uploadOpInfo);

			// Each operation passes the same argument set, ending in the fixed booleans false and
			// true. The completion flag comes back through the out parameter.
			_protocolManager.LaunchGUI(parent,
                                                   GenericUtilities.ThemeParser,
                                                   AppAttributes.SoftwareFriendlyName,
                                                   AppAttributes.Language,
                                                   AppAttributes.Brand,
                                                   AppFolderManager.GetFolder(FolderTypes.CommonExtraFolder),
                                                   AppHelper.Mdev,
			                                       UPNPSelectionMode.AUTO,
                                                   AppFolderManager.GetFolder(FolderTypes.BinaryResources),
                                                   (short)LogManager.GetLogLevel(),
                                                   AppAttributes.TimeZone, 
                                                   GlobalProperties.GetCheckMode(),
                                                   false,
			                                       true,
			                                       out operationsCorrectlyCompleted);
			// On failure the method returns before touching the app-data folder, so no project zip
			// is produced.
			if(!operationsCorrectlyCompleted)
				return;

                        // The folder is emptied first so that the project zip built at the end
                        // contains only files from this upload.
                        AppFolderManager.ClearFolder(FolderTypes.AppDataFolder,
                                                     BTUtil.DeleteOptions.All);

			// Walks the received-file list of the first operation of AppHelper.FirstDeviceInfo
			// after the transfer.
			foreach (CalraVia.Core.FileManagement.BTFileInfo file in AppHelper.FirstDeviceInfo.Operations[0].FileListRx) {

				// Configuration files are unpacked into the project XML inside app-data; every
				// other file is dispatched by its extra-info directory.
				if (file.FileType == CalraVia.Core.FileManagement.BTFileInfo.BTFileType.CONFIGURATION) {

					ExtraFilesManager.ManageConfZip(file, Path.Combine(AppFolderManager.GetFolder(FolderTypes.AppDataFolder), GUIDirectorConstants.PROJECTXML));

				} else {
					String destinationFileName = null;
					
					// The directory is trimmed before matching, so " 4" also selects the script
					// case. Only directory "4" gets a destination (tiwebscript.osj in app-data);
					// any other directory leaves destinationFileName null for ManageExtra.
					switch (file.ExtraXmlInfo.Dir.Trim()) {
						case "4":
                                destinationFileName = Path.Combine(AppFolderManager.GetFolder(FolderTypes.AppDataFolder), "tiwebscript.osj");
	                            break;
						default:
							break;
					}

					ExtraFilesManager.ManageExtra(file, destinationFileName);
				}
			}

			{

                                // Zips every file in app-data (pattern *.*) into the default
                                // project file in that same folder, protected with the project
                                // password. The braces only limit the scope of zipFile.
                                String zipFile = Path.Combine(AppFolderManager.GetFolder(FolderTypes.AppDataFolder),
			                                              AppAttributes.DefaultProjectFileName);

                                BTUtil.Zip(zipFile, AppAttributes.ProjectPassword, AppFolderManager.GetFolder(FolderTypes.AppDataFolder), "*.*");
			}
		}

		/// <summary>
		/// Sends the project to the device. It saves the project XML, converts it with a template
		/// into the configuration XML, zips that, and queues the zip. If a script file exists in
		/// the temp folder, it packs and queues that too, then runs the GUI. Any exception is
		/// logged and reported as a failed operation, and the finally block empties the staging
		/// folders on every path.
		/// </summary>
		public void DownloadConfiguration(XmlDocument project, Form parent, out bool operationCorrectlyCompleted) {

			try {

                                AppFolderManager.ClearFolder(FolderTypes.AppDataFolder,
                                                             BTUtil.DeleteOptions.All);

                                // The Btesu folder is emptied here so that File.Copy below never
                                // finds an existing CONFXML target, which would make it throw
                                // IOException.
                                AppFolderManager.ClearFolder(FolderTypes.BtesuFolder,
                                                             BTUtil.DeleteOptions.All);

                                String prjFile = Path.Combine(AppFolderManager.GetFolder(FolderTypes.BtesuFolder),
				                                      "prj.xml");

                                project.Save(prjFile);

                                // The conversion template is located through the
                                // AppFolderManager.AppDataFolder property.
                                String prj2confTemplate = Path.Combine(AppFolderManager.AppDataFolder,
				                                               AppAttributes.Prj2confFileName);

                                CalraVia.Converters.XmlToXml.Converter converter = new CalraVia.Converters.XmlToXml.Converter();

                                converter.Init(prjFile, prj2confTemplate, Localize.ResManager);
				
				// The converter reads prj.xml with the template and returns the generated files.
				List<CalraVia.Core.FileManagement.BTFileInfo> list = converter.Convert();

                                String confXmlFile = Path.Combine(AppFolderManager.GetFolder(FolderTypes.BtesuFolder),
				                                          GUIDirectorConstants.CONFXML);
				
				// Only the first converted file is used. An empty result throws
				// ArgumentOutOfRangeException, which the catch block reports as failure.
				File.Copy(list[0].FullPath, confXmlFile);

                                String confZipFile = Path.Combine(AppFolderManager.GetFolder(FolderTypes.AppDataFolder),
				                                          GUIDirectorConstants.CONFZIP);

                                // Zips only the CONFXML file from the Btesu folder into CONFZIP in
                                // app-data, protected with the project password.
                                BTUtil.Zip(confZipFile, AppAttributes.ProjectPassword, AppFolderManager.GetFolder(FolderTypes.BtesuFolder), GUIDirectorConstants.CONFXML);

                                // The Btesu folder is cleared once its content is in the zip.
                                AppFolderManager.ClearFolder(FolderTypes.BtesuFolder,
                                                             BTUtil.DeleteOptions.All);

				// Describes the zip as a CONFIGURATION file protected with the project password,
				// so the transmit list treats it as the configuration.
				CalraVia.Core.FileManagement.BTFileInfo info = new CalraVia.Core.FileManagement.BTFileInfo(AppFolderManager.GetFolder(FolderTypes.AppDataFolder),
                                                                                                          GUIDirectorConstants.CONFZIP, AppAttributes.ProjectPassword,
														   CalraVia.Core.FileManagement.BTFileInfo.BTFileType.CONFIGURATION);
				ExtraFilesManager.AddConfZipToTxList(info);

                                String scriptOsjFile = Path.Combine(AppFolderManager.GetFolder(FolderTypes.TempFolder),
				                                            "tiwebscript.osj");

				// The script is sent only when tiwebscript.osj exists in the temp folder;
				// otherwise only the configuration zip is queued.
				if(File.Exists(scriptOsjFile)) {
					CalraVia.Core.FileManagement.BTFileInfo scriptFileInfo = null;
					
					CalraVia.Core.FileManagement.ExtraXmlInfo xmlInfo = new CalraVia.Core.FileManagement.ExtraXmlInfo();
					// Directory "4" matches the directory that UploadConfiguration maps back to
					// tiwebscript.osj, so a script sent here is restored by a later upload.
					xmlInfo.Dir = "4";
					xmlInfo.Id = "1";
					xmlInfo.Name = "script";
					xmlInfo.Type = "zip";
					xmlInfo.Ver = "1.0.0";
					
					// Packs tiwebscript.osj from the temp folder into an extra file in the extra
					// folder, protected with ExtraPwd, and returns the built file's path. The
					// booleans true and false are passed as they stand.
					String scriptZipFile = CalraVia.Core.FileManagement.ExtraFileManager.BuildExtraFile(AppFolderManager.GetFolder(FolderTypes.TempFolder),
					                                                                               AppFolderManager.GetFolder(FolderTypes.ExtraFolder),
					                                                                               AppAttributes.ExtraPwd,
					                                                                               xmlInfo, true, false,
					                                                                               "tiwebscript.osj");
					
					scriptFileInfo = new CalraVia.Core.FileManagement.BTFileInfo(scriptZipFile, AppAttributes.ExtraPwd);
					// Fills the file's extra-xml metadata before it is added to the transmit list.
					scriptFileInfo.CreateExtraXMLFileInfo();
					
					ExtraFilesManager.UpdateTxList(scriptFileInfo);
				}
				
				OperationType operation = OperationType.DOWNLOADCONFIG;
				
				// As in upload, this list is used only for logging, and the operation is built
				// from a fresh GetTxFiles call.
				List<CalraVia.Core.FileManagement.BTFileInfo> sendList = ExtraFilesManager.GetTxFiles();
				GenericUtilities.LogBTFileInfoList(sendList, "[BTEsuWizard33Manager][DownloadConfiguration]");
				
				ProtocolOperationInfo downloadOpInfo = new ProtocolOperationInfo(operation, ExtraFilesManager.GetTxFiles(), 5000);
				// Adds one transmit rule per entry of AppAttributes.ExtraRulesTx.
				SetRules(downloadOpInfo, operation);
				ProtocolHelper.AddOperationWithReset(downloadOpInfo);
				_protocolManager.LaunchGUI(parent,
                                                           GenericUtilities.ThemeParser,
                                                           AppAttributes.SoftwareFriendlyName,
                                                           AppAttributes.Language,
                                                           AppAttributes.Brand,
                                                           AppFolderManager.GetFolder(FolderTypes.CommonExtraFolder),
                                                           AppHelper.Mdev,
						                                   UPNPSelectionMode.AUTO,
                                                           AppFolderManager.GetFolder(FolderTypes.BinaryResources),
                                                           (short)LogManager.GetLogLevel(),
                                                           AppAttributes.TimeZone, 
                                                           GlobalProperties.GetCheckMode(),
                                                           false,
						                                   true,
						                                   out operationCorrectlyCompleted);
			}
			catch(Exception e) {
				// An out parameter must be assigned on every path; an exception thrown before
				// LaunchGUI returns would otherwise leave it unset, so it is set to false here.
				LogManager.LogException(e, "[BTEsuWizard33Manager][DownloadConfiguration]");
				operationCorrectlyCompleted = false;
			} finally {
                                // Runs after success, failure or exception alike, removing the
                                // project files, the built script zip and any Btesu leftovers.
                                AppFolderManager.ClearFolder(FolderTypes.AppDataFolder,
                                                             BTUtil.DeleteOptions.All);


                                AppFolderManager.ClearFolder(FolderTypes.ExtraFolder,
                                                             BTUtil.DeleteOptions.All);

                                AppFolderManager.ClearFolder(FolderTypes.BtesuFolder,
                                                             BTUtil.DeleteOptions.All);
			}
		}

		/// <summary>
		/// Queues a firmware update carrying the cfg-restore files, with one transmit rule per file
		/// added by SetRules, then runs the GUI. Unlike upload and download, it neither stages nor
		/// clears any folder.
		/// </summary>
		public void UpdateFirmware(Form parent, out bool operationCorrectlyCompleted) {

			OperationType operation = OperationType.UPDATEFIRMWARE;

			ProtocolOperationInfo updateFirmwareOpInfo = new ProtocolOperationInfo(operation, ExtraFilesManager.GetCfgRestoreFiles());
			SetRules(updateFirmwareOpInfo, operation);
			ProtocolHelper.AddOperationWithReset(updateFirmwareOpInfo);
			


			_protocolManager.LaunchGUI(parent,
                                                   GenericUtilities.ThemeParser,
                                                   AppAttributes.SoftwareFriendlyName,
                                                   AppAttributes.Language,
                                                   AppAttributes.Brand,
                                                   AppFolderManager.GetFolder(FolderTypes.CommonExtraFolder),
                                                   AppHelper.Mdev,
			                                       UPNPSelectionMode.AUTO,
                                                   AppFolderManager.GetFolder(FolderTypes.BinaryResources),
                                                   (short)LogManager.GetLogLevel(),
                                                   AppAttributes.TimeZone, 
                                                   GlobalProperties.GetCheckMode(),
                                                   false,
			                                       true,
			                                       out operationCorrectlyCompleted);
		}

		/// <summary>
		/// This member and the other unsupported interface members throw NotSupportedException, so
		/// callers must not rely on them for this device type.
		/// </summary>
		public object GetDataForControl(object obj) {
			throw new NotSupportedException();
		}

		/// <summary>
		/// Only drops the reference; nothing is disposed on the ProtocolManager itself. Afterwards
		/// GetProtocolManagerInstance returns null.
		/// </summary>
		public void Dispose() {
			if (_protocolManager != null) {
				_protocolManager = null;
			}
		}

		public void RecreateProtocolInstance() {
			throw new NotSupportedException();
		}

		public void CloseSession() {
			throw new NotSupportedException();
		}

		public bool RunInitOperation(Form parent, bool cancelMeansApplicationExit) {
			throw new NotSupportedException();
		}

		public void StopMonitoring() {
			throw new NotSupportedException();
		}

		public void StartMonitoring() {
			throw new NotSupportedException();
		}

		public ProtocolManager GetProtocolManagerInstance() { return _protocolManager; }

		public String PrintToFile() {
			throw new NotSupportedException();
		}
		
		public event ParametersUpdatedhandler ParametersUpdated;
		
		/// <summary>
		/// Queues a DEVICEINFO operation with no files and no rules; SetRules is not called. The
		/// out parameter named cancel receives the same LaunchGUI flag that the other methods treat
		/// as "completed correctly".
		/// </summary>
		public void DeviceInfo(Form parent, out bool cancel) {
			
			OperationType operation = OperationType.DEVICEINFO;
			ProtocolOperationInfo deviceInfoOpInfo = new ProtocolOperationInfo(operation);
			ProtocolHelper.AddOperationWithReset(deviceInfoOpInfo);
			
			_protocolManager.LaunchGUI(parent,
                                                   GenericUtilities.ThemeParser,
                                                   AppAttributes.SoftwareFriendlyName,
                                                   AppAttributes.Language,
                                                   AppAttributes.Brand,
                                                   AppFolderManager.GetFolder(FolderTypes.CommonExtraFolder),
                                                   AppHelper.Mdev,
			                                       UPNPSelectionMode.AUTO,
                                                   AppFolderManager.GetFolder(FolderTypes.BinaryResources),
                                                   (short)LogManager.GetLogLevel(),
                                                   AppAttributes.TimeZone, 
                                                   GlobalProperties.GetCheckMode(),
                                                   false,
			                                       true,
			                                       out cancel);
		}
		
		public void ActivateLogging(bool active) {
			throw new NotSupportedException();
		}

		#endregion
		
		/// <summary>
		/// Adds file rules according to the operation type. DEVICEINFO and any other type fall to
		/// default and get no rules.
		/// </summary>
		private static void SetRules(ProtocolOperationInfo operation, OperationType opType) {
			
			switch (opType) {
				case OperationType.DOWNLOADCONFIG: {
					// Each transmit rule carries a directory, an action and a
					// configuration-dependency flag.
					foreach (var rule in AppAttributes.ExtraRulesTx) {						
						operation.AddRuleTx(rule.Dir, rule.TxAction, rule.ConfDependent);
					}
					break;
				}
				case OperationType.UPLOADCONFIG: {
					// Receive rules carry only the directory and the action.
					foreach (var rule in AppAttributes.ExtraRulesRx) {
						operation.AddRuleRx(rule.Dir, rule.RxAction);
					}
					break;
				}
                case OperationType.UPDATEFIRMWARE: {
	                    // Soft restore operation in order to flash firmware
	                    foreach (CalraVia.Core.FileManagement.BTFileInfo file in ExtraFilesManager.GetCfgRestoreFiles()) {
		                    // Each file's Dir text must parse as an integer. For example, "4" adds
		                    // rule (4, NONE, false), while non-numeric text makes Int32.Parse
		                    // throw out of UpdateFirmware before the GUI opens.
		                    operation.AddRuleTx(Int32.Parse(file.ExtraXmlInfo.Dir), ExtraFileRule.TxActionVal.NONE, false);
	                    }
	                    
	                    break;
				}
				default:
					break;
			}
			
			


		}

	}
}
