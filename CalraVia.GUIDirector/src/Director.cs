/*
 * Starts the application and connects its modules: Init reads the settings, builds the validity
 * manager, the SDC step panel, the optional SVM and the GUIMaster window in that order, then
 * attaches every main-window command. Project documents go from ProjectFileManager to the SDC
 * through PushProject and are then validated. Validation runs either straight from the SDC's
 * custom errors or through the SVM, whose results are moved onto the window's thread before they
 * are shown. Commands run inside Execute, so their exceptions are logged and raised as
 * ErrorCollected instead of leaving the event handler. With Modbus, device parameters also flow
 * from ProtocolHelper into the step panel.
 */
using System;
using System.Collections;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using System.Xml;

using CalraVia.BTValidityManager;
using CalraVia.Core.Exceptions;
using CalraVia.Core.ParametersManagement;
using CalraVia.Core.SDCCore.Interfaces;
using CalraVia.Core.Utils;
using CalraVia.Core.Validation.ProjectsValidity;
using CalraVia.GUIDirector.BabelFishDataImport;
using CalraVia.GUIDirector.Factories;
using CalraVia.GUIDirector.Localization;
using CalraVia.GUIDirector.Managers;
using CalraVia.GUIDirector.Protocol;
using CalraVia.GUIDirector.Utilities;
using CalraVia.GUIMasterCommon;
using CalraVia.Protocol.ProtocolManager.Model;
using CalraVia.SDC;
using calravia.GUIMaster.Managers;

namespace CalraVia.GUIDirector
{
    /// <summary>
    /// Owns the start of the program, the modules (validity manager, SDC, SVM, GUIMaster) and the
    /// project, and handles every command of the main window.
    /// </summary>
    internal class Director
    {
        /// <summary>
        /// Folder beside the program whose content is the application's data folder as shipped
        /// (default project, theme, module files, conversions); it is copied there at start.
        /// </summary>
        internal const string APP_DATA_FOLDER = "AppData";

        private ProtocolHelper _protocolHelper;
        private ProjectFileManager _projectFileManager;
        private ValidityManager _validityManager;
        private SDCManager _sdc;
        /// <summary>
        /// Stays null when AppAttributes.SvmPresent is false; Validate and ChangeLanguage test for
        /// that case.
        /// </summary>
        private SVM.SVM _svm;
        /// <summary>
        /// Its MainForm owns every dialog and message box the Director opens, and Run shows it.
        /// </summary>
        private calravia.GUIMaster.GUIMaster _guiMaster;
        private AppController _appController;

        /// <summary>
        /// Every error of the modules and of the commands ends here.
        /// </summary>
        internal event GuiDirectorErrorCollectedEventHandler ErrorCollected;

        #region Start

        /// <summary>
        /// Reads the settings, prepares the folders, the texts and the device, opens the default
        /// project and builds the modules around it.
        /// </summary>
        internal void Start()
        {
            // Puts the settings file in place before Init reads it through GetAppAttributes.
            GenericUtilities.InitAppAttributes();
            Init();
        }

