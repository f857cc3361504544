/*
 * Manages the single open project by unpacking password-protected project archives into working
 * folders, keeping the project XML in memory, and packing it back into an archive on save. Opening
 * unzips into Tmp, checks the creator name and version stored in the XML, moves the extracted
 * files into DesignerFiles without the project*.xml files, and keeps a copy of the document in
 * memory. Saving rebuilds Temporary from DesignerFiles, writes the in-memory XML there and zips
 * that folder to the chosen file. A flags value tracks saved, not-saved and modified state, and
 * each change to it or to the file name is announced through events.
 */
using System;
using System.IO;
using System.Windows.Forms;
using System.Xml;
using System.Text;

using CalraVia.Core.Utils;
using CalraVia.Core.Exceptions;

using CalraVia.GUIMasterCommon;
using CalraVia.GUIDirector.Localization;
using CalraVia.GUIDirector.Utilities;

namespace CalraVia.GUIDirector.Managers
{
    /// <summary>
    /// Obtained through GetInstance; most members read _projectXml, which stays null until an Open
    /// succeeds, so they need an opened project first.
    /// </summary>
    internal class ProjectFileManager
    {
        /// <summary>
        /// OnOpen and OnOpenMatricialDigital both show the open dialog; OnUpload and OnInit take
        /// the default project file name from the Temporary or Conf folder instead.
        /// </summary>
        public enum OpenProjectModes
        {
            OnOpen,
            OnOpenMatricialDigital,
            OnUpload,
            OnInit
        }
        /// <summary>
        /// Stored by TryOpen in _operation; TryOpen only unpacks and loads when the value is
        /// OpenProject.
        /// </summary>
        public enum Operations
        {
            Undefined,
            OpenProject,
            Upload
        }

        /// <summary>
        /// Returned by GetTimeZone when the project XML has no node at TimeZone_XPath.
        /// </summary>
        private const string Default_TimeZone = "001";

        #region Events
        internal event ProjectFileStatusChangedEventHandler ProjectFileStatusChanged;
        internal event ProjectFileNameChangedEventHandler ProjectFileNameChanged;
        /// <summary>
        /// Raised with null event args after the target file name is known and before anything is
        /// packed, so changes handlers make to the XML or designer files end up in the archive.
        /// </summary>
        internal event EventHandler ProjectSaving;
        #endregion

        readonly SaveFileDialog _saveFileDialog = new SaveFileDialog();
        readonly OpenFileDialog _openFileDialog = new OpenFileDialog();
        static readonly object _lockObj = new object();
        private static ProjectFileManager _instance;
        private Operations _operation = Operations.Undefined;
        /// <summary>
        /// Holds the document loaded by TryOpen until Open has finished its folder work and copies
        /// it into _projectXml.
        /// </summary>
        private XmlDocument _tmpDoc;
        private XmlDocument _projectXml;        
        /// <summary>
        /// Set once by the constructor from GetInstance arguments; the getters are private and
        /// serve the language, time zone and project name accessors.
        /// </summary>
        internal string DeviceLang_XPath { private get; set; }
        internal string TimeZone_XPath { private get; set; }
        internal string ProjectName_XPath { private get; set; }
        /// <summary>
        /// Bit flags: SetSaved and SetNotSaved replace every bit, while the Modified setters only
        /// toggle their own bit.
        /// </summary>
        private ProjectStatus _projectStatus;
        private string _fileName;

