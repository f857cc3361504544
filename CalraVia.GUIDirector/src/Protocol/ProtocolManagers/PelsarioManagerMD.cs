using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using System.Xml.Serialization;

using CalraVia.Core.ParametersManagement;
using CalraVia.Core.FileManagement;
using CalraVia.Core.Utils;
using CalraVia.Protocol.ProtocolManager;
using CalraVia.Protocol.ProtocolManager.Parameters;
using CalraVia.GUIMasterCommon;
using CalraVia.GUIDirector.Utilities;
using CalraVia.GUIDirector.Managers;
using CalraVia.Protocol.ProtocolManager.Providers;
using CalraVia.Protocol.ProtocolManager.Model;

namespace CalraVia.GUIDirector.Protocol.ProtocolManagers {
	/// <summary>
	/// Matrix-digital variant: the device is the master entry point, and configuration upload reads
	/// the device's own config back and rebuilds a project from it.
	/// </summary>
	class PelsarioManagerMD : PelsarioManager {

		public override void CreateMultiDeviceInfo() {
			base.CreateMultiDeviceInfo();
			// Set after the base creates the device info, which this assignment would otherwise be
			// overwritten by or fail to find.
			AppHelper.Mdev.DeviceContext = DeviceContext.MasterEntryPoint;
		}

