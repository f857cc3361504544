/*
 * Picks one protocol manager from AppAttributes.Protocol and exposes it through a lazily created,
 * lock-guarded singleton, and most instance methods simply forward to that manager. The
 * constructor has the manager parse its protocol info and build the multi-device info. For BTESU
 * it also hands the config-restore files to ExtraFilesManager. It then subscribes to the manager's
 * ParametersUpdated event and re-raises it to its own listeners. Static helpers clear and fill the
 * operation queue on the first device info, which callers prepare before launching a manager
 * operation.
 */
using System;
using System.Windows.Forms;
using System.Xml;

using CalraVia.Core;
using P = CalraVia.Protocol.ProtocolManager;
using Model = CalraVia.Protocol.ProtocolManager.Model;
using CalraVia.GUIMasterCommon;
using CalraVia.GUIDirector;
using CalraVia.GUIDirector.Utilities;
using CalraVia.GUIDirector.Managers;
using CalraVia.Protocol.ProtocolManager.Providers;
using CalraVia.Protocol.ProtocolManager.Model;
using CalraVia.GUIDirector.Protocol.ProtocolManagers;

namespace CalraVia.GUIDirector.Protocol {
	internal class ProtocolHelper {
		internal event ParametersUpdatedhandler ParametersUpdated;
		/// <summary>
		/// Assigned only in the constructor; it remains null when AppAttributes.Protocol matches
		/// none of the three handled providers.
		/// </summary>
		private IProtocolManager protMgr;

		/// <summary>
		/// Created once under _lockObj by GetInstance and never reassigned, so the protocol chosen
		/// by the first call is kept from then on.
		/// </summary>
		static ProtocolHelper _instance;
		static readonly object _lockObj = new object();

		private ProtocolHelper() {
			#region switch (AppAttributes.Protocol)
			// Every branch calls ParseProtocolInfo and then CreateMultiDeviceInfo on the new
			// manager; only the BTESU branch also initialises ExtraFilesManager, passing the same
			// restore-file list as both first and third argument.
			switch (AppAttributes.Protocol) {
				#region case Model.ManagedProtocol.BTESU:
				case Model.ManagedProtocolProvider.BTESU:
					if (AppAttributes.UseBTEsuWizard33) {
						protMgr = new BTEsuWizard33Manager();
						protMgr.ParseProtocolInfo();
						protMgr.CreateMultiDeviceInfo();
						LogManager.Log("[ProtocolHelper][ProtocolHelper] Chiamata a ExtraFilesManager.Init");
						// The wizard variant takes its restore files from
						// FirstDeviceInfoBTEsuWiz33 rather than FirstDeviceInfo, so the two BTESU
						// paths must keep their device info sources apart.
						ExtraFilesManager.Init(AppHelper.FirstDeviceInfoBTEsuWiz33.CfgRestoreFiles, AppAttributes.ExtraFilesForUpload, AppHelper.FirstDeviceInfoBTEsuWiz33.CfgRestoreFiles);
					} else {
						protMgr = new BTEsuManager();
						protMgr.ParseProtocolInfo();
						protMgr.CreateMultiDeviceInfo();
						// FirstDeviceInfo must be a BTESUSingleDeviceInfo here; otherwise the as
						// cast yields null and reading CfgRestoreFiles throws.
						ExtraFilesManager.Init((AppHelper.FirstDeviceInfo as BTESUSingleDeviceInfo).CfgRestoreFiles, AppAttributes.ExtraFilesForUpload, (AppHelper.FirstDeviceInfo as BTESUSingleDeviceInfo).CfgRestoreFiles);
					}
					break;
				#endregion

				#region case Model.ManagedProtocol.MODBUS:
				case Model.ManagedProtocolProvider.MODBUS:
					protMgr = new ModbusManager();
					protMgr.ParseProtocolInfo();
					protMgr.CreateMultiDeviceInfo();
					break;
				#endregion

				#region case Model.ManagedProtocol.NOSBADSIM4:
				case Model.ManagedProtocolProvider.NOSBADSIM4:
					// The context string must match exactly and is case-sensitive; any other value
					// falls back to the plain Pelsario manager.
					if (AppAttributes.AppContext.Equals(GUIDirectorConstants.MatricialDigitalContext))
						protMgr = new PelsarioManagerMD();
					else
						protMgr = new PelsarioManager();
					protMgr.ParseProtocolInfo();
					protMgr.CreateMultiDeviceInfo();
					break;
				#endregion
			}
			#endregion

			// Runs after the switch because it needs protMgr already assigned; with no matching
			// provider it subscribes nothing.
			AssignEvents();
		}