        private ProjectFileManager(string deviceLangXPath, string timeZoneXPath, string projectNameXPath)
        {
            try
            {
                LogManager.Log("[ProjectFileManager][ProjectFileManager] Inizio");
                DeviceLang_XPath = deviceLangXPath;
                TimeZone_XPath = timeZoneXPath;
                ProjectName_XPath = projectNameXPath;

                // Called before opening anything, so the dialogs already carry localized titles
                // and filters when Open shows them.
                SetDialogTexts();

                _saveFileDialog.InitialDirectory = _openFileDialog.InitialDirectory = AppFolderManager.MyDocumentsFolder;

                // In matricial digital mode nothing is opened here, so _projectXml stays null
                // until a later Open call.
                if (!AppAttributes.MatricialDigitalMode)
                {
                    string fileName;
                    // With a null parent no cursor is touched; OnInit loads the default project
                    // from the Conf folder, and the returned file name is not needed.
                    Open(null, OpenProjectModes.OnInit, out fileName);
                    // The freshly loaded default project counts as not saved, so the first Save
                    // asks for a file name.
                    SetNotSavedProjectStatus();
                }
            }
            catch (Exception ex)
            {
                // A BTException passes through with its own message; any other failure is replaced
                // by a generic localized error and the original exception is dropped.
                if (ex is BTException)
                    throw ex;

                throw new BTException(Localize.GetString("err.UnableInitProjectFileManager"));
            }
        }

        internal void SetDialogTexts()
        {
            // Any exception here is swallowed, so the dialogs keep whatever titles and filters
            // they had before.
            try
            {
                _saveFileDialog.Title = Localize.GetString("savePrj");
                _openFileDialog.Title = Localize.GetString("openPrj");
                // With a project extension of "*.prj" this gives "Project File *.prj|*.prj", which
                // is used when the localized lookup returns a value beginning with NOSTRING.
                string filter = string.Format("Project File {0}|{0}", AppAttributes.ProjectFileExtension);
                string localized = Localize.GetString("projectFileFilter", AppAttributes.ProjectFileExtension);
                if (!localized.StartsWith("NOSTRING"))
                    filter = localized;
                _saveFileDialog.Filter = _openFileDialog.Filter = filter;
            }
            catch (Exception)
            {
            }
        }

        internal static ProjectFileManager GetInstance(string deviceLangXPath, string timeZoneXPath, string projectNameXPath)
        {
            LogManager.Log("[ProjectFileManager][GetInstance] Init");

            // Lazy creation under the lock; the XPath arguments only matter on the call that
            // creates the instance, and later calls return the existing one unchanged.
            lock (_lockObj) return _instance ?? (_instance = new ProjectFileManager(deviceLangXPath, timeZoneXPath, projectNameXPath));
        }

        /// <summary>
        /// After this the next GetInstance builds a new manager, which runs the constructor's
        /// initial open again.
        /// </summary>
        internal static void ReleaseInstance()
        {
            _instance = null;
        }

        #region Project status & name info
        internal void ResetFileNameWithChecks()
        {
            // Only a project still flagged NotSaved gets its name reset to the placeholder.
            if ((_projectStatus & ProjectStatus.NotSaved) == ProjectStatus.NotSaved)
                ResetFileName();
        }

        internal void SetFileName(string fileName)
        {
            _fileName = fileName;

            if (ProjectFileNameChanged != null)
                ProjectFileNameChanged(_fileName);
        }

        internal void ResetFileName()
        {
            // Sets the name to the localized not-saved placeholder instead of a real path.
            _fileName = Localize.GetString("prjNotSaved");

            if (ProjectFileNameChanged != null)
                ProjectFileNameChanged(_fileName);
        }

        internal void SetNotSavedProjectStatus()
        {
            // Plain assignment clears Saved and Modified along with everything else.
            _projectStatus = ProjectStatus.NotSaved;

            if (ProjectFileStatusChanged != null)
                ProjectFileStatusChanged(_projectStatus);
        }

        internal void SetSavedProjectStatus()
        {
            // Plain assignment also clears Modified, so a save leaves the project unmodified.
            _projectStatus = ProjectStatus.Saved;

            if (ProjectFileStatusChanged != null)
                ProjectFileStatusChanged(_projectStatus);
        }

        internal void SetModifiedProjectStatus()
        {
            _projectStatus |= ProjectStatus.Modified;

            if (ProjectFileStatusChanged != null)
                ProjectFileStatusChanged(_projectStatus);
        }