        /// <summary>
        /// The start after the settings file is in place (InitAppAttributes).
        /// </summary>
        internal void Init()
        {
            GenericUtilities.GetAppAttributes();
            // True only when the configured context equals the MatricialDigital constant; every
            // other context leaves the mode off.
            AppAttributes.MatricialDigitalMode = AppAttributes.AppContext == GUIDirectorConstants.MatricialDigitalContext;
            GenericUtilities.InitApplication();
            // Copies the AppData folder that sits beside the assembly into the application data
            // folder on every start.
            BTUtil.CopyFolder(Path.Combine(Path.GetDirectoryName(typeof(Director).Assembly.Location), APP_DATA_FOLDER), AppFolderManager.AppDataFolder);
            // The language is set before any module is built, because each module receives
            // Localize.ResManager and the language code.
            Localize.InitLanguage(AppAttributes.Language);

            _protocolHelper = ProtocolHelper.GetInstance();

            _projectFileManager = ProjectFileManager.GetInstance(AppAttributes.DeviceLangPath, AppAttributes.TimeZonePath, AppAttributes.ProjectNamePath);

            _validityManager = (ValidityManager)new ValidityManagerFactory().GetModule(Localize.ResManager, AppAttributes.Language, AppFolderManager.GetFolder(FolderTypes.LogFolder), LogManager.GetLogLevel());
            _validityManager.ErrorCollected += ModuleErrorCollected;
            // The lambda reads the _sdc field when the event fires, not when it is attached, so
            // assigning _sdc on the next statement is enough.
            _validityManager.ValidityItemDoubleClick += item => _sdc.ValidityItemDoubleClick(item);

            _sdc = (SDCManager)new SDCFactory().GetModule(GenericUtilities.ThemeParser, AppAttributes.Brand, AppAttributes.SoftwareFriendlyName, AppFolderManager.AppDataFolder,
                AppFolderManager.GetFolder(FolderTypes.ExchangeFolder), GlobalProperties.GetMHZFileName, GlobalProperties.GetTmpMHZFileName, AppAttributes.SdcXmlFileName,
                Localize.ResManager, AppAttributes.Language, AppAttributes.TextID, LogManager.GetLogLevel(), LogManager.MyLogger);
            _sdc.ErrorCollected += ModuleErrorCollected;
            // Every save request from the step panel is answered with true.
            _sdc.TrySavingRequired += () => true;
            _sdc.GetDataForControlEvent += arg => _protocolHelper.GetDataForControl(arg);
            _sdc.ProjectModified += Sdc_ProjectModified;
            // Runs only after all of the SDC's handlers above are attached.
            _sdc.InitComponent();

            if (AppAttributes.SvmPresent)
            {
                _svm = (SVM.SVM)new SVMFactory().GetModule(AppFolderManager.AppDataFolder, AppAttributes.SvmXmlFileName, Localize.ResManager, AppAttributes.Language);
                _svm.ErrorCollected += ModuleErrorCollected;
                _svm.ValidationPerformed += Svm_ValidationPerformed;
                // The SVM takes its leaf descriptions from the SDC, so the SDC has to exist first;
                // ChangeLanguage hands over a fresh mapping later.
                _svm.HtLeafDescription = _sdc.GetLeafDescriptionMapping();
            }

            // The window is built last because it takes the SDC and the validity manager; its
            // AppController must exist before AssignCommands.
            _guiMaster = (calravia.GUIMaster.GUIMaster)new GUIMasterFactory().GetModule(GenericUtilities.ThemeParser, GenericUtilities.GetAppAttributes(), AppAttributes.TextID,
                AppAttributes.ValidityManagerPresent, AppAttributes.ActiveMenuItems, _sdc, _validityManager);
            _appController = _guiMaster.AppController;
            AssignCommands();

            // These handlers mirror the file manager's status and file name in the window; the
            // project then starts as not saved and with no file name.
            _projectFileManager.ProjectFileStatusChanged += status => _appController.SetProjectStatus(status);
            _projectFileManager.ProjectFileNameChanged += fileName => _appController.SetFileName(fileName);
            _projectFileManager.ProjectSaving += (sender, e) => _sdc.ProjectSaving();
            _projectFileManager.ResetFileName();
            _appController.SetProjectStatus(ProjectStatus.NotSaved);

            // Goes to the first step, then hands over the default project only when the file
            // manager actually holds a document.
            _sdc.GoToStep(0);
            if (_projectFileManager.GetProjectXml() != null)
                PushProject(SetProjectXmlAction.First);

            // Only Modbus attaches the parameter handler, enables the Modbus commands and reads
            // the device at start; other protocols skip all three.
            if (AppAttributes.Protocol == ManagedProtocolProvider.MODBUS)
            {
                _protocolHelper.ParametersUpdated += ProtocolHelper_ParametersUpdated;
                _appController.SetModbusCommandStatus();
                InitDevice();
            }
        }

        /// <summary>
        /// Shows the main window until it closes.
        /// </summary>
        internal void Run()
        {
            // Blocks until the main form closes, so Init must already have run.
            Application.Run(_guiMaster.MainForm);
        }