		/// <summary>
		/// Reloads the transmit list with the config-restore files, choosing the same device info
		/// source as the constructor. For NOSBADSIM4 and MODBUS it only writes the log lines,
		/// leaving the list untouched.
		/// </summary>
		internal void SetCfgRestoreFilesTx() {
            LogManager.Log(">>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>");
			LogManager.Log("[ProtocolHelper][SetCfgRestoreFilesTx] Resetto la lista di file da spedire con i CFGRestore");
			#region switch (AppAttributes.Protocol)
			switch (AppAttributes.Protocol)
			{
					#region case Model.ManagedProtocol.BTESU:
				case Model.ManagedProtocolProvider.BTESU:
					if (AppAttributes.UseBTEsuWizard33) {
						ExtraFilesManager.SetTxFiles(AppHelper.FirstDeviceInfoBTEsuWiz33.CfgRestoreFiles);
					} else {
						ExtraFilesManager.SetTxFiles((AppHelper.FirstDeviceInfo as BTESUSingleDeviceInfo).CfgRestoreFiles);
					}
					break;
					#endregion

					#region case Model.ManagedProtocol.NOSBADSIM4:
				case Model.ManagedProtocolProvider.NOSBADSIM4:
					break;
					#endregion

					#region case Model.ManagedProtocol.MODBUS:
				case Model.ManagedProtocolProvider.MODBUS:
					break;
					#endregion
			}
			#endregion
            LogManager.Log("[ProtocolHelper][SetCfgRestoreFilesTx] End");
            LogManager.Log(">>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>");
			LogManager.Log("");
			LogManager.Log("");
			LogManager.Log("");
		}

		#region Events (Assign, Unassign, Events)

			#region AssignEvents ()
			private void AssignEvents () {
				if (protMgr != null) {
					// Forwards the manager's parameter updates through this class's own
					// ParametersUpdated event, so listeners subscribe to the singleton rather than
					// to the manager.
					protMgr.ParametersUpdated += new ParametersUpdatedhandler(_protocolManager_ParametersUpdated);
				}
			}
			#endregion

			#region UnassignEvents ()
			private void UnassignEvents () {
				if (protMgr != null) {
					// Removal works with a fresh delegate because delegates compare equal when
					// they share the same target and method.
					protMgr.ParametersUpdated -= new ParametersUpdatedhandler(_protocolManager_ParametersUpdated);
				}
			}
			#endregion

			#region Events

			private void _protocolManager_ParametersUpdated(CalraVia.Core.ParametersManagement.ParametersTree pars) {
				// The event field is null while nobody has subscribed, so the check avoids
				// invoking a null delegate.
				if (ParametersUpdated != null) {
					ParametersUpdated(pars);
				}
			}

			#endregion Events

		#endregion

		internal static ProtocolHelper GetInstance() {
			lock (_lockObj) {
				// The lock ensures that concurrent first calls run the constructor, and thus
				// protocol selection and file initialisation, only once.
				return _instance ?? (_instance = new ProtocolHelper());
			}
		}

		#region Methods
		
		#region RecreateProtocolInstance()

		internal void RecreateProtocolInstance() {
			protMgr.RecreateProtocolInstance();
		}

		#endregion

		#region RunInitOperation (Form parent)
		/// <summary>
		/// The returned flag comes straight from the manager; cancelMeansApplicationExit is passed
		/// through unchanged.
		/// </summary>
		internal bool RunInitOperation (Form parent, bool cancelMeansApplicationExit) {
			return protMgr.RunInitOperation(parent, cancelMeansApplicationExit);
		}
		#endregion

		#region UploadConfiguration (Form parent, out bool operationCorrectlyCompleted)
		/// <summary>
		/// Legge la configurazione dal protocollo per poterla caricare sul guimaster.
		/// </summary>
		/// <param name="operationCorrectlyCompleted"></param>
		internal void UploadConfiguration(Form parent, out bool operationCorrectlyCompleted) {
			protMgr.UploadConfiguration(parent, out operationCorrectlyCompleted);
		}
		#endregion

		#region DownloadConfiguration (XmlDocument currentProject, Form parent, out bool operationCorrectlyCompleted)
		/// <summary>
		/// Scarica la configurazione sull'apparecchio e riavvia quest'ultimo.
		/// </summary>
		/// <param name="currentProject">L'intera struttura del progetto.</param>
		/// <param name="operationCorrectlyCompleted"></param>
		internal void DownloadConfiguration(XmlDocument currentProject, Form parent, out bool operationCorrectlyCompleted) {
			protMgr.DownloadConfiguration(currentProject, parent, out operationCorrectlyCompleted);
		}
		#endregion

