/*
 * Builds a static table that maps each FolderTypes value to a Folder holding a path and a
 * retention attribute. The table is filled lazily, under a lock, on the first GetFolder or
 * InitAppFolders call. Most paths sit under the common application data folder; the log and
 * sharedDoc folders sit under the user's Personal folder, each root combined with Brand and
 * SwFriendlyNameWithVersion, while the installation folder is the application base directory.
 * InitAppFolders empties Temporary folders and creates every folder not excluded, and
 * UninitAppFolders empties Temporary folders. Clear and copy failures surface as BTException
 * carrying an ErrorCodes value.
 */
using System;
using System.Collections.Generic;
using System.IO;
using CalraVia.Core.Exceptions;
using CalraVia.Core.Utils;

namespace CalraVia.GUIMasterCommon
{
    /// <summary>
    /// FolderManager handles temporary and permanent folders
    /// </summary>
    /// <exception cref="ApplicationException">
    /// Throws exception in case a folder could not be erased.
    /// </exception>
    public class AppFolderManager
    {
        /// <summary>
        /// Stays empty until Init runs; after that it holds the Personal-folder root that the log
        /// and sharedDoc paths are built from.
        /// </summary>
        public static string MyDocumentsFolder = String.Empty;
        /// <summary>
        /// Stays empty until Init runs; after that it holds the common-application-data root used
        /// by most folder paths.
        /// </summary>
        public static string AppDataFolder = String.Empty;
        /// <summary>
        /// Dictionary.Add throws on a duplicate key, so each FolderTypes value can be registered
        /// only once.
        /// </summary>
        private static readonly Dictionary<FolderTypes, Folder> _foldersDB = new Dictionary<FolderTypes, Folder>();
        private static string _swFriendlyNameWithVersion;
        private static string _brand;
        /// <summary>
        /// Set only after every entry is added, so a true value means the table is complete.
        /// </summary>
        private static bool _inited;
        private static readonly object _plock = new object();

        /// <summary>
        /// Init reads this once when it builds the paths, so a value set after the first lookup
        /// does not change any stored path.
        /// </summary>
        public static string SwFriendlyNameWithVersion
        {
            get { return _swFriendlyNameWithVersion; }
            set { _swFriendlyNameWithVersion = value; }
        }

        /// <summary>
        /// Like SwFriendlyNameWithVersion, this must be set before the first GetFolder or
        /// InitAppFolders call. Path.Combine throws ArgumentNullException on a null part, so
        /// leaving it unset makes Init fail.
        /// </summary>
        public static string Brand
        {
            get { return _brand; }
            set { _brand = value; }
        }