        private void AssignCommands()
        {
            // Each command is wrapped in Execute, so an exception is logged and reported as
            // ErrorCollected, and it is not rethrown into the window's event loop.
            _appController.NewProjectRequested += (sender, arg) => Execute(NewProject);
            _appController.OpenProjectRequested += (sender, arg) => Execute(() => OpenProject(ProjectFileManager.OpenProjectModes.OnOpen));
            _appController.InitialMenuMatricialRequested += (sender, arg) => Execute(InitialMenuMatricial);
            // The cast of arg to bool happens inside Execute, so an argument of the wrong type is
            // reported like any other command error; the same holds for the string and bool casts
            // below.
            _appController.SaveProjectRequested += (sender, arg) => Execute(() => SaveProject((bool)arg));
            // AppInfo is the only request here that is not wrapped in Execute.
            _appController.AppInfoRequested += (sender, arg) => ShowAppInfo();
            _appController.UploadRequested += (sender, arg) => Execute(Upload);
            _appController.DownloadRequested += (sender, arg) => Execute(Download);
            _appController.UpdateFirmwareRequested += (sender, arg) => Execute(UpdateFirmware);
            _appController.DeviceInfoRequested += (sender, arg) => Execute(DeviceInfo);
            _appController.ImportRequested += (sender, arg) => Execute(() => Import((string)arg));
            _appController.CSVExportRequested += (sender, arg) => Execute(() => _sdc.ExportCSV(AppFolderManager.MyDocumentsFolder));
            _appController.ActivateLoggingRequested += (sender, arg) => Execute(() => ActivateLogging((bool)arg));
            _appController.PrintToFileRequested += (sender, arg) => Execute(PrintToFile);
            // Monitoring starts on the protocol first and then on the components; stopping uses
            // the same order.
            _appController.BeginMonitoringRequested += (sender, arg) => Execute(() => { _protocolHelper.StartMonitoring(); _sdc.StartComponents(); });
            _appController.StopMonitoringRequested += (sender, arg) => Execute(() => { _protocolHelper.StopMonitoring(); _sdc.StopComponents(); });
            _appController.ChangeDeviceRequested += (sender, arg) => Execute(ChangeDevice);
            _appController.TestSelectionAndExecutionRequested += (sender, arg) => Execute(RunTests);
            _appController.ModBusNodesVisibilityChanged += (sender, nodes) => Execute(() => _sdc.SetGuiItemsStatus(ModbusUtilities.GetTreeNodeStatus(nodes)));
            // These three handlers are attached directly rather than through Execute: two of them
            // return a bool, and ChangeLanguage catches its own errors.
            _appController.ConfirmLanguageChangedRequested += ConfirmLanguageChange;
            _appController.LanguageChanged += ChangeLanguage;
            _appController.MainFormClosed += MainFormClosed;
        }

        #endregion

        #region Project

        /// <summary>
        /// The project document goes to the step panel and is validated.
        /// </summary>
        private void PushProject(SetProjectXmlAction action)
        {
            // Passes null as the manager id, whereas Sdc_ProjectModified passes the id of the
            // manager that made the change.
            _sdc.SetProjectXml(_projectFileManager.GetProjectXml(), null, action);
            Validate();
        }

        private void Sdc_ProjectModified(object sender, int managerId, XmlDocument projectXml)
        {
            // The edited document is stored and the project marked modified; the document is then
            // read back from the file manager and returned to the SDC with action None, and
            // revalidated.
            _projectFileManager.SetProjectXml(projectXml);
            _projectFileManager.SetModifiedProjectStatus();
            _sdc.SetProjectXml(_projectFileManager.GetProjectXml(), managerId, SetProjectXmlAction.None);
            Validate();
        }

        /// <summary>
        /// Runs the rules on the project; the components' own errors join the result.
        /// </summary>
        private void Validate()
        {
            // Without an SVM, only the SDC's custom errors make up the validity result, and they
            // are shown at once on the calling thread.
            if (_svm == null)
            {
                ProjectValidityGroup group = new ProjectValidityGroup();
                _sdc.GetCustomErrors().ForEach(group.SetProjectValidity);
                ShowValidity(group);
                return;
            }

            // Each custom error goes to the SVM before Validate; the result comes back through
            // ValidationPerformed and is handled by Svm_ValidationPerformed.
            _sdc.GetCustomErrors().ForEach(_svm.SetCustomErrors);
            _svm.Validate(_projectFileManager.GetProjectXml());
        }

