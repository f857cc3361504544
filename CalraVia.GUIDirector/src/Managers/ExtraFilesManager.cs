/*
 * Keeps three static lists of BTFileInfo entries for the whole process: extra files to receive
 * (RX), extra files to send on (TX) and files to pack into the restore file. Init fills them with
 * clones of the device's lists. The Set, Reset and AddConfZipToTxList methods instead swap in a
 * different list object, so a list taken earlier from a getter may no longer be the live one.
 * UpdateRxList and UpdateTxList merge one entry in, keyed by the CONFZIP type or by the extra's
 * Dir. ManageConfZip, and ManageExtra for Dir "4", unpack a file into the shared extract folder
 * and empty it again when done.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.IO;
using System.Xml;
using CalraVia.Core.FileManagement;
using CalraVia.GUIMasterCommon;
using CalraVia.GUIDirector.Utilities;
using CalraVia.Core.Utils;
using CalraVia.Core.Exceptions;
using CalraVia.Converters.XmlToXml;

namespace CalraVia.GUIDirector.Managers
{
    class ExtraFilesManager
    {
        /// <summary>
        /// Static, so one RX list is shared by every caller in the process; Init refills this same
        /// object, while SetRxFiles and ResetRxFileList replace it with another.
        /// </summary>
        private static List<BTFileInfo> _fileListRx = new List<BTFileInfo>();

        /// <summary>
        /// Shared TX list; Init refills this object, while SetTxFiles, ResetTxFileList and
        /// AddConfZipToTxList point the field at a different list.
        /// </summary>
        private static List<BTFileInfo> _fileListTx = new List<BTFileInfo>();

        /// <summary>
        /// Only Init fills this list, and GetCfgRestoreFiles hands out the object itself.
        /// </summary>
        private static List<BTFileInfo> _cfgRestoreFiles = new List<BTFileInfo>();


        /// <summary>
        /// Inizializza le liste dei files extra (richiamato dal dispositivo)
        /// </summary>
        internal static void Init(List<BTFileInfo> fileListTx, List<BTFileInfo> fileListRx, List<BTFileInfo> cfgRestoreFiles)
        {            
            LogManager.Log("[ExtraFilesManager][Init]******* Settate le liste TX e RX");

            // Clearing keeps the existing list objects, so a list a caller handed earlier to
            // SetRxFiles or SetTxFiles, and still held here, is emptied as well.
            _fileListTx.Clear();
            _fileListRx.Clear();
            _cfgRestoreFiles.Clear();

                        
            // Each list stores what Clone() returns for every entry rather than the caller's
            // instances or the caller's list.
            foreach (BTFileInfo info in fileListTx)
            {
                _fileListTx.Add(info.Clone());
            }

            foreach (BTFileInfo info in fileListRx)
            {
                _fileListRx.Add(info.Clone());
            }

            foreach (BTFileInfo info in cfgRestoreFiles)
            {
                _cfgRestoreFiles.Add(info.Clone());
            }

            
            

            GenericUtilities.LogBTFileInfoList(_fileListTx, "FILE LIST TX");
            GenericUtilities.LogBTFileInfoList(_fileListRx, "FILE LIST RX");
            GenericUtilities.LogBTFileInfoList(_cfgRestoreFiles, "CFGRESTORE FILES");


            LogManager.Log("");
            LogManager.Log("");
            LogManager.Log("");
        }

        /// <summary>
        /// Replaces the list with a new empty one instead of clearing it, so a list returned
        /// earlier by GetRxFiles keeps its entries.
        /// </summary>
        internal static void ResetRxFileList()
        {
            _fileListRx = new List<BTFileInfo>();
        }

        internal static void ResetTxFileList()
        {
            _fileListTx = new List<BTFileInfo>();
        }

        /// <summary>
        /// Ritorna la lista dei files extra da ricevere
        /// </summary>
        internal static List<BTFileInfo> GetRxFiles()
        {
            // Returns the live list, not a copy, so adding or removing entries through it changes
            // the manager's state.
            return _fileListRx;
        }

        /// <summary>
        /// Ritorna la lista dei files extra da fare transitare
        /// </summary>
        internal static List<BTFileInfo> GetTxFiles()
        {
            return _fileListTx;
        }

        /// <summary>
        /// Ritorna la lista dei files da impacchettare nel file di restore di I liv
        /// </summary>
        internal static List<BTFileInfo> GetCfgRestoreFiles()
        {
            return _cfgRestoreFiles;
        }

        /// <summary>
        /// Setta la lista dei files extra in ricezione
        /// </summary>
        internal static void SetRxFiles(List<BTFileInfo> rxFiles)
        {
            LogManager.Log("[ExtraFilesManager][SetRxFiles] Inizio");
            GenericUtilities.LogBTFileInfoList(rxFiles, "File LIst RX");
            // Stores the caller's list itself, so later changes the caller makes to rxFiles show
            // up here, and a later Init clears the caller's list too.
            _fileListRx = rxFiles;

            LogManager.Log("");
            LogManager.Log("");
            LogManager.Log("");
        }

        /// <summary>
        /// Setta la lista dei files extra da trasmettere
        /// </summary>
        internal static void SetTxFiles(List<BTFileInfo> txFiles)
        {
            LogManager.Log("[ExtraFilesManager][SetRxFiles] Inizio");
            GenericUtilities.LogBTFileInfoList(txFiles, "File LIst TX");
            // Like SetRxFiles, keeps the caller's list object, so later changes to txFiles by the
            // caller appear in the TX list.
            _fileListTx = txFiles;

            LogManager.Log("");
            LogManager.Log("");
            LogManager.Log("");
        }

        /// <summary>
        /// Sostituisce/aggiunge il file info alla lista RX
        /// </summary>
        internal static void UpdateRxList(BTFileInfo finfo)
        {
            LogManager.Log("[ExtraFilesManager][UpdateRxList]");
            GenericUtilities.LogBTFileInfo(finfo, "File da aggiornare");

            UpdateList(_fileListRx, finfo);

            GenericUtilities.LogBTFileInfoList(_fileListRx, "Lista Rx Aggiornata");


            LogManager.Log("");
            LogManager.Log("");
            LogManager.Log("");

        }

        /// <summary>
        /// Sostituisce/aggiunge il file info alla lista TX
        /// </summary>
        internal static void UpdateTxList(BTFileInfo finfo)
        {
            LogManager.Log("[ExtraFilesManager][UpdateTxList]");
            GenericUtilities.LogBTFileInfo(finfo, "File da aggiornare");

            UpdateList(_fileListTx, finfo);

            GenericUtilities.LogBTFileInfoList(_fileListTx, "Lista Tx Aggiornata");

            LogManager.Log("");
            LogManager.Log("");
            LogManager.Log("");

        }


        /// <summary>
        /// Merges one entry into the list. A CONFZIP replaces whichever entry is already a CONFZIP.
        /// Any other type replaces the first entry whose ExtraXmlInfo.Dir is the same string. With
        /// no match the entry is appended. For example, adding Dir "2" to a list holding Dirs "2"
        /// and "4" overwrites index 0 and the count stays at two. A null finfo leaves the list
        /// unchanged.
        /// </summary>
        private static void UpdateList(List<BTFileInfo> list, BTFileInfo finfo)
        {
            if (finfo == null) { return; }

            finfo.CreateExtraXMLFileInfo(AppFolderManager.GetFolder(FolderTypes.APP_EXTRACT_FILES_FOLDER));

            int i = -1;
            if (finfo.FileType == BTFileInfo.BTFileType.CONFZIP)
            {
                i = list.FindIndex(f => f.FileType == BTFileInfo.BTFileType.CONFZIP);
            }
            else
            {
                // Exact string equality, so " 4" and "4" count as different folders here, unlike
                // ManageExtra, which trims the Dir.
                i = list.FindIndex(f => f.ExtraXmlInfo.Dir == finfo.ExtraXmlInfo.Dir);
            }

            if (i != -1)
            {
                list[i] = finfo;
            }
            else
            {
                list.Add(finfo);
            }
        }

        /// <summary>
        /// Aggiunge alla lista RX un file info per la cartella passata
        /// </summary>
        /// <param name="dir">cartella dell'extra</param>
        internal static void UpdateRxList(int dir)
        {
            // Builds an entry holding only the folder number as text, so 4 becomes "4". The RX
            // list then gets a slot for that folder, or its existing "4" entry is replaced by this
            // bare one.
            BTFileInfo finfo = new BTFileInfo();
            finfo.ExtraXmlInfo = new ExtraXmlInfo();
            finfo.ExtraXmlInfo.Dir = dir.ToString();

            UpdateRxList(finfo);
            
        }


        /// <summary>
        /// Unlike UpdateTxList, removes every CONFZIP entry rather than only the first, appends
        /// finfo at the end and skips CreateExtraXMLFileInfo; input that is not CONFZIP is ignored.
        /// </summary>
        internal static void AddConfZipToTxList(BTFileInfo finfo)
        {
            if (finfo.FileType != BTFileInfo.BTFileType.CONFZIP) { return; }

            var infos = from info in _fileListTx
                        where info.FileType != BTFileInfo.BTFileType.CONFZIP
                        select info;

            // ToList builds a new list, so _fileListTx now points to a different object than the
            // one earlier GetTxFiles or SetTxFiles callers hold.
            _fileListTx = infos.ToList();
            
            _fileListTx.Add(finfo);
        }


        /// <summary>
        /// Crea il file xml di progetto a partire dal conf zip
        /// </summary>
        internal static bool ManageConfZip(BTFileInfo conf, string outputProjectXmlFile)
        {
            // Returns true when the project XML was written, and false only for input that is not
            // a CONFZIP; every other failure surfaces as a BTException.
            try
            {
                if (conf.FileType != BTFileInfo.BTFileType.CONFZIP) { return false; }

                // Emptied first so that files left by an earlier extraction cannot be read in
                // place of this archive's conf file.
                BTUtil.ClearFolder(AppFolderManager.GetFolder(FolderTypes.APP_EXTRACT_FILES_FOLDER), BTUtil.DeleteOptions.ClearReadOnlyAttributes);
                BTUtil.Unzip(conf.FullPath, AppAttributes.ProjectPassword, AppFolderManager.GetFolder(FolderTypes.APP_EXTRACT_FILES_FOLDER), String.Empty, false);

                string outputXmlFileConf = Path.Combine(AppFolderManager.GetFolder(FolderTypes.APP_EXTRACT_FILES_FOLDER), GUIDirectorConstants.CONFXML);

                //conf.prj to prj.xml (if needed)
                if (AppAttributes.Conf2prjFileName != String.Empty)
                {
                    // With a conversion stylesheet configured, the extracted conf file goes
                    // through the Converter and only the first output file becomes the project
                    // XML; zero outputs count as a failure.
                    Converter converter = new Converter();
                    string xsltFile = Path.Combine(AppFolderManager.AppDataFolder, AppAttributes.Conf2prjFileName);

                    converter.Init(outputXmlFileConf, xsltFile, GUIDirector.Localization.Localize.ResManager);
                    List<BTFileInfo> converterOutFiles = converter.Convert();

                    XmlDocument xmlGO625Prj = new XmlDocument();
                    if (converterOutFiles.Count > 0)
                    {
                        xmlGO625Prj.Load(converterOutFiles[0].FullPath);
                        xmlGO625Prj.Save(outputProjectXmlFile);
                        return true;
                    }
                    else
                    {
                        throw new BTException(GUIDirector.Localization.Localize.GetString("err.UnableConvertConf2Prj"));
                    }
                }
                else
                {
                    // Without a stylesheet the extracted conf file becomes the project XML
                    // unchanged; loading it through XmlDocument throws if it is not well-formed
                    // XML.
                    XmlDocument prj = new XmlDocument();
                    prj.Load(outputXmlFileConf);
                    prj.Save(outputProjectXmlFile);
                    return true;
                }
            }
            catch (Exception ex)
            {
                // A BTException, including the one above for zero outputs, is rethrown; any other
                // error, such as a missing file or malformed XML, is replaced by the same
                // localized conversion error.
                if (ex is BTException) { throw ex; }
                else { throw new BTException(GUIDirector.Localization.Localize.GetString("err.UnableConvertConf2Prj")); }
            }
            finally
            {
                // Runs on every exit, including the false return and exceptions, so no extracted
                // files stay in the shared folder.
                AppFolderManager.ClearFolder(FolderTypes.APP_EXTRACT_FILES_FOLDER, BTUtil.DeleteOptions.ClearReadOnlyAttributes);
            }
        }


        /// <summary>
        /// Estrae il contenuto di extra da manipolare
        /// </summary>
        internal static void ManageExtra(BTFileInfo finfo, string outputFile)
        {
            string extraDir;
            // Only Dir "2" and "4" are handled, after trimming. "2" is merged into the TX list
            // without extraction, "4" is extracted below, and any other value returns with no
            // effect.
            switch (finfo.ExtraXmlInfo.Dir.Trim())
            {
                case "2":
                    UpdateTxList(finfo);
                    return;
                    
                case "4":
                    break;
                
                default:
                    return;
            }

            extraDir = AppFolderManager.GetFolder(FolderTypes.APP_EXTRACT_FILES_FOLDER);
            BTUtil.ClearFolder(extraDir, BTUtil.DeleteOptions.ClearReadOnlyAttributes);

            ExtraFileManager.GetExtraContent(finfo, extraDir, "btxtrpsw");

            // Only the first *.osj file found is copied, overwriting outputFile; with none,
            // outputFile is left untouched and no error is raised.
            string[] files = Directory.GetFiles(extraDir, "*.osj");
            if (files.Length > 0)
            {
                File.Copy(Path.Combine(extraDir, files[0]), outputFile, true);
            }

            // Runs only when extraction and copy succeed; an exception above leaves the folder as
            // it is.
            BTUtil.ClearFolder(AppFolderManager.GetFolder(FolderTypes.APP_EXTRACT_FILES_FOLDER), BTUtil.DeleteOptions.ClearReadOnlyAttributes);
        }
    }
}
