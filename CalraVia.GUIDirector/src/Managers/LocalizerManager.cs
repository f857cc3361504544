/*
 * Runs the external localization dialog as background work behind a modal progress form and
 * applies the user's choice. LaunchLocalizer starts LoadLocalizer through StartWaitFormWork, which
 * keeps the form in a static field; ManageLocalization uses that field to move onto the form's
 * thread before showing the launcher dialog. A selected language package sets the Unicode
 * expressions, language group and device language in AppAttributes. It also puts its extra files
 * into ExtraFilesManager's TX list, packing plain files into a new extra when there are none.
 * Cancel, a busy launcher or no package give CANCELED, and launcher errors become a BTException.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.IO;
using CalraVia.Core.Resources;
using CalraVia.Core.Utils;
using CalraVia.Core.FileManagement;
using CalraVia.GUIDirector.Localization;
using CalraVia.GUIDirector.Utilities;
using CalraVia.GUIMasterCommon;
using CalraVia.GUI.CommonComponents.Misc;
using BTLocalizerGUI.LocalizerWCF;
using CalraVia.Core.Exceptions;
using System.ComponentModel;

namespace CalraVia.GUIDirector.Managers
{
    class LocalizerManager
    {
        /// <summary>
        /// Matches ManageLocalization's signature so that method can be passed to Control.Invoke
        /// for the call back onto the progress form's thread.
        /// </summary>
        public delegate void SafeCallLocalizer(BackgroundWorker worker, DoWorkEventArgs e);

        private static readonly object _lockObj = new object();

        /// <summary>
        /// Created lazily under _lockObj by GetInstance.
        /// </summary>
        private static LocalizerManager _instance;

        /// <summary>
        /// Assigned again by both LoadLocalizer and ManageLocalization; the instance created in
        /// ManageLocalization is the one whose dialog is shown and whose results are read.
        /// </summary>
        calravia.common.BTLocalizer.LocalizationGUILauncher _launcher;

        /// <summary>
        /// Set by StartWaitFormWork and read by ManageLocalization to reach the form's thread; a
        /// later StartWaitFormWork call overwrites it.
        /// </summary>
        private static ProgressForm _progressForm;

        //***************************************************
        #region SINGLE INSTANCE

        public static LocalizerManager GetInstance()
        {
            lock (_lockObj)
            {
                // Creates the instance on the first call; the lock keeps two threads from each
                // creating one.
                return _instance ?? (_instance = new LocalizerManager());
            }
        }

        public static void ReleaseInstance()
        {
            // Clears the field without taking _lockObj; the next GetInstance then creates a new
            // instance.
            _instance = null;
        }

        #endregion

        /// <summary>
        /// Cancel is true when the background work sets its result to CANCELED or leaves none.
        /// </summary>
        internal void LaunchLocalizer(out Boolean Cancel, Form parent)
        {
            LogManager.Log("[LocalizerManager][LaunchLocalizer] Init");
            Cancel = false;
            // LoadLocalizer is an instance method, so the background work runs against this
            // LocalizerManager and its _launcher field.
            BackgroundOperationDelegate dlg = LoadLocalizer;
            LogManager.Log("[LocalizerManager][LaunchLocalizer] StartWaitForm method will be called.....");
            LogManager.Log(string.Format("[LocalizerManager][LaunchLocalizer] String : {0}", Localize.GetString("pleaseWait_Localizer")));
            MyOperationResult result =
                                StartWaitFormWork(
                                    dlg,
                                    Localize.GetString("pleaseWait_Localizer"),
                                    parent,
                                    null);
            LogManager.Log("[LocalizerManager][LaunchLocalizer] StartWaitForm executed correctly");
            if (result == null) { LogManager.Log("[LocalizerManager][LaunchLocalizer] The result is null"); Cancel = true; }
            else if (result.OperationResult == Result.CANCELED)
            {
                Cancel = true;
            }
            LogManager.Log("[LocalizerManager][LaunchLocalizer] End");
        }

        private static MyOperationResult StartWaitFormWork(BackgroundOperationDelegate dlg, string message, Form parent, params object[] args)
        {
            try
            {
                LogManager.Log("[LocalizerManager][StartWaitFormWork] Init");
                LogManager.Log("[LocalizerManager][StartWaitFormWork] Progress Form will be instanced...");
                
                // Assigned to the static field before the dialog opens, because the background
                // work looks up _progressForm to marshal its call.
                _progressForm = new ProgressForm(GenericUtilities.ThemeParser, dlg, parent, message, args);
                LogManager.Log("[LocalizerManager][StartWaitFormWork] Progress Form Instanced Correctly!");

                // ShowDialog blocks this thread until the form closes, so Result is read only
                // after that.
                _progressForm.ShowDialog(parent);
                LogManager.Log("[LocalizerManager][StartWaitFormWork] After ShowDialog");

                return _progressForm.Result;
            }
            catch (Exception)
            {
                throw;
            }
            finally
            {
                // A form shown modally is not disposed when it closes.
                if (_progressForm != null) { _progressForm.Dispose(); }
            }

        }

        /// <summary>
        /// Runs as the background operation: it reports 20% and hands off to ManageLocalization. It
        /// always returns true, and the real outcome travels in e.Result.
        /// </summary>
        private bool LoadLocalizer(Form parentForm, object[] args, BackgroundWorker worker, DoWorkEventArgs e)
        {
            LogManager.Log("[LocalizerManager][LoadLocalizer] Init");
            worker.ReportProgress(20);
            LogManager.Log("[LocalizerManager][LoadLocalizer] Instantiating LocalizationGUILauncher");
            _launcher = new calravia.common.BTLocalizer.LocalizationGUILauncher();
            LogManager.Log("[LocalizerManager][LoadLocalizer] LocalizationGUILauncher correctly instantiated");
            ManageLocalization(worker, e);
            return true;
        }

        /// <summary>
        /// Collapses range lists into single regular expressions. The package's own list becomes a
        /// one-element list, and so does each language's list with two or more entries. A language
        /// with ranges ["r1", "r2"] ends with one combined expression; one with a single range, or
        /// none, is left as it is.
        /// </summary>
        private void ConvertUnicodeRanges(LPZFile selectedLPZ)
        {
            // Built before the loop but assigned only at the end; the regexps collected later in
            // ManageLocalization read only the languages' lists, not this package-wide one.
            List<string> regularExpressions = new List<string> { BTUtil.ConvertToSingleRegExpr(selectedLPZ.UnicodeRangeList) };

            foreach (SupportedLanguage lang in selectedLPZ.SupportedLanguages)
            {
                if (lang.UnicodeRange != null && lang.UnicodeRange.Count > 1)
                {
                    lang.UnicodeRange = new List<string> { BTUtil.ConvertToSingleRegExpr(lang.UnicodeRange) };
                }
            }
            
            selectedLPZ.UnicodeRangeList = regularExpressions;
        }
 
        private void ManageLocalization(BackgroundWorker worker, DoWorkEventArgs e)
        {
            // When called from the background worker, the call is passed to the progress form's
            // thread and retried while the form has no handle yet; an error of the call itself, or
            // a form that is gone, ends the work with that error.
            if (_progressForm.InvokeRequired)
            {
                bool ok = false;
                while (!ok)
                {
                    try
                    {
                        SafeCallLocalizer dlg = new SafeCallLocalizer(ManageLocalization);
                        _progressForm.Invoke(dlg, new object[] { worker, e });
                        ok = true;
                    }
                    catch (Exception)
                    {
                        //Ok non lo beccava per un backgroundWorker non stoppato al 100% (era rimasto un po di forms attivaqui e là)
                        if (_progressForm.IsHandleCreated || _progressForm.IsDisposed) { throw; }
                        ok = false;
                    }
                }
            }
            else
            {
                
                LogManager.Log("[LocalizerManager][ManageLocalization] Inizio interazione con Localizer");

                // Set to OK first, so a run that passes every check below without setting CANCELED
                // reports success.
                e.Result = new MyOperationResult(Result.OK);

                worker.ReportProgress(30);

                //Recupero Dispositivi supportati (impostati in AppAttributes da una serie di file di configurazione)
                List<Device> deviceList = new List<Device>();
                // Each ';'-separated code becomes one Device, so "D1;D2" gives two devices, and an
                // empty segment, such as one from a trailing ';', gives a device with an empty
                // code.
                string[] devices = AppAttributes.DeviceID.Split(';');

                for (int i = 0; i < devices.Length; i++)
                {
                    Device dev = new Device();
                    dev.Code = devices[i];

                    deviceList.Add(dev);
                }

                worker.ReportProgress(50);

                _launcher = new calravia.common.BTLocalizer.LocalizationGUILauncher();

                string localizerTitle = Localize.GetString("app.LocalizerForm.title");
                string fileName = AppFolderManager.GetFolder(FolderTypes.APP_LOG_FOLDER);

                // The dialog is 50 wider than the standard size, the firmware version is padded to
                // two digits (7 becomes "07"), and the log folder is passed only when the log
                // level is above zero.
                _launcher.ShowDialog(GenericUtilities.ThemeParser, AppAttributes.Brand, localizerTitle, null, AppAttributes.DialogStandardSize.Width + 50, AppAttributes.DialogStandardSize.Height, deviceList,
                    string.Empty, AppAttributes.DeviceLang, AppAttributes.ManagedFirmwareVersion.ToString().PadLeft(2, '0'),
                    AppFolderManager.GetFolder(FolderTypes.APP_PORTALINTERFACE_FOLDER),
                    AppFolderManager.GetFolder(FolderTypes.APP_CONF_FILES_FOLDER),
                    AppAttributes.Language, LogManager.GetLogLevel() > 0 ? fileName : string.Empty);

                //Se l'utente ha cliccato su Cancel non faccio nulla
                if (_launcher.Cancel())
                {
                    // Cancel, busy and no-LPZ are checked in this order; each ends with CANCELED
                    // and leaves AppAttributes and the TX list unchanged.
                    LogManager.Log("[LocalizerManager][ManageLocalization] L'utente ha selezionato Cancel. L'extra di localizzazione non cambia");
                    
                    LogManager.Log("");
                    LogManager.Log("");
                    LogManager.Log("");
                    
                    
                    e.Result = new MyOperationResult(Result.CANCELED);

                    return;
                }

                if (_launcher.IsBusy())
                {
                    LogManager.Log("[LocalizerManager][ManageLocalization] Launcher.IsBusy");
                    
                    LogManager.Log("");
                    LogManager.Log("");
                    LogManager.Log("");

                    e.Result = new MyOperationResult(Result.CANCELED);

                    return;
                }


                //L'utente ha selezionato un lpz a sto giro
                if (!_launcher.HasBeenSelectedLPZ())
                {
                    LogManager.Log("[LocalizerManager][ManageLocalization] Nessun LPZ selezionato con BTLocalizer");
                    
                    LogManager.Log("");
                    LogManager.Log("");
                    LogManager.Log("");

                    e.Result = new MyOperationResult(Result.CANCELED);

                   
                    return;
                }

                LogManager.Log("[LocalizerManager][ManageLocalization] Un LPZ è stato selezionato tramite BTLocalizer");
                
                worker.ReportProgress(60);

                LPZFile selectedLPZ = _launcher.getSelectedLPZ();
                // Each launcher query is followed by CheckOperationResult, so a failure the
                // launcher reports stops the work before any AppAttributes value is changed.
                CheckOperationResult(_launcher);

                SupportedLanguage selectedLanguage = _launcher.getSelectedLanguage();
                CheckOperationResult(_launcher);

                _launcher.getDefaultLanguage(selectedLPZ);
                CheckOperationResult(_launcher);

                // Runs before the loop below, so the expressions collected there are the combined
                // ones rather than the raw ranges.
                ConvertUnicodeRanges(selectedLPZ);

                // Gathers every language's expressions into one list without duplicates, in order
                // of first appearance; two languages with the same combined range add it once.
                List<string> regexps = new List<string>();
                foreach (SupportedLanguage supLang in selectedLPZ.SupportedLanguages)
                {
                    // A language without a range list (left as it is above) adds none.
                    if (supLang.UnicodeRange == null) { continue; }
                    foreach (string expr in supLang.UnicodeRange)
                    {
                        if (!regexps.Contains(expr)) { regexps.Add(expr); }
                    }
                }
                AppAttributes.LocalizatorRegExps = regexps;

                // Set before the file loop because it names the extra that is built from plain
                // files below.
                AppAttributes.LanguageGroup = selectedLPZ.PackageName;
                AppAttributes.DeviceLang = selectedLanguage.Id;

                worker.ReportProgress(70);

                LogManager.Log("********************************************************************************");
                LogManager.Log("********************************************************************************");

                LogManager.Log("[LocalizerManager][ManageLocalization] Ciclo su tutti i files per il dispositivo");
                // Files flagged IsExtra go straight to the TX list, and the names of all other
                // files are gathered for packing into a new extra.
                bool hasExtraFile = false;
                    List<string> files = new List<string>();
                    
                    foreach (FileForDevice file in selectedLPZ.FilesForDevice)
                    {
                        LogManager.Log("[LocalizerManager][ManageLocalization] File {0}", file.Name);

                        BTFileInfo finfo = new BTFileInfo();
                        finfo.Folder = AppFolderManager.GetFolder(FolderTypes.APP_PORTALINTERFACE_FOLDER);
                        finfo.Name = file.Name;

                        if (finfo.IsExtra)
                        {
                            finfo.Pwd = AppAttributes.ExtraPwd;
                            finfo.CreateExtraXMLFileInfo(AppFolderManager.GetFolder(FolderTypes.APP_EXTRACT_FILES_FOLDER));
                            LogManager.Log("[LocalizerManager][ManageLocalization] Il file è un extra. Aggiorno la lista TX");
                            // UpdateTxList replaces an existing TX entry with the same Dir, so a
                            // new localization extra takes the place of the previous one for that
                            // folder.
                            ExtraFilesManager.UpdateTxList(finfo);
                            hasExtraFile = true;
                        }
                        else
                        {
                            files.Add(file.Name);
                            LogManager.Log("[LocalizerManager][ManageLocalization] Il file non è un extra");
                        }
                    }

                    // Plain files are packed only when the package has no extra file at all; if it
                    // has both kinds, the plain files stay out of the TX list.
                    if (!hasExtraFile && files.Count > 0)
                    {
                        string inputDir = AppFolderManager.GetFolder(FolderTypes.APP_PORTALINTERFACE_FOLDER);
                        string unzipDir = inputDir;
                        string topDir = inputDir;
                        foreach (string f in files)
                        {
                            string fullPath = Path.Combine(unzipDir, f);
                            // Each zip is unpacked into the folder it sits in and then deleted, so
                            // BuildExtraFile packs the unpacked content with its "*.*" pattern.
                            BTUtil.UnzipAll(fullPath, string.Empty, inputDir);
                            BTUtil.SafeDeleteFile(fullPath);
                        }

                        ExtraXmlInfo xmlNfo = new ExtraXmlInfo();
                        // Fixed header for the built extra: Dir "loc", Id "1" and version "1.0.0",
                        // named after the selected package.
                        xmlNfo.Dir = "loc";
                        xmlNfo.Id = "1";
                        xmlNfo.Name = AppAttributes.LanguageGroup;
                        xmlNfo.Ver = "1.0.0";
                        string pwd = AppAttributes.ExtraPwd;

                        string extraFilePath = ExtraFileManager.BuildExtraFile(unzipDir, topDir, pwd, xmlNfo, false, false, "*.*");
                        string outputFilePath = Path.Combine(AppFolderManager.GetFolder(FolderTypes.APP_PORTALDOWNLOADED_FOLDER), Path.GetFileName(extraFilePath));
                        // Any older file of the same name in the downloaded folder is removed
                        // first, since File.Move throws when the destination exists.
                        if (File.Exists(outputFilePath))
                        {
                            BTUtil.SafeDeleteFile(outputFilePath);
                        }
                        File.Move(extraFilePath, outputFilePath);

                        // The source folder is emptied once the built extra has been moved out of
                        // it.
                        BTUtil.ClearFolder(inputDir, BTUtil.DeleteOptions.ClearReadOnlyAttributes);

                        BTFileInfo finfo = new BTFileInfo(outputFilePath, pwd);
                        finfo.CreateExtraXMLFileInfo(AppFolderManager.GetFolder(FolderTypes.APP_EXTRACT_FILES_FOLDER));
                        // Merged through UpdateTxList, which replaces an entry with the same Dir
                        // instead of adding a second one.
                        ExtraFilesManager.UpdateTxList(finfo);

                    }
                    

                    LogManager.Log("********************************************************************************");
                    LogManager.Log("********************************************************************************");
                    LogManager.Log("");
                    LogManager.Log("");
                    LogManager.Log("");

                    LogManager.Log("********************************************************************************");
                    LogManager.Log("********************************************************************************");
                    LogManager.Log("[LocalizerManager][ManageLocalization] Lista TX dopo interazione con Localizer");

                    GenericUtilities.LogBTFileInfoList(ExtraFilesManager.GetTxFiles(), null);

                    LogManager.Log("********************************************************************************");
                    LogManager.Log("********************************************************************************");
                    LogManager.Log("");
                    LogManager.Log("");
                    LogManager.Log("");

                    // 100% is reported only on the path that reaches the end; the cancel paths
                    // return earlier without it.
                    worker.ReportProgress(100);
            }
        }

        /// <summary>
        /// Reads the launcher's result for its last call and returns it when successful; the
        /// callers here ignore the returned value and rely only on the exception.
        /// </summary>
        private static OperationResult CheckOperationResult(calravia.common.BTLocalizer.ILocalizationGUILauncher launcher)
        {
            OperationResult opResult = launcher.GetResult();
                
            if (!opResult.Success)
            {
                // The operation has failed because of an Exception into the Localizer
                throw new BTException(Localize.GetString("err.errorDuringLocalizerCommunication", opResult.Message, opResult.StackTrace));
            }
                
            return opResult;
        }
    }
}