        internal void ResetModifiedProjectStatus()
        {
            _projectStatus &= ~ProjectStatus.Modified;

            if (ProjectFileStatusChanged != null)
                ProjectFileStatusChanged(_projectStatus);
        }

        internal bool IsModified()
        {
            return (_projectStatus & ProjectStatus.Modified) == ProjectStatus.Modified;
        }

        internal bool IsSaved()
        {
            return (_projectStatus & ProjectStatus.Saved) == ProjectStatus.Saved;
        }
        #endregion

        /// <summary>
        /// Reports the user's choice through the two outs: Cancel in either dialog sets
        /// dialogResponseIsCancel, No in the confirmation sets dialogResponseIsNo, and both stay
        /// false when the project was written.
        /// </summary>
        internal void Save(Control sender, bool isConfirmAsked, bool isSaveAs, out bool dialogResponseIsCancel, out bool dialogResponseIsNo)
        {
            dialogResponseIsCancel = false;
            dialogResponseIsNo = false;

            // A saved project reuses its path; otherwise the project name from the XML, or its
            // fallback, becomes the suggested file name.
            string fileName = IsSaved() ? _fileName : GetProjectName();

            if (isConfirmAsked)
            {
                string message = IsSaved() ? string.Format("\"{0}\"", Path.GetFileName(_fileName)) : GetProjectName();

                DialogResult res = MessageBox.Show(Localize.GetString("confirmMessage", message), AppAttributes.SoftwareFriendlyName.Replace('_', ' '), MessageBoxButtons.YesNoCancel, MessageBoxIcon.Exclamation);
                // Yes has no case and falls through to the saving steps.
                switch (res)
                {
                    case DialogResult.Cancel:
                        dialogResponseIsCancel = true;
                        return;

                    case DialogResult.No:
                        dialogResponseIsNo = true;
                        return;
                }
            }

            try
            {
                sender.Cursor = Cursors.WaitCursor;

                // The save dialog appears for a project that was never saved or when Save As is
                // requested; a saved project is written straight back to _fileName.
                if (!IsSaved() || isSaveAs)
                {
                    _saveFileDialog.FileName = fileName;
                    _saveFileDialog.InitialDirectory = AppFolderManager.MyDocumentsFolder;
                    DialogResult res = _saveFileDialog.ShowDialog();
                    switch (res)
                    {
                        case DialogResult.OK:
                            fileName = _saveFileDialog.FileName;
                            break;

                        case DialogResult.Cancel:
                            dialogResponseIsCancel = true;
                            return;
                    }
                }

                if (ProjectSaving != null)
                    ProjectSaving(this, null);

                // Temporary is emptied first so the archive holds only files copied in this call.
                AppFolderManager.ClearFolder(FolderTypes.Temporary);
                // When the temporary MHZ file exists, the old MHZ file is deleted, the temporary
                // one is copied over it, and then the Mhz folder is cleared, in that order.
                if (File.Exists(GlobalProperties.GetTmpMHZFileName))
                {
                    BTUtil.SafeDeleteFile(GlobalProperties.GetMHZFileName);
                    File.Copy(GlobalProperties.GetTmpMHZFileName, GlobalProperties.GetMHZFileName);
                    AppFolderManager.ClearFolder(FolderTypes.Mhz);
                }

                BTUtil.copyDirectory(AppFolderManager.GetFolder(FolderTypes.DesignerFiles), AppFolderManager.GetFolder(FolderTypes.Temporary));

                // The creator name and version are stamped into the XML here and read back by
                // CheckProjectCompatibility when the project is opened.
                if (_projectXml.SelectSingleNode(AppAttributes.CreatorSwNamePath) != null)
                    _projectXml.SelectSingleNode(AppAttributes.CreatorSwNamePath).InnerText = AppAttributes.SoftwareFriendlyName;

                if (_projectXml.SelectSingleNode(AppAttributes.CreatorSwVerSwPath) != null)
                    _projectXml.SelectSingleNode(AppAttributes.CreatorSwVerSwPath).InnerText = AppAttributes.GetApplicationVersionToStr();

                _projectXml.Save(Path.Combine(AppFolderManager.GetFolder(FolderTypes.Temporary), GUIDirectorConstants.PROJECTXML));

                // Any zip failure is replaced by a localized save error.
                try
                {
                    BTUtil.Zip(fileName, AppAttributes.ProjectPassword, AppFolderManager.GetFolder(FolderTypes.Temporary), "*.*");
                }
                catch
                {
                    throw new BTException(Localize.GetString("err.unableToSaveProject"));
                }

                AppFolderManager.ClearFolder(FolderTypes.Temporary);

                // Reached only when packing succeeded; an exception leaves the previous file name
                // and status in place.
                SetFileName(fileName);
                SetSavedProjectStatus();
            }
            finally
            {
                // Runs on every exit path, including the Cancel return from the save dialog.
                sender.Cursor = Cursors.Default;
            }
        }