        private void Svm_ValidationPerformed(ProjectValidityGroup prjValidity)
        {
            Form form = _guiMaster.MainForm;
            // BeginInvoke queues the display on the window's thread when the event comes from
            // another thread. Before the window handle exists, as during Init, ShowValidity runs
            // directly on the caller.
            if (form.IsHandleCreated && form.InvokeRequired)
                form.BeginInvoke(new Action<ProjectValidityGroup>(ShowValidity), prjValidity);
            else
                ShowValidity(prjValidity);
        }

        private void ShowValidity(ProjectValidityGroup prjValidity)
        {
            // The SDC, then the validity manager, then the window's validity flag are updated from
            // the same result.
            _sdc.ProjectValidated(prjValidity);
            _validityManager.ProjectValidated(prjValidity);
            _appController.SetProjectValidity(prjValidity.IsProjectValid());
        }

        /// <summary>
        /// Offers to save a modified project; false when the user cancels.
        /// </summary>
        private bool SaveIfModified()
        {
            // An unmodified project needs no prompt, so the caller goes on.
            if (!_projectFileManager.IsModified())
                return true;

            bool cancel, no;
            // Prompts first; the out value no is ignored, so answering No also lets the caller go
            // on. Only cancel returns false.
            _projectFileManager.Save(_guiMaster.MainForm, true, false, out cancel, out no);
            return !cancel;
        }

        private void NewProject()
        {
            if (!SaveIfModified())
                return;

            // A new project is the default one, opened in OnInit mode.
            OpenUnsavedProject(ProjectFileManager.OpenProjectModes.OnInit);
        }

        /// <summary>
        /// A project that has no file yet: the default one (OnInit) or the one just uploaded.
        /// </summary>
        private void OpenUnsavedProject(ProjectFileManager.OpenProjectModes mode)
        {
            string fileName;
            // The return value of Open is ignored here: the status and file name are reset and the
            // document is pushed in any case.
            _projectFileManager.Open(_guiMaster.MainForm, mode, out fileName);
            _projectFileManager.SetNotSavedProjectStatus();
            _projectFileManager.ResetFileName();
            PushProject(SetProjectXmlAction.First);
        }

        /// <summary>
        /// A project file the user chooses (OnOpen, OnOpenMatricialDigital).
        /// </summary>
        private void OpenProject(ProjectFileManager.OpenProjectModes mode)
        {
            if (!SaveIfModified())
                return;

            string fileName;
            // When Open returns false, the current project, file name and status stay as they
            // were.
            if (!_projectFileManager.Open(_guiMaster.MainForm, mode, out fileName))
                return;

            _projectFileManager.SetFileName(fileName);
            _projectFileManager.SetSavedProjectStatus();
            PushProject(SetProjectXmlAction.First);
        }

        /// <summary>
        /// Takes the project name and the gateway's address from an MHZ project; the MHZ file is
        /// kept with the project when it is saved.
        /// </summary>
        private void Import(string mhzFile)
        {
            // The factory returns null for a style with no manager, and the import then does
            // nothing.
            BabelFishManager manager = BabelFishManagerFactory.GetBabelFishManager(_projectFileManager.GetProjectXml(), AppAttributes.BabelFishManagerStyle);
            if (manager == null)
                return;

            try
            {
                manager.SetMhzFile(mhzFile);
                // If ManageDataImport throws, the project document, the temporary MHZ and the
                // SDC's address stay unchanged. The exception reaches Execute after the finally
                // block has run.
                manager.ManageDataImport();
                _projectFileManager.SetProjectXml(manager.GetProject());
                _projectFileManager.SetModifiedProjectStatus();
                // Overwrites the temporary MHZ left by any earlier import.
                File.Copy(mhzFile, GlobalProperties.GetTmpMHZFileName, true);
                // SysAddress61 is null when the MHZ has no gateway, and it is passed on as it is.
                _sdc.Set61KOSysAddress(manager.SysAddress61);
                PushProject(SetProjectXmlAction.None);
            }
            finally
            {
                // The manager is disposed whether the import succeeds or fails.
                manager.Dispose();
            }
        }

        private void SaveProject(bool isSaveAs)
        {
            bool cancel, no;
            // Called with false for the prompt flag, so the user is asked only for a file name
            // when one is needed.
            _projectFileManager.Save(_guiMaster.MainForm, false, isSaveAs, out cancel, out no);
        }