        /// <summary>
        /// Set static field in singlethread
        /// </summary>
        private static void Init()
        {
            // GetFolder and InitAppFolders test _inited without the lock, so the flag is tested
            // again inside it to keep two threads from both filling the table.
            lock (_plock)
            {
                if(_inited)
                    return;

                // For example, a Personal folder C:\Docs with Brand "B" and name "App 2" gives
                // C:\Docs\B\App 2.
                MyDocumentsFolder = Path.Combine(Path.Combine(Environment.GetFolderPath(System.Environment.SpecialFolder.Personal), AppFolderManager.Brand), AppFolderManager.SwFriendlyNameWithVersion);
                AppDataFolder = Path.Combine(Path.Combine(Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData), AppFolderManager.Brand), AppFolderManager.SwFriendlyNameWithVersion);
                
                // Temporary folders are emptied by both InitAppFolders and UninitAppFolders, while
                // Permanent folders are only created and never emptied by this class.
                Folder tempFolder = new Folder(FolderTypes.TemporaryFolder, Path.Combine(AppDataFolder, "tmp"), FolderAttributes.Temporary);
                _foldersDB.Add(tempFolder.FolderType, tempFolder);

                Folder spTempFolder = new Folder(FolderTypes.ServicePackFolder, Path.Combine(AppDataFolder, "sp_files"), FolderAttributes.Temporary);
                _foldersDB.Add(spTempFolder.FolderType, spTempFolder);

                Folder sysFolder = new Folder(FolderTypes.SystemFolder, Path.Combine(AppDataFolder, "system"), FolderAttributes.Temporary);
                _foldersDB.Add(sysFolder.FolderType, sysFolder);

                Folder exchangeFolder = new Folder(FolderTypes.ExchangeFolder, Path.Combine(AppDataFolder, "exchange"), FolderAttributes.Temporary);
                _foldersDB.Add(exchangeFolder.FolderType, exchangeFolder);

                // The log folder is rooted at MyDocumentsFolder rather than AppDataFolder, so logs
                // live in the user's documents.
                Folder logFolder = new Folder(FolderTypes.LogFolder, Path.Combine(MyDocumentsFolder, "log"), FolderAttributes.Permanent);
                _foldersDB.Add(logFolder.FolderType, logFolder);

                Folder settingsFolder = new Folder(FolderTypes.IniFolder, Path.Combine(AppDataFolder, "ini"), FolderAttributes.Permanent);
                _foldersDB.Add(settingsFolder.FolderType, settingsFolder);

                Folder cfgRestoreFolder = new Folder(FolderTypes.CfgRestore, Path.Combine(AppDataFolder, "cfgRestore"), FolderAttributes.Permanent);
                _foldersDB.Add(cfgRestoreFolder.FolderType, cfgRestoreFolder);

                Folder btGUIFolder = new Folder(FolderTypes.BTGUIFolder, Path.Combine(AppDataFolder, "BTGui"), FolderAttributes.Permanent);
                _foldersDB.Add(btGUIFolder.FolderType, btGUIFolder);

                Folder babelFishFolder = new Folder(FolderTypes.BabelFishFolder, Path.Combine(AppDataFolder, "babelFish"), FolderAttributes.Temporary);
                _foldersDB.Add(babelFishFolder.FolderType, babelFishFolder);

                Folder localizerFolder = new Folder(FolderTypes.Localizer, Path.Combine(AppDataFolder, "loc"), FolderAttributes.Temporary);
                _foldersDB.Add(localizerFolder.FolderType, localizerFolder);

                // Session is the only attribute here that neither InitAppFolders nor
                // UninitAppFolders empties; this class only creates the folder.
                Folder guiTemplateWorkingFolder = new Folder(FolderTypes.GuiTemplateWorkingFolder, Path.Combine(AppDataFolder, "guiTemplate"), FolderAttributes.Session);
                _foldersDB.Add(guiTemplateWorkingFolder.FolderType, guiTemplateWorkingFolder);

                Folder guiTemplateWorkingFolderLocalizer = new Folder(FolderTypes.GuiTemplateWorkingFolderLocalizer, Path.Combine(AppDataFolder, "guiTemplateLoc"), FolderAttributes.Temporary);
                _foldersDB.Add(guiTemplateWorkingFolderLocalizer.FolderType, guiTemplateWorkingFolderLocalizer);

                Folder skinContentFolder = new Folder(FolderTypes.SkinContentFolder, Path.Combine(AppDataFolder, "skincontent"), FolderAttributes.Permanent);
                _foldersDB.Add(skinContentFolder.FolderType, skinContentFolder);

                Folder skinsRepositoryFolder = new Folder(FolderTypes.SkinsRepository, Path.Combine(AppDataFolder, "skinrepo"), FolderAttributes.Permanent);
                _foldersDB.Add(skinsRepositoryFolder.FolderType, skinsRepositoryFolder);

                Folder extraTmpFolder = new Folder(FolderTypes.ExtraTmpFolder, Path.Combine(AppDataFolder, "extraTmp"), FolderAttributes.Temporary);
                _foldersDB.Add(extraTmpFolder.FolderType, extraTmpFolder);

                Folder protocolTmp = new Folder(FolderTypes.ProtocolTmp, Path.Combine(AppDataFolder, "protocolTmp"), FolderAttributes.Temporary);
                _foldersDB.Add(protocolTmp.FolderType, protocolTmp);

                Folder protocolTmpFrw = new Folder(FolderTypes.ProtocolTmpFrw, Path.Combine(AppDataFolder, "protocolTmpFrw"), FolderAttributes.Temporary);
                _foldersDB.Add(protocolTmpFrw.FolderType, protocolTmpFrw);

                Folder defaultProjectFolder = new Folder(FolderTypes.DefaultProjectFolder, Path.Combine(AppDataFolder, "defaultProject"), FolderAttributes.Permanent);
                _foldersDB.Add(defaultProjectFolder.FolderType, defaultProjectFolder);
                
                Folder lpzContent = new Folder(FolderTypes.LpzContent, Path.Combine(AppDataFolder, "lpzContent"), FolderAttributes.Temporary);
                _foldersDB.Add(lpzContent.FolderType, lpzContent);
                
                Folder babelFishFolderTmp = new Folder(FolderTypes.BabelFishFolderTmp, Path.Combine(AppDataFolder, "babelFishTmp"), FolderAttributes.Temporary);
                _foldersDB.Add(babelFishFolderTmp.FolderType, babelFishFolderTmp);

                Folder staticResources = new Folder(FolderTypes.StaticResources, Path.Combine(AppDataFolder, "staticRes"), FolderAttributes.Permanent);
                _foldersDB.Add(staticResources.FolderType, staticResources);

                Folder pluginsDataRepositoryFolder = new Folder(FolderTypes.PluginsDataRepository, Path.Combine(AppDataFolder, "pluginsData"), FolderAttributes.Permanent);
                _foldersDB.Add(pluginsDataRepositoryFolder.FolderType, pluginsDataRepositoryFolder);

                Folder projectTmpFolder = new Folder(FolderTypes.ProjectTmpFolder, Path.Combine(AppDataFolder, "prjTmp"), FolderAttributes.Temporary);
                _foldersDB.Add(projectTmpFolder.FolderType, projectTmpFolder);

                // the folder of the program itself
                Folder installationFolder = new Folder(FolderTypes.InstallationFolder, AppDomain.CurrentDomain.BaseDirectory, FolderAttributes.Permanent);
                // The base directory is not combined with Brand or the version name. Because it is
                // Permanent, InitAppFolders only calls CreateFolder on it and never clears it.
                _foldersDB.Add(installationFolder.FolderType, installationFolder);

                Folder exportFolder = new Folder(FolderTypes.ExportFolder, Path.Combine(AppDataFolder, "export"), FolderAttributes.Temporary);
                _foldersDB.Add(exportFolder.FolderType, exportFolder);

                Folder uploadFolder = new Folder(FolderTypes.UploadFolder, Path.Combine(AppDataFolder, "upload"), FolderAttributes.Temporary);
                _foldersDB.Add(uploadFolder.FolderType, uploadFolder);

                Folder extraTxFolder = new Folder(FolderTypes.ExtraTxFolder, Path.Combine(AppDataFolder, "extraTx"), FolderAttributes.Temporary);
                _foldersDB.Add(extraTxFolder.FolderType, extraTxFolder);

                Folder applicationDataEvs = new Folder(FolderTypes.ApplicationDataEvs, Path.Combine(AppDataFolder, "evs"), FolderAttributes.Permanent);
                _foldersDB.Add(applicationDataEvs.FolderType, applicationDataEvs);

                Folder commonDataEvs = new Folder(FolderTypes.CommonDataEvs, Path.Combine(AppDataFolder, "commonEvs"), FolderAttributes.Permanent);
                _foldersDB.Add(commonDataEvs.FolderType, commonDataEvs);

                Folder sharedDoc = new Folder(FolderTypes.SharedDoc, Path.Combine(MyDocumentsFolder, "sharedDoc"), FolderAttributes.Permanent);
                _foldersDB.Add(sharedDoc.FolderType, sharedDoc);

                // Set last, while still under the lock, so no caller sees a true flag before the
                // table is full.
                _inited = true;
            }
        }