        internal bool Open(Control parent, out string fileName)
        {
            return Open(parent, OpenProjectModes.OnOpen, out fileName);
        }

        /// <summary>
        /// Returns false only when the open dialog is cancelled; every failure surfaces as a
        /// BTException. The file name and saved status are not changed here, so callers update
        /// them.
        /// </summary>
        internal bool Open(Control parent, OpenProjectModes openPrjMode, out string fileName)
        {

            if (GlobalProperties.GetDebugMode())
                MessageBox.Show("[ProjectFileManager][Open] start");

            fileName = null;

            switch (openPrjMode)
            {
                case OpenProjectModes.OnOpen:
                case OpenProjectModes.OnOpenMatricialDigital:
                    DialogResult res = _openFileDialog.ShowDialog();
                    switch (res)
                    {
                        case DialogResult.OK:
                            fileName = _openFileDialog.FileName;
                            break;

                        case DialogResult.Cancel:
                            return false;
                    }
                    break;

                // The archive is expected to already be in Temporary, which is cleared later in
                // this method after extraction.
                case OpenProjectModes.OnUpload:
                    fileName = Path.Combine(AppFolderManager.GetFolder(FolderTypes.Temporary), AppAttributes.DefaultProjectFileName);
                    break;

                case OpenProjectModes.OnInit:
                    fileName = Path.Combine(AppFolderManager.GetFolder(FolderTypes.Conf), AppAttributes.DefaultProjectFileName);
                    break;
            }

            if (GlobalProperties.GetDebugMode())
                MessageBox.Show("[ProjectFileManager][Open] open 1");

            if (parent != null)
            {
                if (GlobalProperties.GetDebugMode())
                    MessageBox.Show("[ProjectFileManager][Open] open 2.1");

                parent.Refresh();

                parent.Cursor = Cursors.WaitCursor;
            }

            try
            {
                if (GlobalProperties.GetDebugMode())
                    MessageBox.Show("[ProjectFileManager][Open] open 2.2");

                // Tmp is emptied so the extraction does not mix with leftovers from an earlier
                // open.
                AppFolderManager.ClearFolder(FolderTypes.Tmp);

                if (GlobalProperties.GetDebugMode())
                    MessageBox.Show("[ProjectFileManager][Open] open 2.3");

                try
                {
                    TryOpen(Operations.OpenProject, fileName);
                }
                catch (Exception ex)
                {
                    // BTExceptions from TryOpen, such as compatibility errors, keep their message;
                    // any other failure is reported as a corrupted project.
                    if (ex is BTException)
                        throw;

                    throw new BTException(Localize.GetString("err.projectCorrupted"));
                }

                // DesignerFiles is replaced wholesale by the extracted files.
                AppFolderManager.ClearFolder(FolderTypes.DesignerFiles);
                AppFolderManager.CopyFolder(FolderTypes.Tmp, FolderTypes.DesignerFiles);

                // The project XML files are removed from DesignerFiles because the in-memory copy
                // is the one that Save writes back into the archive.
                String[] files = Directory.GetFiles(AppFolderManager.GetFolder(FolderTypes.DesignerFiles), "project*.xml");

                foreach (String file in files)
                {
                    BTUtil.SafeDeleteFile(file);
                }

                AppFolderManager.ClearFolder(FolderTypes.Mhz);
                AppFolderManager.ClearFolder(FolderTypes.Export);
                AppFolderManager.ClearFolder(FolderTypes.Upload);
                AppFolderManager.ClearFolder(FolderTypes.Temporary);
                AppFolderManager.ClearFolder(FolderTypes.Tmp);

                // _projectXml is replaced only after all folder steps succeed, so an earlier
                // failure keeps the previous document, although DesignerFiles may already have
                // changed.
                SetProjectXml(_tmpDoc);

                return true;
            }
            catch (Exception ex)
            {
                if (ex is BTException)
                    throw;

                throw new BTException(Localize.GetString("err.unableToOpenProject"));
            }
            finally
            {
                if (parent != null)
                    parent.Cursor = Cursors.Default;
            }
        }