		/// <summary>
		/// Function to "upload" a project from a MD; it's located here
		/// because we have to send a command to the MD to read the
		/// configuration and we have to apply some action on the file
		/// received before populationg the new project.
		/// 
		/// It extracts the conf.xml received from the MD, renames it to
		/// project.xml and then builds the project package.
		/// </summary>
		/// <param name="parent"></param>
		/// <param name="operationCorrectlyCompleted"></param>
		public override void UploadConfiguration(Form parent, out bool operationCorrectlyCompleted) {
			try {
				// Delete the txfile
				ExtraFilesManager.ResetTxFileList();

				#region Set the information to download a project.zip
				BTFileInfo sendConfXmlInfo = null;

				// The device returns its configuration under this name inside the received
				// package; it is later unzipped under the same name.
				const string Sconf = GUIDirectorConstants.CONFXML;

				// Both target folders are emptied first, so leftover files from an earlier run
				// cannot be unzipped or packaged by mistake.
				CalraVia.GUIMasterCommon.AppFolderManager.ClearFolder(FolderTypes.project, (BTUtil.DeleteOptions.ClearReadOnlyAttributes | BTUtil.DeleteOptions.ClearHiddenAttributes));
				CalraVia.GUIMasterCommon.AppFolderManager.ClearFolder(FolderTypes.RepoPath, (BTUtil.DeleteOptions.ClearReadOnlyAttributes | BTUtil.DeleteOptions.ClearHiddenAttributes));

				//	** conf.xml File **
				//---------------------
                ExtraXmlInfo prjctExtraXmlInfo = new ExtraXmlInfo();
                prjctExtraXmlInfo.Dir = "project";
                prjctExtraXmlInfo.Id = "1";
                prjctExtraXmlInfo.Name = "project";
                prjctExtraXmlInfo.Type = "project";
                prjctExtraXmlInfo.Ver = "1.0.0";
				// This request file is written into WorkingCfg, which the finally block empties
				// once the upload is over.
				string fullName = ExtraFileManager.BuildExtraFile(Path.Combine(AppFolderManager.AppDataFolder, @"res\xml"),
					AppFolderManager.GetFolder(FolderTypes.WorkingCfg), "btxtrpsw", prjctExtraXmlInfo, false, false, Sconf);

				sendConfXmlInfo = new BTFileInfo(fullName, "btxtrpsw");
				sendConfXmlInfo.CreateExtraXMLFileInfo();

				ExtraFilesManager.UpdateTxList(sendConfXmlInfo);
				#endregion

				#region Creation and queuing of ProtocolOperationInfo s used to communicate with the device (Pelsario)
                ProtocolOperationInfo ctOp = new ProtocolOperationInfo(OperationType.SetRowCfgAndWait, new List<BTFileInfo> { sendConfXmlInfo });
				// Resets the queue so the request goes first, followed by the upload and then the
				// receive-queue clean.
				ProtocolHelper.AddOperationWithReset(ctOp);

				List<BTFileInfo> txFiles = ExtraFilesManager.GetTxFiles();
				GenericUtilities.LogBTFileInfoList(txFiles, "[PelsarioManagerMD][UploadConfiguration]");
                ProtocolOperationInfo upldOp = new ProtocolOperationInfo(OperationType.Upload, ExtraFilesManager.GetTxFiles(), AppFolderManager.GetFolder(FolderTypes.RepoPath));
				ProtocolHelper.AddOperation(upldOp);

				ProtocolHelper.AddOperation(new ProtocolOperationInfo(OperationType.CleanRxQueue));
			
				_protocolManager.LaunchGUI(parent, 								//Finestra chiamante
										   GenericUtilities.ThemeParser, 		//Tema grafico
										   AppAttributes.SoftwareFriendlyName, 	//Testo da mostrare nella barra di stato
										   AppAttributes.Language, 				//Lingua
										   AppAttributes.Brand, 					//Marchio
										   String.Empty, 							//Lista file da caricare
										   AppHelper.Mdev, 								//Info sull'apparecchio
										   UPNPSelectionMode.Partial, 			//Modalità di selezione
										   AppFolderManager.GetFolder(FolderTypes.Log),		//Folder dove mettere eventuali file di LOG.
										   (short)LogManager.GetLogLevel(), 	//Livello di log
										   AppAttributes.TimeZone, 				//Invia TimeZone
										   GlobalProperties.GetCheckMode(),		//Check mode -> Controllo dei file ricevuti.
										   false, 								//Esce in caso di FAIL
										   true,  								//MUST BE TRUE! Lancia PostWizardInit dopo la prima init riuscita.
										   out operationCorrectlyCompleted);

				// On failure nothing has been received, so extraction is skipped; the finally
				// block still clears the folders.
				if (!operationCorrectlyCompleted)
					return;
					#endregion

				#region Decompress/Copy Operations
				// Extract the conf.xml from the received package into the project folder and rename it to project.xml.
				BTFileInfo btFileInfo = upldOp.FileListRx.FirstOrDefault(f => f.ExtraXmlInfo.Dir.Equals("project"));
				BTUtil.UnzipSingleFile(btFileInfo.FullPath, AppAttributes.ExtraPwd, AppFolderManager.GetFolder(FolderTypes.project), GUIDirectorConstants.CONFXML, false, true);
				// File.Move throws if project.xml already exists, so the earlier folder clear is
				// what allows this step to succeed.
				File.Move(Path.Combine(AppFolderManager.GetFolder(FolderTypes.project), GUIDirectorConstants.CONFXML), Path.Combine(AppFolderManager.GetFolder(FolderTypes.project), GUIDirectorConstants.PROJECTXML));
				#endregion

				#region Zip
				// Compress the project.xml from the project folder into the project package.
				string projectFullName = Path.Combine(AppFolderManager.GetFolder(FolderTypes.project), AppAttributes.DefaultProjectFileName);
                BTUtil.Zip(projectFullName, AppAttributes.ProjectPassword, AppFolderManager.GetFolder(FolderTypes.project), GUIDirectorConstants.PROJECTXML);
				#endregion
			} catch (Exception e) {
				LogManager.LogException(e, "[PelsarioManager][UploadConfiguration]");
				MessageBox.Show(e.Message + "\n\n" + e.StackTrace);
				// Any failure shuts the application down instead of returning to the caller; the
				// out value is still set so the method can compile and return.
				Application.Exit();
				operationCorrectlyCompleted = false;
			} finally {
				CalraVia.GUIMasterCommon.AppFolderManager.ClearFolder(FolderTypes.WorkingCfg, (BTUtil.DeleteOptions.ClearReadOnlyAttributes | BTUtil.DeleteOptions.ClearHiddenAttributes));
                CalraVia.GUIMasterCommon.AppFolderManager.ClearFolder(FolderTypes.RepoPath, (BTUtil.DeleteOptions.ClearReadOnlyAttributes | BTUtil.DeleteOptions.ClearHiddenAttributes));
			}
		}

	}
}