        /// <summary>
        /// Resolves a folder path.
        /// </summary>
        /// <param name="folderType">Folder to be resolved</param>
        /// <returns>Full path of the folder</returns>
        public static string GetFolder(FolderTypes folderType)
        {
            if(!_inited)
                Init();

            // The indexer throws KeyNotFoundException for a type that Init did not register.
            return _foldersDB[folderType].Path;
        }

        /// <summary>
        /// Clears a folder and creates it.
        /// </summary>
        /// <param name="folder">Folder to be created</param>
        public static void CreateFolder(FolderTypes folder)
        {
            // Neither this nor the ClearFolder lookup calls Init, so the table must already be
            // filled by GetFolder or InitAppFolders; otherwise the lookup fails. If clearing
            // fails, a BTException is thrown and the folder is not created.
            ClearFolder(folder, BTUtil.DeleteOptions.All);

            BTUtil.CreateFolder(_foldersDB[folder].Path);
        }

        /// <summary>
        /// Erases a temporary folder. 
        /// </summary>
        /// <param name="folder">Folder to be erased</param>
        /// <exception cref="BTException">
        /// Throws exception in case a folder could not be erased.
        /// </exception>
        public static void ClearFolder(FolderTypes folder, BTUtil.DeleteOptions options)
        {
            try
            {
                // Any failure, including an unknown folder type, is caught by the handler below.
                BTUtil.ClearFolder(_foldersDB[folder].Path, options);
            }
            catch (Exception ex)
            {
                // The original exception is logged here because only an error code reaches the
                // caller.
                LogManager.LogException(ex, "[AppFolderManager][ClearFolder]");
                // The thrown BTException carries only the cantCancelTmpDir code and does not
                // attach the caught exception.
                throw new BTException((int)ErrorCodes.cantCancelTmpDir);
            }
        }