        /// <summary>
        /// Records the operation and, for OpenProject only, extracts the archive into Tmp and loads
        /// and checks its project XML into _tmpDoc.
        /// </summary>
        private void TryOpen(Operations operation, string fileName)
        {
            if (GlobalProperties.GetDebugMode())
                MessageBox.Show("[ProjectFileManager][TryOpen]");

            _operation = operation;

            if (_operation == Operations.OpenProject)
            {
                try
                {
                    BTUtil.UnzipAll(fileName, AppAttributes.ProjectPassword, AppFolderManager.GetFolder(FolderTypes.Tmp));

                    _tmpDoc = new XmlDocument();
                    // With no resolver, the loader does not fetch external resources such as DTDs
                    // referenced by the file.
                    _tmpDoc.XmlResolver = null;
                    _tmpDoc.Load(Path.Combine(AppFolderManager.GetFolder(FolderTypes.Tmp), GUIDirectorConstants.PROJECTXML));

                    CheckProjectCompatibility(_tmpDoc);
                }
                catch (BTException ex)
                {
                    LogManager.LogException(ex, "[ProjectFileManager][TryOpen]");
                    throw ex;
                }
                catch (Exception ex)
                {
                    LogManager.LogException(ex, "[ProjectFileManager][TryOpen]");
                    // The message carries the exception text and stack trace beneath the localized
                    // heading.
                    string message = string.Format("{0}\n\n{1}\n{2}", Localize.GetString("err.UnableLoadConfXml"), ex.Message, ex.StackTrace);
                    throw new BTException(message);
                }
            }
        }

        /// <summary>
        /// Each check is skipped when its node is missing, so a project without creator information
        /// always passes.
        /// </summary>
        private void CheckProjectCompatibility(XmlDocument xDoc)
        {
            //check if project has been created by the actual software
            if (xDoc.SelectSingleNode(AppAttributes.CreatorSwNamePath) != null)
            {
                string creatorSwName = xDoc.SelectSingleNode(AppAttributes.CreatorSwNamePath).InnerText;
                if (!creatorSwName.Equals(AppAttributes.SoftwareFriendlyName))
                {
                    throw new BTException(string.Format(Localize.GetString("err.UnableLoadConfXml.projectCreatedByAnotherSw"), AppAttributes.SoftwareFriendlyName));
                }
            }

            //check if project has been created by a newer version of the actual software
            if (xDoc.SelectSingleNode(AppAttributes.CreatorSwVerSwPath) != null)
            {
                string creatorSwVersion = xDoc.SelectSingleNode(AppAttributes.CreatorSwVerSwPath).InnerText;
                // Versions are compared only at MAJOR precision.
                VersionsHelper.CheckResult checkResult = VersionsHelper.CompareVersions(creatorSwVersion, AppAttributes.GetApplicationVersionToStr(), VersionsHelper.PrecisionRequired.MAJOR);
                if (checkResult == VersionsHelper.CheckResult.IS_MINOR)
                {
                    throw new BTException(string.Format(Localize.GetString("err.UnableLoadConfXml.projectCreatedByNewerSw"), AppAttributes.SoftwareFriendlyName));
                }
            }
        }