        private void MainFormClosed(object sender, bool doSave)
        {
            // The protocol session is released before saving. The save runs inside Execute, so a
            // failing save still lets the SDC be disposed and the settings file removed.
            _protocolHelper.Dispose();
            if (doSave)
                Execute(() => SaveProject(false));

            _sdc.Dispose();
            // Removes the settings file that InitAppAttributes wrote at start.
            GenericUtilities.RemoveAppAttributesFile();
        }

        #endregion

        #region Device

        private void Upload()
        {
            bool completed;
            _protocolHelper.UploadConfiguration(_guiMaster.MainForm, out completed);
            // Only a completed upload replaces the current project with the uploaded one.
            if (!completed)
                return;

            OpenUnsavedProject(ProjectFileManager.OpenProjectModes.OnUpload);
        }

        private void Download()
        {
            // With the localizer, the project's device language is put in AppAttributes first.
            // Cancelling the localizer aborts the whole download. Otherwise the chosen language is
            // written back, the project is marked modified and it is pushed again before the
            // download.
            if (AppAttributes.LocalizerPresent)
            {
                bool cancel;
                AppAttributes.DeviceLang = _projectFileManager.GetDeviceLanguage();
                LocalizerManager.GetInstance().LaunchLocalizer(out cancel, _guiMaster.MainForm);
                if (cancel)
                    return;
                _projectFileManager.SetDeviceLanguage();
                _projectFileManager.SetModifiedProjectStatus();
                PushProject(SetProjectXmlAction.None);
            }

            // the time zone the device is given is the project's
            AppAttributes.TimeZone = _projectFileManager.GetTimeZone();
            bool completed;
            // The completion flag is not used after the download.
            _protocolHelper.DownloadConfiguration(_projectFileManager.GetProjectXml(), _guiMaster.MainForm, out completed);
        }

        private void UpdateFirmware()
        {
            bool completed;
            _protocolHelper.UpdateFirmware(_guiMaster.MainForm, out completed);
        }

        private void DeviceInfo()
        {
            bool cancel;
            _protocolHelper.DeviceInfoRequest(_guiMaster.MainForm, out cancel);
        }

        #endregion

        #region Modbus

        /// <summary>
        /// Reads the device's parameters: the Modbus nodes the user may hide.
        /// </summary>
        private void InitDevice()
        {
            // The Modbus node list reaches the window only when the init operation returns true.
            if (_protocolHelper.RunInitOperation(_guiMaster.MainForm, false))
                _appController.SetModBusNodeList(GenericUtilities.GetModbusNodeList());
        }

        private void ChangeDevice()
        {
            // The components are stopped and the session closed before a new protocol instance is
            // created and the device is read again.
            _sdc.StopComponents();
            _protocolHelper.CloseSession();
            _protocolHelper.RecreateProtocolInstance();
            InitDevice();
        }

        /// <summary>
        /// The device's values reach the step panel on the window's thread.
        /// </summary>
        private void ProtocolHelper_ParametersUpdated(ParametersTree pars)
        {
            // The values are converted on the calling thread; only the SDC update is moved onto
            // the window's thread, as in Svm_ValidationPerformed.
            Hashtable values = ModbusUtilities.GetParameterValues(pars);
            Form form = _guiMaster.MainForm;
            if (form.IsHandleCreated && form.InvokeRequired)
                form.BeginInvoke(new Action(() => _sdc.UpdateValues(values)));
            else
                _sdc.UpdateValues(values);
        }

        private void PrintToFile()
        {
            string fileName = _protocolHelper.PrintToFile();
            // Message box titles use the friendly name with each underscore replaced by a space.
            MessageBox.Show(_guiMaster.MainForm, Localize.GetString("printToFile.done", fileName), AppAttributes.SoftwareFriendlyName.Replace('_', ' '),
                MessageBoxButtons.OK, MessageBoxIcon.Information);
        }

        private void RunTests()
        {
            CalraVia.Protocol.ProtocolManager.ProtocolManager protocolManager = _protocolHelper.GetProtocolManagerInstance();
            // The tests come from the same protocol manager instance that is passed to run them.
            _appController.SelectAndExecuteTests(protocolManager, protocolManager.GetTests());
        }

        #endregion

        #region Matricial