		#region UpdateFirmware (Form parent)
		internal void UpdateFirmware(Form parent, out bool operationCorrectlyCompleted) {
			protMgr.UpdateFirmware(parent, out operationCorrectlyCompleted);
		}
		#endregion

		#region GetDataForControl(Object obj)
		internal object GetDataForControl(Object obj) {
			return protMgr.GetDataForControl(obj);
		}
		#endregion
	
		#region DeviceInfoRequest (Form parent, out bool cancel)
		/// <summary>
		/// Esegue una richiesta di informazioni all'apparecchio.
		/// </summary>
		/// <param name="parent">Form Parent</param>
		/// <param name="cancel">Indica l'uscita a seguito della pressione del bottone "Cancel".</param>
		internal void DeviceInfoRequest (Form parent, out bool cancel) {
			protMgr.DeviceInfo(parent, out cancel);
		}
		#endregion
		#endregion

		#region Operations

		#region ResetOperations()
		/// <summary>
		/// The branch depends on GenericUtilities.IsBTEsu(): when true, only the wizard device
		/// info's queue is cleared, otherwise FirstDeviceInfo's.
		/// </summary>
		internal static void ResetOperations () {
			#region if (GenericUtilities.IsBTEsu())
			if (GenericUtilities.IsBTEsu()) {
				AppHelper.FirstDeviceInfoBTEsuWiz33.Operations.Clear();
				return;
			}
			#endregion

			AppHelper.FirstDeviceInfo.Operations.Clear();
		}
		#endregion ResetOperations()

		#region AddOperation (*)

		#region AddOperation(ProtocolOperationInfo operation)
		internal static void AddOperation(ProtocolOperationInfo operation) {
			// Appends without clearing, so operations run in the order they were added after an
			// AddOperationWithReset.
			AppHelper.FirstDeviceInfo.AddOperation(operation);
		}
		#endregion

		#region AddOperation(ProtocolOperationInfoBTEsuWiz33 operation)
		/// <summary>
		/// Private, so outside code queues wizard operations only through AddOperationWithReset,
		/// which clears the queue first.
		/// </summary>
		private static void AddOperation(calravia.BtESUWizard.model.ProtocolOperationInfo operation) {
			AppHelper.FirstDeviceInfoBTEsuWiz33.AddOperation(operation);
		}
		#endregion

		#region AddOperationWithReset(ProtocolOperationInfo operation)
		/// <summary>
		/// Starts a fresh queue. For example, a SetRowCfgAndWait added here, followed by
		/// AddOperation calls for an Upload and a CleanRxQueue, leaves three operations queued in
		/// that order. The list cleared follows IsBTEsu(), while the add always targets
		/// FirstDeviceInfo.
		/// </summary>
		internal static void AddOperationWithReset(ProtocolOperationInfo operation) {
			ResetOperations();
			AddOperation(operation);
		}
		#endregion

		#region AddOperationWithReset(ProtocolOperationInfoBTEsuWiz33 operation)
		internal static void AddOperationWithReset(calravia.BtESUWizard.model.ProtocolOperationInfo operation) {
			ResetOperations();
			AddOperation(operation);
		}

		#endregion

		#endregion AddOperation (*)

		#endregion Operations

		#region Utilities Functions
			/// <summary>
			/// Forwards to the manager; ProtocolHelper itself does not implement IDisposable, so
			/// callers must invoke this explicitly.
			/// </summary>
			internal void Dispose () {
				protMgr.Dispose();
			}

			internal string PrintToFile() {
				return protMgr.PrintToFile();
			}
		#endregion Utilities Functions

		/// <summary>
		/// Monitoring control, session closing and logging all delegate to the selected manager
		/// without extra state here.
		/// </summary>
		internal void StopMonitoring() {
			protMgr.StopMonitoring();
		}

		internal void StartMonitoring() {
			protMgr.StartMonitoring();
		}

		internal void CloseSession() {
			protMgr.CloseSession();
		}		

		internal void ActivateLogging(bool active) {
			protMgr.ActivateLogging(active);
		}

		/// <summary>
		/// Gives callers the underlying ProtocolManager so they can reach members this class does
		/// not wrap.
		/// </summary>
		internal P.ProtocolManager GetProtocolManagerInstance() {
			return protMgr.GetProtocolManagerInstance();
		}
	}
}