        /// <summary>
        /// Stages DesignerFiles and a conf XML in Temporary and zips them with the project password
        /// to confZipFileName; it returns true on success and otherwise throws.
        /// </summary>
        internal bool CreateConfZip(string confZipFileName)
        {
            try
            {
                AppFolderManager.ClearFolder(FolderTypes.Temporary);
                BTUtil.copyDirectory(AppFolderManager.GetFolder(FolderTypes.DesignerFiles), AppFolderManager.GetFolder(FolderTypes.Temporary));
                XmlDocument confXml = ConvertProjectXmlToConfXml(_projectXml);
                confXml.Save(Path.Combine(AppFolderManager.GetFolder(FolderTypes.Temporary), GUIDirectorConstants.CONFXML));

                try
                {
                    BTUtil.Zip(confZipFileName, AppAttributes.ProjectPassword, AppFolderManager.GetFolder(FolderTypes.Temporary), "*.*");
                }
                catch
                {
                    throw new BTException(Localize.GetString("err.unableToSaveProject"));
                }

                return true;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        private XmlDocument ConvertProjectXmlToConfXml(XmlDocument projectXml)
        {
            XmlDocument confXml = new XmlDocument();
            confXml.XmlResolver = null;

            confXml.Load(Path.Combine(AppFolderManager.GetFolder(FolderTypes.Tmp), GUIDirectorConstants.CONFXML));

            return confXml;
        }

        /// <summary>
        /// Returns null when the project XML has no node at DeviceLang_XPath.
        /// </summary>
        internal string GetDeviceLanguage()
        {
            XmlNode tmp = _projectXml.SelectSingleNode(DeviceLang_XPath);
            if (tmp == null)
                return null;
            else
                return tmp.InnerText;
        }

        internal void SetDeviceLanguage()
        {
            // Writes AppAttributes.DeviceLang only into an existing node; a missing node is never
            // created.
            if (_projectXml.SelectSingleNode(DeviceLang_XPath) != null)
                _projectXml.SelectSingleNode(DeviceLang_XPath).InnerText = AppAttributes.DeviceLang;
        }

        internal string GetProjectName()
        {
            // Falls back to SoftwareFriendlyName, then to an empty string, when the XML has no
            // project name node.
            if (_projectXml.SelectSingleNode(ProjectName_XPath) != null)
                return _projectXml.SelectSingleNode(ProjectName_XPath).InnerText;
            else if (!String.IsNullOrEmpty(AppAttributes.SoftwareFriendlyName))
                return AppAttributes.SoftwareFriendlyName;
            else
                return string.Empty;
        }

        internal string GetTimeZone()
        {
            if (_projectXml.SelectSingleNode(TimeZone_XPath) != null)
                return _projectXml.SelectSingleNode(TimeZone_XPath).InnerText;
            return Default_TimeZone;
        }

        internal void SetTimeZone()
        {
            // Writes AppAttributes.TimeZone only into an existing node; a missing node is left
            // missing.
            if (_projectXml.SelectSingleNode(TimeZone_XPath) != null)
                _projectXml.SelectSingleNode(TimeZone_XPath).InnerText = AppAttributes.TimeZone;
        }

        /// <summary>
        /// Returns the live document, so edits made by callers change what the next Save writes.
        /// </summary>
        internal XmlDocument GetProjectXml()
        {
            return _projectXml;
        }

        /// <summary>
        /// Makes an independent copy by reparsing the source's serialized XML, so later changes to
        /// source do not reach _projectXml; source must be non-null.
        /// </summary>
        internal void SetProjectXml(XmlDocument source)
        {
            _projectXml = new XmlDocument();
            _projectXml.XmlResolver = null;
            _projectXml.LoadXml(source.InnerXml);
        }
    }
}