        /// <summary>
        /// The start menu of a MatricialDigital system: open its project (Yes) or upload it from
        /// the master entry point (No, as the Upload command does).
        /// </summary>
        private void InitialMenuMatricial()
        {
            DialogResult choice = MessageBox.Show(_guiMaster.MainForm, Localize.GetString("matricialMenu.text"), AppAttributes.SoftwareFriendlyName.Replace('_', ' '),
                MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question);
            // No starts an upload directly; Cancel, or closing the box, does nothing. This method
            // already runs inside Execute.
            if (choice == DialogResult.No)
            {
                Upload();
                return;
            }

            if (choice == DialogResult.Yes)
                OpenProject(ProjectFileManager.OpenProjectModes.OnOpenMatricialDigital);
        }

        #endregion

        #region Application

        private void ShowAppInfo()
        {
            MessageBox.Show(_guiMaster.MainForm,
                Localize.GetString("about.text", AppAttributes.GetApplicationVersionToStr(), AppAttributes.Brand) + Environment.NewLine + AppAttributes.Link,
                AppAttributes.SoftwareFriendlyName.Replace('_', ' '), MessageBoxButtons.OK, MessageBoxIcon.Information);
        }

        private void ActivateLogging(bool active)
        {
            // Only Modbus has protocol logging to switch.
            if (AppAttributes.Protocol == ManagedProtocolProvider.MODBUS)
                _protocolHelper.ActivateLogging(active);

            // Level 1 when logging is active, 0 otherwise. It is applied now and also written to
            // the ini file.
            int level = active ? 1 : 0;
            GenericUtilities.ActivateLogs(level);
            IniFileManager.SetLogLevel(level.ToString());
        }

        private bool ConfirmLanguageChange(string language)
        {
            // When no confirmation is required, the expression short-circuits and no box is shown.
            return !AppAttributes.ChangeLanguageRequireUserConfirmation
                || MessageBox.Show(_guiMaster.MainForm, Localize.GetString("confirmLanguageChange"), AppAttributes.SoftwareFriendlyName.Replace('_', ' '),
                    MessageBoxButtons.OKCancel, MessageBoxIcon.Question) == DialogResult.OK;
        }

        /// <summary>
        /// The director's texts and every module follow the new language.
        /// </summary>
        private bool ChangeLanguage(object sender, string languageCode)
        {
            try
            {
                // The global language changes first, then the file dialogs, the file name text and
                // each module. Validate runs afterwards so that its messages use the new language.
                AppAttributes.Language = languageCode;
                Localize.InitLanguage(languageCode);
                _projectFileManager.SetDialogTexts();
                _projectFileManager.ResetFileNameWithChecks();
                _sdc.ChangeLanguage(languageCode, Localize.ResManager);
                _validityManager.ChangeLanguage(languageCode, Localize.ResManager);
                if (_svm != null)
                    _svm.ChangeLanguage(languageCode, Localize.ResManager, _sdc.GetLeafDescriptionMapping());
                Validate();
                // The device is read again only when the configured action asks for it.
                if (AppAttributes.ChangeLanguageAction == OnChangeLanguageAction.ChangeDevice)
                    ChangeDevice();
                return true;
            }
            catch (Exception ex)
            {
                // Errors are reported with exit false and the handler returns false. Unlike
                // Execute, this path does not write to the log.
                ErrorCollected(this, ex, false);
                return false;
            }
        }

        #endregion

        #region Errors

        private void Execute(Action command)
        {
            try
            {
                command();
            }
            catch (Exception ex)
            {
                // The exception is logged with the Director tag, then reported without ending the
                // application.
                LogManager.LogException(ex, "[Director]");
                ErrorCollected(this, ex, false);
            }
        }

        private void ModuleErrorCollected(object sender, Exception exception)
        {
            // Module errors are forwarded as they are, with exit false and without logging here.
            ErrorCollected(sender, exception, false);
        }

        /// <summary>
        /// Shows the error; with exit, the application ends.
        /// </summary>
        internal static void ShowError(object sender, Exception exception, bool exit)
        {
            // The message box has no owner window. With exit, Application.Exit is called after the
            // user closes it.
            MessageBox.Show(exception.Message, AppAttributes.SoftwareFriendlyName.Replace('_', ' '), MessageBoxButtons.OK, MessageBoxIcon.Error);
            if (exit)
                Application.Exit();
        }

        #endregion
    }
}
