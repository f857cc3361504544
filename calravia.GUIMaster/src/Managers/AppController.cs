/*
 * Acts as the main window's command hub. Most menu actions raise a matching event and leave the
 * work to its subscriber. A few actions run their own dialogs first: picking a file to import,
 * editing the Modbus node list, running Modbus tests, and confirming an unsaved project on exit.
 * Status bar updates go through the shared StatusBarManager. The constructor places the SDC and
 * validity controls on the main form, so both modules must be ready before the first GetInstance
 * call. Project status is cached so that Exit can tell whether to offer saving.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using CalraVia.Core.Exceptions;
using CalraVia.Core.ParametersManagement;
using CalraVia.Core.Resources;
using CalraVia.GUI.CommonComponents.ParamSelection;
using CalraVia.GUIMasterCommon;
using CalraVia.Protocol.ProtocolManager;
using CalraVia.Protocol.ProtocolManager.Model.Tests;
using calravia.GUIMaster.Utilities;

namespace calravia.GUIMaster.Managers
{
    #region Classes

    /// <summary>
    /// This class contains all services that can be asked to GUIMaster to perform,
    /// but that are of no interest to the other object in GUIMaster to know
    /// </summary>
    internal class AppController
    {
        #region Properties

        private readonly MainForm _mainForm;

        /// <summary>
        /// Not readonly because SetSdcModule swaps in a new module and moves its control onto the
        /// form.
        /// </summary>
        private CalraVia.SDC.SDCManager _sdcModule;

        private readonly CalraVia.BTValidityManager.ValidityManager _validityManagerModule;

        private readonly StatusBarManager _statusbarManager;

        /// <summary>
        /// Starts as an empty list, so the node dialog can open before SetModBusNodeList is ever
        /// called.
        /// </summary>
        private List<GenericTreeItem> _modBusNodes = new List<GenericTreeItem>();

        /// <summary>
        /// Written only by SetProjectStatus and read by IsProjectModified, which decides whether
        /// Exit asks to save.
        /// </summary>
        private ProjectStatus _projectStatus;

        #endregion Properties


        #region Singleton members

        private static readonly object _lockObj = new object();

        /// <summary>
        /// The class instance
        /// </summary>
        private static AppController _instance = null;

        /// <summary>
        /// Private so that instances come only from GetInstance; BuildGUI runs here, which puts the
        /// module controls on the form as soon as the instance exists.
        /// </summary>
        private AppController(MainForm mainForm, CalraVia.SDC.SDCManager sdcModule, CalraVia.BTValidityManager.ValidityManager validityManagerModule, StatusBarManager statusbarManager)
        {
            _mainForm = mainForm;
            _sdcModule = sdcModule;
            _validityManagerModule = validityManagerModule;
            _statusbarManager = statusbarManager;

            this.BuildGUI();
        }

        /// <summary>
        /// The first call creates the instance; later calls return that same instance and ignore
        /// their arguments until ReleaseInstance clears it.
        /// </summary>
        internal static AppController GetInstance(MainForm mainForm, CalraVia.SDC.SDCManager sdcModule, CalraVia.BTValidityManager.ValidityManager validityManagerModule, StatusBarManager statusbarManager)
        {
            return _instance ?? (_instance = new AppController(mainForm, sdcModule, validityManagerModule, statusbarManager));
        }

        /// <summary>
        /// Releases the singleton instance.
        /// </summary>
        internal static void ReleaseInstance()
        {
            lock (_lockObj)
            {
                _instance = null;
            }
        }
        #endregion Singleton members

        #region Events
        internal event GUIAskUserEventHandler ConfirmLanguageChangedRequested;

        internal event GUIClosedEventHandler MainFormClosed;

        internal event GUILanguageChangedEventHandler LanguageChanged;

        internal event GUICommandEventHandler InitialMenuMatricialRequested;

        internal event GUICommandEventHandler NewProjectRequested;

        internal event GUICommandEventHandler SaveProjectRequested;

        internal event GUICommandEventHandler OpenProjectRequested;

        internal event GUICommandEventHandler AppInfoRequested;

        internal event GUICommandEventHandler UploadRequested;

        internal event GUICommandEventHandler DownloadRequested;

        internal event GUICommandEventHandler UpdateFirmwareRequested;

        internal event GUICommandEventHandler DeviceInfoRequested;

        internal event GUICommandEventHandler ImportRequested;

        internal event GUICommandEventHandler PrintToFileRequested;

        internal event GUICommandEventHandler BeginMonitoringRequested;

        internal event GUICommandEventHandler StopMonitoringRequested;

        internal event GUICommandEventHandler ChangeDeviceRequested;

        internal event GUICommandEventHandler CSVExportRequested;

        internal event GUICommandEventHandler TestSelectionAndExecutionRequested;

        internal event GUIModBasNodesVisibilityEventHandler ModBusNodesVisibilityChanged;

        internal event GUICommandEventHandler ActivateLoggingRequested;
        #endregion Events

        /// <summary>
        /// Opens a tree selector on the current node list. Only when the dialog is not cancelled is
        /// the edited list stored and ModBusNodesVisibilityChanged raised with it.
        /// </summary>
        internal void ShowModBasNodes()
        {
            using (TreeParamSelector gridParam = new TreeParamSelector(GenericUtilities.AppLanguage, ((BTResourceManager)GenericUtilities.ResourceManager).TextID))
            {
                gridParam.Theme = GenericUtilities.ThemeParser;
                gridParam.UICulture = System.Threading.Thread.CurrentThread.CurrentUICulture;
                gridParam.SetData(_modBusNodes);
                gridParam.ShowDialog();
                // On Cancel the method returns here, so the stored list and subscribers stay as
                // they were.
                if (gridParam.DialogResult == System.Windows.Forms.DialogResult.Cancel)
                    return;

                _modBusNodes = gridParam.GetData();
            }
            if (this.ModBusNodesVisibilityChanged != null)
                this.ModBusNodesVisibilityChanged(this, _modBusNodes);
        }

        /// <summary>
        /// Shows the test form modally, owned by the main window, and calls UnInit only after the
        /// dialog closes.
        /// </summary>
        internal void SelectAndExecuteTests(ProtocolManager protocolManager, Tests tests)
        {
            ModbusTestForm modbusTestForm = new ModbusTestForm();
            modbusTestForm.Init(tests, protocolManager);
            modbusTestForm.ShowDialog(_mainForm);

            modbusTestForm.UnInit();
        }

        internal void CallInitialMenuMatricial()
        {
            if (this.InitialMenuMatricialRequested != null)
                this.InitialMenuMatricialRequested(this, null);
        }

        internal void NewProject()
        {
            if (this.NewProjectRequested != null)
                this.NewProjectRequested(this, null);
        }

        /// <summary>
        /// The isSaveAs flag is passed as the event argument so the handler can tell Save from Save
        /// As.
        /// </summary>
        internal void SaveProject(bool isSaveAs)
        {
            if (this.SaveProjectRequested != null)
                this.SaveProjectRequested(this, isSaveAs);
        }

        internal void OpenProject()
        {
            if (this.OpenProjectRequested != null)
                this.OpenProjectRequested(this, null);
        }

        internal void ShowAppInfo()
        {
            if (AppInfoRequested != null)
                AppInfoRequested(this, null);
        }

        internal void DoUpload()
        {
            if (UploadRequested != null)
                UploadRequested(this, null);
        }

        internal void DoDownload()
        {
            if (DownloadRequested != null)
                DownloadRequested(this, null);
        }

        internal void DoUpdateFirmware()
        {
            if (UpdateFirmwareRequested != null)
                UpdateFirmwareRequested(this, null);
        }

        internal void DoRequestDeviceInfo()
        {
            if (DeviceInfoRequested != null)
                DeviceInfoRequested(this, null);
        }

        internal void DoTestSelectionAndExecution()
        {
            if (this.TestSelectionAndExecutionRequested != null)
                this.TestSelectionAndExecutionRequested(this, null);
        }

        internal void DoCSVExport()
        {
            if (this.CSVExportRequested != null)
                this.CSVExportRequested(this, null);
        }

        /// <summary>
        /// The new logging state is the event argument; other plain commands pass null.
        /// </summary>
        internal void DoActivateLogs(bool active)
        {
            if (this.ActivateLoggingRequested != null)
                this.ActivateLoggingRequested(this, active);
        }

        /// <summary>
        /// Asks for a file and then for confirmation, and raises ImportRequested with the chosen
        /// path only if both answers are OK.
        /// </summary>
        internal void Import()
        {
            string MHZFilter = GenericUtilities.ResourceManager.GetString("mhzFileFilter", new string[0]);
            // If the resource lookup returns a marker containing "NOSTRING", the filter falls back
            // to "*.MHZ|*.MHZ", which lists only .MHZ files.
            if (MHZFilter.Contains("NOSTRING"))
                MHZFilter = "*.MHZ|*.MHZ";

            string fileName;
            using (OpenFileDialog openFileDialog = new OpenFileDialog())
            {
                openFileDialog.Filter = MHZFilter;
                if (openFileDialog.ShowDialog() != DialogResult.OK)
                    return;

                fileName = openFileDialog.FileName;
            }
            string caption = GenericUtilities.ResourceManager.GetString("confirmDataImportCaption", new string[0]);
            string text = GenericUtilities.ResourceManager.GetString("confirmDataImportText", new string[0]);
            // A null owner is passed, so the confirmation box has no parent window.
            DialogResult decision = MessageBox.Show(null, text, caption, MessageBoxButtons.OKCancel, MessageBoxIcon.Exclamation);
            if (decision != DialogResult.OK)
                return;

            if (this.ImportRequested != null)
                this.ImportRequested(this, fileName);
        }

        internal void PrintToFile()
        {
            if (this.PrintToFileRequested != null)
                this.PrintToFileRequested(this, null);
        }

        internal void BeginMonitoring()
        {
            if (this.BeginMonitoringRequested != null)
                this.BeginMonitoringRequested(this, null);
        }

        internal void StopMonitoring()
        {
            if (this.StopMonitoringRequested != null)
                this.StopMonitoringRequested(this, null);
        }

        internal void ChangeDevice()
        {
            if (this.ChangeDeviceRequested != null)
                this.ChangeDeviceRequested(this, null);
        }

        internal void SetModbusCommandStatus()
        {
            _mainForm.SetModbusCommandStatus();
        }

        internal void SetBTEsuCommandStatus()
        {
            _mainForm.SetBTEsuCommandStatus();
        }

        internal void SetCommandStatus(string key, bool status)
        {
            _mainForm.SetCommandStatus(key, status);
        }

        /// <summary>
        /// Removes the current SDC control from the main layout and adds the new module's control
        /// in its place. Layout is suspended around the swap.
        /// </summary>
        internal void SetSdcModule(CalraVia.SDC.SDCManager sdcModule)
        {
            try
            {
                _mainForm.SuspendLayout();
                _mainForm.tableLayoutPanelMain.Controls.Remove(_sdcModule.Sdc);
                _sdcModule = sdcModule;
                _mainForm.tableLayoutPanelMain.Controls.Add(_sdcModule.Sdc);
                _mainForm.ResumeLayout();
            }
            catch (Exception ex)
            {
                // A BTException is rethrown as it is; any other failure becomes a BTException with
                // the localized "unable to set SDC module" message.
                if (ex is BTException)
                    throw ex;

                throw new BTException(GenericUtilities.ResourceManager.GetString("err.UnableSetSdcModule", new string[0]));
            }
        }

        internal void SetModBusNodeList(List<GenericTreeItem> modBusNodes)
        {
            _modBusNodes = modBusNodes;
        }

        internal void SetProjectStatus(ProjectStatus projectStatus)
        {
            // The status is cached for IsProjectModified; the null file name leaves the file name
            // panel unchanged.
            _projectStatus = projectStatus;
            _statusbarManager.UpdateStatusBar(projectStatus, null);
        }

        internal void SetProjectValidity(bool isProjectValid)
        {
            _statusbarManager.UpdateValidityIcon(isProjectValid);
        }

        internal void SetFileName(string fileName)
        {
            // Passing ProjectStatus.None leaves the file status icon unchanged and updates only
            // the name.
            _statusbarManager.UpdateStatusBar(ProjectStatus.None, fileName);
        }

        internal void StartRotatingBar()
        {
            _statusbarManager.StartRotatingBar();
        }

        internal void StopRotatingBar()
        {
            _statusbarManager.StopRotatingBar();
        }

        /// <summary>
        /// The bar runs from 0 to prgMaxValue; values later sent to ReportProgress should stay in
        /// that range.
        /// </summary>
        internal void StartProgressWait(int prgMaxValue)
        {
            _statusbarManager.StartProgressWait(prgMaxValue);
        }

        internal void StopProgressWait()
        {
            _statusbarManager.StopProgressWait();
        }

        internal void ReportProgress(int prgValue)
        {
            _statusbarManager.ReportProgress(prgValue);
        }

        /// <summary>
        /// Returns false when the user declines to close, or picks Cancel in the save prompt.
        /// Otherwise it raises MainFormClosed with the save choice, releases the app folders and
        /// returns true.
        /// </summary>
        internal bool Exit(bool doAskSaving)
        {
            if (!GenericUtilities.AskUserCloseApp())
                return false;

            bool doSave = false;
            // The save prompt appears only when the caller asks for it and the cached status has
            // the Modified flag.
            if (doAskSaving && this.IsProjectModified())
            {
                DialogResult ret = MessageBox.Show(
                    GenericUtilities.GetString("mainForm.message.confirmSave"),
                    AppAttributes.SoftwareFriendlyName.Replace('_', ' '),
                    MessageBoxButtons.YesNoCancel, MessageBoxIcon.Exclamation);

                // Yes sets doSave to true. No is not handled, so the app closes without saving;
                // Cancel stops the exit.
                switch (ret)
                {
                    case System.Windows.Forms.DialogResult.Cancel:
                        return false;
                    case System.Windows.Forms.DialogResult.Yes:
                        doSave = true;
                        break;
                }
            }

            // The save decision is handed to the subscriber, which does any saving before the app
            // folders are released.
            if (this.MainFormClosed != null)
                MainFormClosed(this, doSave);

            AppFolderManager.UninitAppFolders();

            return true;
        }

        /// <summary>
        /// Returns whatever the ConfirmLanguageChangedRequested subscriber answers for the given
        /// language.
        /// </summary>
        internal bool UserConfirmLanguageChange(string language)
        {
            return ConfirmLanguageChangedRequested(language);
        }

        /// <summary>
        /// Switches the UI language: it reloads resources, refreshes the status bar label, sets the
        /// thread culture and text direction, reapplies the theme and notifies subscribers. The
        /// language is stored in the ini file only if the subscriber returns true, or if there is
        /// none.
        /// </summary>
        internal bool SetLanguage(string languageCode, Form form)
        {
            bool result = true;

            // Resource and ini code use underscores, for example "pt-BR" becomes "pt_BR". The
            // culture lookup below uses hyphens.
            GenericUtilities.AppLanguage = languageCode.Replace('-', '_');
            GenericUtilities.InitResourceManager();

            // Must come after AppLanguage is set, because the status bar label is read from it.
            _statusbarManager.SetLanguageId();

            System.Threading.Thread.CurrentThread.CurrentUICulture = GenericUtilities.GetCulture(languageCode.Replace('_', '-'));
            // Right-to-left layout is turned on only when the new culture is the one stored in
            // CultureHT under "ar".
            GenericUtilities.ThemeParser.RightToLeft = System.Threading.Thread.CurrentThread.CurrentUICulture == GenericUtilities.CultureHT["ar"];
            GenericUtilities.ThemeParser.ApplyTheme(form);
            // When the language is changed from a secondary form, the main form is re-themed as
            // well so both windows match.
            if (AppHelper.AppMainForm != null && !(form is MainForm))
                GenericUtilities.ThemeParser.ApplyTheme(AppHelper.AppMainForm);

            if (LanguageChanged != null)
                result = LanguageChanged(this, languageCode.Replace('-', '_'));

            if (result)
                CalraVia.GUIMasterCommon.IniFileManager.SetLanguage(languageCode.Replace('-', '_'));

            return result;
        }

        /// <summary>
        /// Called once from the constructor. It sets the tab order so that the SDC control comes
        /// before the validity control, then adds each control to its container on the main form.
        /// </summary>
        private void BuildGUI()
        {
            // Set tab index
            _sdcModule.Sdc.TabIndex = 0;
            _validityManagerModule.BTValidityGUI.TabIndex = 1;

            // Renders the control over form
            _mainForm.tableLayoutPanelMain.Controls.Add(_sdcModule.Sdc);
            _mainForm.validatorPanelContainer.Controls.Add(_validityManagerModule.BTValidityGUI);
        }

        /// <summary>
        /// ProjectStatus is tested as flags, so any status with the Modified bit set counts,
        /// whatever other bits it has.
        /// </summary>
        private bool IsProjectModified()
        {
            return (_projectStatus & ProjectStatus.Modified) == ProjectStatus.Modified;
        }
    }
    #endregion Classes
}