        /// <summary>
        /// Erases the content of a folder.
        /// </summary>
        public static void ClearFolder(FolderTypes folder)
        {
            // Same as the two-argument overload with DeleteOptions.All.
            ClearFolder(folder, BTUtil.DeleteOptions.All);
        }

        public static void InitAppFolders()
        {
            // A mask of 0 excludes nothing, so every registered folder is processed.
            InitAppFolders(0);
        }

        public static void InitAppFolders(int foldersToExclude)
        {
            if (!_inited)
                Init();

            foreach (Folder current in _foldersDB.Values)
            {
                // A folder is skipped only when every bit of its type value is set in the mask.
                // For example, with a type value of 4, a mask of 6 gives 6 & 4 = 4, so the folder
                // is skipped; a mask of 2 gives 0, so it is processed. A type value of 0 would
                // always be skipped.
                if((foldersToExclude & (int)current.FolderType) != (int)current.FolderType)
                {
                    // BTUtil is called directly here, so clear or create failures propagate as
                    // thrown rather than being logged and wrapped in BTException as ClearFolder
                    // does.
                    if(current.FolderAttribute == FolderAttributes.Temporary)
                        BTUtil.ClearFolder(current.Path, BTUtil.DeleteOptions.All);

                    BTUtil.CreateFolder(current.Path);
                }
            }
        }

        /// <summary>
        /// This does not call Init; before initialization the table is empty and the loop does
        /// nothing.
        /// </summary>
        public static void UninitAppFolders()
        {
            foreach (Folder current in _foldersDB.Values)
            {
                // Permanent and Session folders are left untouched.
                if (current.FolderAttribute == FolderAttributes.Temporary)
                    BTUtil.ClearFolder(current.Path, BTUtil.DeleteOptions.All);
            }
        }

        public static void CopyFolder(FolderTypes sourceFolder, FolderTypes destFolder)
        {
            try
            {
                // GetFolder initializes the table if needed, unlike ClearFolder and CreateFolder.
                BTUtil.CopyFolder(GetFolder(sourceFolder), GetFolder(destFolder));
            }
            catch (Exception)
            {
                // Unlike ClearFolder, the failure is not logged before being replaced with the
                // unableToCopyFolder code.
                throw new BTException((int)ErrorCodes.unableToCopyFolder);
            }         
        }
    }
}
