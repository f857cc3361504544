/*
 * Static startup helpers for the director application. They read the appParams XML through
 * PropertyParser, copy its settings into AppAttributes and into a hashtable that is cached after
 * the first full read, and set up folders, the log file, the culture list and the language and log
 * level stored in the ini file. InitApplication hooks the unhandled-exception and assembly-resolve
 * handlers, then takes the "appLanguages" list from GetAppAttributes to build CultureList and
 * _cultureHT, which ReadIniFile and GetCulture then read. InitApplication reads
 * AppAttributes.Brand, which GetAppAttributes sets, before its own first call to GetAppAttributes.
 * Smaller helpers turn configuration strings into enum values, menu bitmasks and extra-file rule
 * lists, log BTFileInfo entries and fetch the Modbus parameter nodes.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.Remoting.Channels;
using System.Text;
using System.Threading;
using System.Windows.Forms;
using CalraVia.Core;
using CalraVia.Core.FileManagement;
using CalraVia.Core.ParametersManagement;
using CalraVia.Core.Utils;
using CalraVia.GUI.CommonComponents;
using CalraVia.GUI.Template.v2;
using CalraVia.GUI.Plugins;
using CalraVia.GUIDirector.BabelFishDataImport;
using CalraVia.GUIDirector.Managers;
using CalraVia.GUIMasterCommon;
using CalraVia.Protocol.ProtocolManager.Model;
using CalraVia.Protocol.ProtocolManager.Parameters;
using CalraVia.Protocol.ProtocolManager;


namespace CalraVia.GUIDirector.Utilities
{
    /// <summary>
    /// Metodi di utilità di uso comune
    /// </summary>
    internal class GenericUtilities
    {
        #region Dichiarazioni private di costanti

        //dichiaro nomi nodi sorgente F.I. (proprietà del file app.xml)
        private const string sdcConfFileXPath = "appParams/guiMaster/sdc/xml";
        /// <summary>
        /// The text of this node is the svm configuration file name. Its presence alone decides
        /// AppAttributes.SvmPresent through the out overload of CheckModulePresence.
        /// </summary>
        private const string svmConfFileXPath = "appParams/director/svm/xml";

        //appParams/guiMaster/localizer deprecata sostituita da:
        private const string localizerXPath = "appParams/director/localizer";

        //node xpath constants
        private const string guiMasterXPath = "appParams/guiMaster";
        /// <summary>
        /// The useLocalizer and manageProject attributes are read from this node, while
        /// askUserWhenClosing and useValidityManager are read from the guiMaster node.
        /// </summary>
        private const string guiDirectorXPath = "appParams/director";

        //node attribute constants
        private const string appParamsAttributes_manageProject = "manageProject";
        /// <summary>
        /// Attribute names read as booleans through the three-argument CheckModulePresence, each
        /// with false passed as the fallback.
        /// </summary>
        private const string appParamsAttributes_useLocalizer = "useLocalizer";
        private const string appParamsAttributes_useValidityManager = "useValidityManager";
        private const string appParamsAttributes_askUserOnClosing = "askUserWhenClosing";

        #endregion

        #region Proprietà statiche private

        /// <summary>
        /// Filled by InitCultureList in the order the languages are listed; the first entry is the
        /// fallback language in ReadIniFile. It stays null until InitApplication runs.
        /// </summary>
        private static List<CultureInfo> _cultureList;
        /// <summary>
        /// Maps each CultureInfo.Name, such as "de-DE", to the same object held in _cultureList, so
        /// lookups by name return list members.
        /// </summary>
        private static Hashtable _cultureHT;
        /// <summary>
        /// Set only at the very end of GetAppAttributes. An exception partway through leaves it
        /// null, so the next call rebuilds the whole table.
        /// </summary>
        private static Hashtable _appAttributesHT = null;
        /// <summary>
        /// Created on the first read of ThemeParser and kept for the life of the process.
        /// </summary>
        private static BTThemeParser _themeParser = null;
        #endregion

        #region Proprietà statiche publiche

        // proprietà per modificare valori semi-costanti contenuti in appParams
        public static XmlPropertiesFileParser PropertyParser
        {
            get
            {
                // Each read asks the factory for a parser over the temp folder, the same folder
                // that InitAppAttributes writes the appParams XML to and that
                // RemoveAppAttributesFile deletes it from.
                return XmlPropertiesFileParser.GetAppParamsParserInstance(Path.GetTempPath());
            }
        }

        public static BTThemeParser ThemeParser
        {
            get
            {
                // questa classe fa sì che per qualsiasi incarnazione delle classi Plugin o
                // per quante volte venga richiamato il metodo di istanziazione, il valore di ThemeData è univoco 
                if (_themeParser == null)
                {
                    // Built only on the first access. It takes the software name from
                    // AppAttributes, the themes folder with "theme.zip", the executing assembly's
                    // directory, the installation folder and the current log level, so accessing
                    // it before those values are set would fix them as they stand.
                    _themeParser = BTThemeParser.CreateInstance(AppAttributes.SoftwareFriendlyName,
                                    CalraVia.GUIMasterCommon.AppFolderManager.GetFolder(FolderTypes.Themes), "theme.zip", Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location),
                                    CalraVia.GUIMasterCommon.AppFolderManager.GetFolder(FolderTypes.Installation),
                                    (short)CalraVia.GUIMasterCommon.LogManager.GetLogLevel(), LogComponentLevels.WarningsAndErrors);
                    // Hands the same instance to the plugin manager base, so plugin code and this
                    // class share one set of theme data.
                    CalraVia.GUI.Plugins.Common.PluginManagerBase.ThemeParser = _themeParser;
                }
                return _themeParser;
            }
        }

        // Oggetto per la gestione delle lingue disponibili
        internal static List<CultureInfo> CultureList
        {
            // Null until InitApplication has called InitCultureList.
            get { return _cultureList; }
        }

        #endregion

        #region Metodi di inizializzazione

        /// <summary>
        /// The order matters here. Handlers are hooked first, the folders are initialised before
        /// the log file and culture setup, and ReadIniFile comes last because it needs both
        /// _cultureHT and the Files folder.
        /// </summary>
        internal static void InitApplication()
        {


            AppDomain currentDomain = AppDomain.CurrentDomain;
            // From here on, an unhandled exception on any thread shows the detailed report built
            // by currentDomain_UnhandledException.
            currentDomain.UnhandledException += new UnhandledExceptionEventHandler(currentDomain_UnhandledException);

            // Inizializzazione struttura folders del prodotto
            CalraVia.GUIMasterCommon.AppFolderManager.SwFriendlyNameWithVersion = AppAttributes.SoftwareNameWithVersion;
            // The name with version and the brand are assigned before InitAppFolders is called.
            CalraVia.GUIMasterCommon.AppFolderManager.Brand = AppAttributes.Brand;
            AppDomain thisDomain = AppDomain.CurrentDomain;
            // The resolve handler is added before the folder, log and culture setup, so any
            // assembly load that fails from this point on goes through domain_AssemblyResolve.
            thisDomain.AssemblyResolve += new ResolveEventHandler(domain_AssemblyResolve);
            CalraVia.GUIMasterCommon.AppFolderManager.InitAppFolders();

            // Creazione file di log
            CalraVia.GUIMasterCommon.LogManager.CreateLogFile();

            // Inizializzazione cartelle lingua
            // nota: AppFolderManager.InitAppFolders() deve essere chiamata prima di InitCultureList(...) in quanto la LangResMngr accede
            // evere le KitCultureInfo che dipendono dalle cartelle
            InitCultureList(GetAppAttributes()["appLanguages"].ToString());
            // Predispongo un dizionario in cui la chiave è il cultureinfo.name e il valore il globalization.cultureinfo -> utile per il 
            // recupero dell'oggetto cultura in fase di change di lingua
            InitCultureHT();
            // Apertura file ini per il recupero delle info sulla lingua
            ReadIniFile();
        }

        /// <summary>
        /// Builds a text report of the exception's type, help link, message, source, stack trace
        /// and target site, then the same fields for each nested inner exception. The report is
        /// shown in a modal warning box with no owner window; nothing is written to the log here.
        /// </summary>
        static void currentDomain_UnhandledException(object sender, UnhandledExceptionEventArgs args)
        {
            StringBuilder sb = new StringBuilder();
            Exception ex = (Exception)args.ExceptionObject;
            sb.AppendLine(String.Format("ExceptionType: {0}",
                ex.GetType().Name));
            sb.AppendLine(String.Format("HelpLine: {0}",
                ex.HelpLink));
            sb.AppendLine(String.Format("Message: {0}",
                ex.Message));
            sb.AppendLine(String.Format("Source: {0}",
                ex.Source));
            sb.AppendLine(String.Format("StackTrace: {0}",
                ex.StackTrace));
            sb.AppendLine(String.Format("TargetSite: {0}",
                ex.TargetSite));

            // Each inner exception level is indented by one more tab than the last. For a chain of
            // depth two, the first inner block is prefixed with one tab and the second with two.
            string tabs = "\t";
            Exception inner = ex;
            while (inner.InnerException != null)
            {
                inner = inner.InnerException;
                sb.AppendLine(tabs + "****** Inner Exception ******");
                sb.AppendLine(String.Format(tabs + "ExceptionType: {0}",
                    inner.GetType().Name));
                sb.AppendLine(String.Format(tabs + "HelpLine: {0}",
                    inner.HelpLink));
                sb.AppendLine(String.Format(tabs + "Message: {0}",
                    inner.Message));
                sb.AppendLine(String.Format(tabs + "Source: {0}",
                    inner.Source));
                sb.AppendLine(String.Format(tabs + "StackTrace: {0}",
                    inner.StackTrace));
                sb.AppendLine(String.Format(tabs + "TargetSite: {0}",
                    inner.TargetSite));
                tabs += "\t";
            }

            // The whole report goes into a single message box under the title "Unhandled Error".
            MessageBox.Show(null, String.Format("Message:\n\n{0}", sb.ToString()), "Unhandled Error", MessageBoxButtons.OK, MessageBoxIcon.Warning);
        }

        /// <summary>
        /// Logs every resolve attempt, then delegates to BTUtil.ResolveAssembly with the folder
        /// list that GetAppAttributes fills from the regPath attributes of the dependentModules
        /// children.
        /// </summary>
        private static Assembly domain_AssemblyResolve(object sender, ResolveEventArgs args)
        {
            CalraVia.GUIMasterCommon.LogManager.Log("[GenericUtilities][domain_AssemblyResolve] INITED1");
            return BTUtil.ResolveAssembly(sender, args, AppAttributes.DependentModulesLocation);
        }


        // Restituisce un oggetto CultureInfo dalla chiave della ht degli oggetti
        internal static CultureInfo GetCulture(string name)
        {
            // The Hashtable indexer gives null for an unknown name, so callers get null rather
            // than an exception. Before InitCultureHT has run, _cultureHT is null and this line
            // throws.
            return _cultureHT[name] as CultureInfo;
        }

        // ******************************************************************
        // Inizializza l'oggetto CultureList da una stringa di info sulle lingue
        // supportate separate da virgola
        // ******************************************************************
        private static void InitCultureList(string cultures)
        {

            // A new list replaces any earlier one on every call.
            _cultureList = new List<CultureInfo>();

            // The string is split only on commas and the pieces are not trimmed. For example,
            // "it_IT,de_DE" yields the cultures "it-IT" and "de-DE". An empty string yields one
            // empty code, which CultureInfo turns into the invariant culture.
            string[] cultureCodes = cultures.Split(new char[] { ',' });

            foreach (string cult in cultureCodes)
                CultureList.Add(new CultureInfo(cult.Replace('_', '-'))); //app.ini utilizza ita_CHE, de_DE ma
            //noi utilizziamo CultureInfo.Name che è: it-CH, de-DE

        }

        // *********************************************************************
        // Inizializza l'oggetto culture hashtable utile per la retrieve di un oggetto 
        // dall'indice name
        // *********************************************************************
        private static void InitCultureHT()
        {
            // Hashtable.Add throws when two list entries share a Name, for example when the same
            // language is listed twice.
            try
            {
                _cultureHT = new Hashtable();
                foreach (CultureInfo ki in CultureList)
                    _cultureHT.Add(ki.Name, ki);
            }
            catch (Exception ex)
            {
                // The message lists every culture name followed by " | ", not only the duplicated
                // ones.
                string errorNames = string.Empty;
                foreach (CultureInfo ki in CultureList)
                    errorNames += ki.Name + " | ";

                throw (new Exception("Some cultureInfo keys duplicated:\n" + errorNames, ex.InnerException));
            }
        }

        // Metodo per il recupero da file ini due informazioni applicative fondamentali:
        // la lingua da cui partire
        // il LogLevel (impostabile anche da file ini)
        private static void ReadIniFile()
        {
            // Creazione file
            IniFileManager.CreateIni(Path.Combine(CalraVia.GUIMasterCommon.AppFolderManager.GetFolder(FolderTypes.Files), AppAttributes.IniFileName));
            // verifica presenza lingua
            if (!IniFileManager.HasEntry("Localization", "Language"))
            {
                // A missing language entry is written as "en". The check that follows still
                // replaces it if "en" is not among the listed cultures.
                IniFileManager.SetValue("Localization", "Language", "en");
            }
            // A language that the settings do not list (the default among them) gives way to the
            // first language they list, so the culture and the texts below exist.
            if (GetCulture(IniFileManager.GetLanguage().Replace('_', '-')) == null)
            {
                // Example: if the ini holds "fr" and the list is "it-IT,de-DE", the stored
                // language becomes "it_IT", which is the first name with its hyphen turned back
                // into an underscore.
                IniFileManager.SetLanguage(CultureList[0].Name.Replace('-', '_'));
            }
            // verifica presenza livello di log
            if (!IniFileManager.HasEntry("Log", "level"))
            {
                // A missing log level is written as "0", meaning logs stay off unless the entry is
                // later edited.
                IniFileManager.SetValue("Log", "level", "0");
            }

            // The ini level is applied only while LogManager still reports level 0, so a level
            // already set elsewhere is not overridden.
            if (LogManager.GetLogLevel() == 0)
            {
                bool logEntryExists = IniFileManager.HasEntry("Log", "level");

                if (logEntryExists)
                {
                    int iLogLevel;
                    // Recupero il valore
                    string logLevel = IniFileManager.GetValue("Log", "level");

                    // The text "0" or a non-numeric value leaves logging as it is; "3", for
                    // example, calls ActivateLogs(3).
                    if (!logLevel.Equals("0") && int.TryParse(logLevel, out iLogLevel))
                    {

                        ActivateLogs(iLogLevel);

                    }
                }
            }

            // Imposto cultura corrente
            Thread.CurrentThread.CurrentUICulture = GetCulture(IniFileManager.GetLanguage().Replace('_', '-'));

            // Modifica attributo applicativo in base all'info restituita da IniFileManager.GetLanguage() -> ITA | DEU
            AppAttributes.Language = IniFileManager.GetLanguage();

            // Verifico se la lingua corrente cambia la direzione di scrittura
            ThemeParser.RightToLeft = (Thread.CurrentThread.CurrentUICulture == _cultureHT["ar"]);
        }

        /// <summary>
        /// Applies the level in three places: the global property, the LogManager level and the log
        /// file parameters under the installation folder.
        /// </summary>
        internal static void ActivateLogs(int level)
        {
            // codice abilitazione log
            CalraVia.GUIMasterCommon.GlobalProperties.BtESUlog = level;
            CalraVia.GUIMasterCommon.LogManager.SetLogLevel(level);
            // The log file name is based on AppAttributes.SoftwareFriendlyName.
            CalraVia.GUIMasterCommon.LogManager.SetLogFileParams(AppAttributes.SoftwareFriendlyName, CalraVia.GUIMasterCommon.AppFolderManager.GetFolder(FolderTypes.Installation));
        }
        #endregion

        #region Metodi di inizializzazione valori applicativi
        /// <summary>
        /// Metodo per l'iniezione in release di un file contenente gli attributi applicativi
        /// </summary>
        public static void InitAppAttributes()
        {
            // The DLL is looked up next to the executable. Assembly.LoadFile throws if it is
            // missing, and the XML is read from its manifest resource named by
            // AppAttributes.AppParamsXmlName.
            string dllPath = Path.Combine(Application.StartupPath, AppAttributes.AppParamsDllName);
            Assembly assembly = Assembly.LoadFile(dllPath);
            Stream streamToSave = assembly.GetManifestResourceStream(AppAttributes.AppParamsXmlName);
            string dest = Path.Combine(Path.GetTempPath(), AppAttributes.AppParamsXmlName);
            // The copy lands in the temp folder, which is where PropertyParser reads appParams
            // from.
            BTUtil.Copy(streamToSave, dest);
        }

        /// <summary>
        /// Metodo per la cancellazione del file appParams.xml
        /// </summary>
        public static void RemoveAppAttributesFile()
        {
            // Uses the same temp path that InitAppAttributes writes to; nothing happens when the
            // file is absent.
            string file = Path.Combine(Path.GetTempPath(), AppAttributes.AppParamsXmlName);
            if (File.Exists(file))
                BTUtil.SafeDeleteFile(file);
        }

        /// <summary>
        /// Metodo per il recupero degli attributi del prodotto dal file application.xml
        /// 09/10/2008 - Si recuperano le password per performare il cambio di WorkingSession, necessario per BTESu
        /// </summary>
        /// <returns>Hashtable con le informazioni applicative richieste</returns>
        public static Hashtable GetAppAttributes()
        {
            // After one successful run, every later call returns the same table without touching
            // AppAttributes again.
            if (_appAttributesHT != null)
                return _appAttributesHT;

            // Hashtable.Add throws on a repeated key, so each key here is added exactly once.
            Hashtable ht = new Hashtable();
            ht.Add("brand", PropertyParser.GetProperty("appParams/application/brand"));
            ht.Add("brandCode", PropertyParser.GetProperty("appParams/application/brandCode"));
            ht.Add("kitLanguages", PropertyParser.GetProperty("appParams/application/kitLanguages"));
            ht.Add("appLanguages", PropertyParser.GetProperty("appParams/application/appLanguages"));
            ht.Add("softwareFriendlyName", PropertyParser.GetProperty("appParams/application/softwareFriendlyName"));
            string mainVer = PropertyParser.GetProperty("appParams/application/version/v");
            string revVer = PropertyParser.GetProperty("appParams/application/version/r");
            string buildVer = PropertyParser.GetProperty("appParams/application/version/b");
            // Joins the three version parts with dots, so v=2, r=1 and b=15 give "2.1.15".
            ht.Add("applicationVersion", String.Format("{0}.{1}.{2}", mainVer, revVer, buildVer));
            ht.Add("link", PropertyParser.GetProperty("appParams/application/link"));
            ht.Add("dwnRange", PropertyParser.GetProperty("appParams/application/dwnRange"));
            ht.Add("uplRange", PropertyParser.GetProperty("appParams/application/uplRange"));
            ht.Add("updRange", PropertyParser.GetProperty("appParams/application/updRange"));
            // A missing cfgInitializer node yields "-1", which is later parsed into
            // AppAttributes.CfgInitializer.
            ht.Add("cfgInitializer", PropertyParser.GetProperty("appParams/application/cfgInitializer", "-1")); // se l'attributo manca: -1

            // Visualizzazione etichetta/immagine sul launcher (documentale, guide utente, video corso)

            ht.Add("appContext", PropertyParser.GetProperty("appParams/application/appContext", String.Empty)); // per default assegno stringa vuota

            string[] dependentModules = PropertyParser.GetNodeChildrenAttributeValueList("appParams/application/dependentModules", "regPath");
            // AddRange appends to the existing list rather than replacing it, so a run that fails
            // later and is then repeated adds the same folders again.
            AppAttributes.DependentModulesLocation.AddRange(dependentModules);

            ht.Add("deviceFriendlyName", PropertyParser.GetProperty("appParams/protocol/device/deviceFriendlyName"));
            ht.Add("deviceID", PropertyParser.GetProperty("appParams/protocol/device/deviceID"));

            // These three keys appear only when their node exists; otherwise the table has no such
            // key and its indexer gives null.
            if (PropertyParser.ExistNode("appParams/protocol/watershedVer"))
                ht.Add("watershedVer", PropertyParser.GetProperty("appParams/protocol/watershedVer"));

            if (PropertyParser.ExistNode("appParams/protocol/btesu2Ver"))
                ht.Add("btesu2Ver", PropertyParser.GetProperty("appParams/protocol/btesu2Ver"));

            if (PropertyParser.ExistNode("appParams/protocol/requestUploadVer"))
                ht.Add("requestUploadVer", PropertyParser.GetProperty("appParams/protocol/requestUploadVer"));

            ht.Add("managedFirmwareVersion", PropertyParser.GetProperty("appParams/protocol/managedFirmwareVersion"));
            // Also set later from the string stored under "managedFirmwareVersion".
            AppAttributes.ManagedFirmwareVersion = PropertyParser.GetIntProperty("appParams/protocol/managedFirmwareVersion");

            // Takes the value attribute of each usbVidsPids child, in document order.
            AppAttributes.UsbVidsPids = PropertyParser.GetNodeChildrenAttributeValueList("appParams/protocol/usbVidsPids", "value");

            // The value is a nested Hashtable mapping each working-session name to its password;
            // GetWorkingSessionPassword reads it back.
            ht.Add("workingSessionPasswords", ParseWorkingSessionPassword());

            ht.Add("contentType", PropertyParser.GetProperty("appParams/guiMaster/contentType"));
            // Stored as a boxed bool, with false passed as the fallback for a missing attribute.
            ht.Add(appParamsAttributes_askUserOnClosing, CheckModulePresence(guiMasterXPath, appParamsAttributes_askUserOnClosing, false));

            string xmlConfFile;
            // variabili per il caricamento dei moduli aggiuntivi (sdc e svm) con file di conf opzionale
            bool hasSvm = CheckModulePresence(svmConfFileXPath, out xmlConfFile);
            AppAttributes.SvmPresent = hasSvm;
            AppAttributes.SvmXmlFileName = xmlConfFile;

            // xmlConfFile is reused because the svm values were already copied out above.
            bool hasSdc = CheckModulePresence(sdcConfFileXPath, out xmlConfFile);
            AppAttributes.SdcPresent = hasSdc;
            AppAttributes.SdcXmlFileName = xmlConfFile;

            AppAttributes.ValidityManagerPresent = CheckModulePresence(guiMasterXPath, appParamsAttributes_useValidityManager, false);
            AppAttributes.LocalizerPresent = CheckModulePresence(guiDirectorXPath, appParamsAttributes_useLocalizer, false);
            AppAttributes.ManageProjectFile = CheckModulePresence(guiDirectorXPath, appParamsAttributes_manageProject, false);

            // AppAttributes.BabelFishManagerStyle is left unchanged when the node is absent.
            if (PropertyParser.ExistNode("appParams/director/babelFishMode"))
            {
                ht.Add("babelFishMode", PropertyParser.GetProperty("appParams/director/babelFishMode"));
                AppAttributes.BabelFishManagerStyle = ParseBabelFishMode(ht["babelFishMode"].ToString());
            }

            // A missing conversion node gives an empty file name rather than keeping an earlier
            // value.
            if (PropertyParser.ExistNode("appParams/director/prjConversion/conf2prj"))
                AppAttributes.Conf2prjFileName = PropertyParser.GetProperty("appParams/director/prjConversion/conf2prj");
            else
                AppAttributes.Conf2prjFileName = String.Empty;

            if (PropertyParser.ExistNode("appParams/director/prjConversion/prj2conf"))
                AppAttributes.Prj2confFileName = PropertyParser.GetProperty("appParams/director/prjConversion/prj2conf");
            else
                AppAttributes.Prj2confFileName = String.Empty;

            // AppAttributes.ChangeLanguageAction keeps its current value when the node is absent.
            string xpath = "appParams/director/onChangeLanguageAction";
            if (PropertyParser.ExistNode(xpath))
                AppAttributes.ChangeLanguageAction = ParseOnChangeLanguageAction(PropertyParser.GetProperty(xpath));

            // change language request a confirmation only when the change could involve changes in xml files, in order
            // to prevent users from unnecessary conf file save requests
            xpath = "appParams/director/changeLanguageRequireUserConfirmation";
            // Reset to false on every run, so only an existing node can turn confirmation on.
            AppAttributes.ChangeLanguageRequireUserConfirmation = false;

            if (PropertyParser.ExistNode(xpath))
                AppAttributes.ChangeLanguageRequireUserConfirmation = PropertyParser.GetBoolProperty(xpath);


            // section of application configuration from ASM xml
            xpath = "appParams/director/deviceLangXPath";
            // In this block, each path is copied only when its node exists, and absent nodes leave
            // the AppAttributes value as it was.
            if (PropertyParser.ExistNode(xpath))
                AppAttributes.DeviceLangPath = PropertyParser.GetProperty(xpath);

            xpath = "appParams/director/timeZoneXPath";
            if (PropertyParser.ExistNode(xpath))
                AppAttributes.TimeZonePath = PropertyParser.GetProperty(xpath);

            xpath = "appParams/director/projectNameXPath";
            if (PropertyParser.ExistNode(xpath))
                AppAttributes.ProjectNamePath = PropertyParser.GetProperty(xpath);

            xpath = "appParams/director/projectParameterNameXPath";
            if (PropertyParser.ExistNode(xpath))
                AppAttributes.ProjectParameterNamePath = PropertyParser.GetProperty(xpath);

            xpath = "appParams/director/creatorSwNameNameXPath";
            if (PropertyParser.ExistNode(xpath))
                AppAttributes.CreatorSwNamePath = PropertyParser.GetProperty(xpath);

            xpath = "appParams/director/creatorSwVerSwXPath";
            if (PropertyParser.ExistNode(xpath))
                AppAttributes.CreatorSwVerSwPath = PropertyParser.GetProperty(xpath);

            xpath = "appParams/director/projectAddressBookNameXPath";
            if (PropertyParser.ExistNode(xpath))
                AppAttributes.ProjectAddressBookNamePath = PropertyParser.GetProperty(xpath);

            xpath = "appParams/director/projectParameterUIDXPath";
            if (PropertyParser.ExistNode(xpath))
                AppAttributes.ProjectParameterUIDPath = PropertyParser.GetProperty(xpath);

            xpath = "appParams/director/projectAddressBookUIDXPath";
            if (PropertyParser.ExistNode(xpath))
                AppAttributes.ProjectAddressBookUIDPath = PropertyParser.GetProperty(xpath);

            xpath = "appParams/director/projectPlantTypeXPath";
            if (PropertyParser.ExistNode(xpath))
                AppAttributes.ProjectPlantTypePath = PropertyParser.GetProperty(xpath);

            xpath = "appParams/director/projectCallingModeXPath";
            if (PropertyParser.ExistNode(xpath))
                AppAttributes.ProjectCallingModePath = PropertyParser.GetProperty(xpath);
            // end section configuration from ASM xml

            // conversione degli attributi di tipo intero
            AppAttributes.ManagedFirmwareVersion = Int32.Parse(ht["managedFirmwareVersion"].ToString());

            AppAttributes.DeviceID = ht["deviceID"].ToString();

            // The result is a bitmask combining the menus and bars flagged as shown.
            AppAttributes.ActiveMenuItems = ParseMenuItems();
            AppAttributes.SoftwareFriendlyName = ht["softwareFriendlyName"].ToString();
            // The raw version strings are passed separately here, not the dotted
            // "applicationVersion" text.
            AppAttributes.SetApplicationVersion(mainVer, revVer, buildVer);

            AppAttributes.Brand = ht["brand"].ToString();
            AppAttributes.Link = ht["link"].ToString();

            // The contentType text is mapped by ParseGuiMasterVisualMode, and an unrecognised
            // value gives None.
            AppAttributes.VisualMode = ParseGuiMasterVisualMode(ht["contentType"].ToString());
            // Parses either the configured value or the "-1" default added above.
            AppAttributes.CfgInitializer = Int32.Parse(ht["cfgInitializer"].ToString());

            // Visualizzazione etichetta/immagine sul launcher (documentale, guide utente, video corso)
            AppAttributes.AppContext = ht["appContext"].ToString();

            // conversione dell'attributo sul protocollo del dispositivo
            ht.Add("protocolType", PropertyParser.GetNodeAttribute("appParams/protocol", "type", ""));
            // The protocol comes from the type attribute of the protocol node, and a missing
            // attribute gives "", which maps to None.
            AppAttributes.Protocol = ParseProtocolManagerType(ht["protocolType"].ToString());

            // This must follow the Protocol assignment, because InitExtraFileList branches on
            // IsBTEsu, which reads AppAttributes.Protocol and UseBTEsuWizard33.
            InitExtraFileList();

            // The table is cached only after every step above has succeeded.
            _appAttributesHT = ht;

            return ht;
        }

        /// <summary>
        /// Reads the cached table directly instead of calling GetAppAttributes. Before the first
        /// successful load, an unknown session or any exception, the result is an empty string.
        /// </summary>
        public static string GetWorkingSessionPassword(string workingSession)
        {
            try
            {
                Hashtable wspHash = (Hashtable)_appAttributesHT["workingSessionPasswords"];
                if (wspHash == null)
                    return "";
                if (!wspHash.ContainsKey(workingSession))
                    return "";
                return wspHash[workingSession].ToString();
            }
            catch
            {
                return "";
            }
        }

        /// <summary>
        /// Pairs the ws and psw attributes of the workingSession children by position, with an
        /// empty string for a missing attribute. A missing node gives an empty table. A repeated ws
        /// value or arrays of different lengths throw, and the catch then discards any pairs
        /// already added.
        /// </summary>
        private static Hashtable ParseWorkingSessionPassword()
        {
            string xpath = "appParams/protocol/workingSession";
            string attr_ws = "ws";
            string attr_psw = "psw";
            Hashtable ret = new Hashtable();

            try
            {
                if (!PropertyParser.ExistNode(xpath))
                    return ret;

                string[] workingSessions = PropertyParser.GetNodeChildrenAttributeValueList(xpath, attr_ws, String.Empty);
                string[] passwords = PropertyParser.GetNodeChildrenAttributeValueList(xpath, attr_psw, String.Empty);

                for (int i = 0; i < workingSessions.Length; i++)
                {
                    ret.Add(workingSessions[i], passwords[i]);
                }

                return ret;
            }
            catch
            {
                return new Hashtable();
            }
        }

        /// <summary>
        /// Only one pair of rule lists is rebuilt: the BtESUWizard pair when IsBTEsu is true,
        /// otherwise the protocol manager pair. The rx upload list is built in both cases.
        /// </summary>
        private static void InitExtraFileList()
        {
            if (IsBTEsu())
            {
                ParseExtraRulesBTEsuWizard();
            }
            else
            {
                ParseExtraRules();
            }

            ParseExtraForUpload();
        }

        private static void ParseExtraForUpload()
        {
            // Starts from an empty list so that every exit, including the null return, leaves a
            // usable list.
            AppAttributes.ExtraFilesForUpload = new List<BTFileInfo>();

            try
            {
                string[] extraRules = PropertyParser.GetNodeChildrenAttributeValueList("appParams/extra/rules/rx", "dir");
                BTFileInfo finfo;
                if (extraRules == null)
                    return;
                // Each rx rule child yields one BTFileInfo whose ExtraXmlInfo.Dir holds the
                // child's dir text; no other fields are filled.
                foreach (string folder in extraRules)
                {
                    finfo = new BTFileInfo();
                    finfo.ExtraXmlInfo = new ExtraXmlInfo();
                    finfo.ExtraXmlInfo.Dir = folder;
                    AppAttributes.ExtraFilesForUpload.Add(finfo);
                }
            }
            catch (Exception)
            {
                AppAttributes.ExtraFilesForUpload = new List<BTFileInfo>();
            }
        }

        /// <summary>
        /// Tx rules take an integer dir, an action parsed by exact enum member name (Enum.Parse
        /// here is case-sensitive) and a confDependant flag that defaults to "false". Rx rules take
        /// only dir and action. Any parse failure empties both lists, including tx rules already
        /// added.
        /// </summary>
        private static void ParseExtraRulesBTEsuWizard()
        {
            AppAttributes.ExtraRulesBTEsuWizardTx = new List<calravia.BtESUWizard.parameters.ExtraFileRule>();
            AppAttributes.ExtraRulesBTEsuWizardRx = new List<calravia.BtESUWizard.parameters.ExtraFileRule>();
            try
            {
                string[] dirs = PropertyParser.GetNodeChildrenAttributeValueList("appParams/extra/rules/tx", "dir");
                string[] actions = PropertyParser.GetNodeChildrenAttributeValueList("appParams/extra/rules/tx", "action");
                string[] confTx = PropertyParser.GetNodeChildrenAttributeValueList("appParams/extra/rules/tx", "confDependant", "false");
                // Missing tx arrays end the method with both lists empty, so rx rules are not read
                // either.
                if (dirs == null || actions == null)
                    return;

                // The loop indexes actions and confTx by the length of dirs, so each tx child is
                // expected to carry all three attributes.
                for (int i = 0; i < dirs.Length; i++)
                {
                    AppAttributes.ExtraRulesBTEsuWizardTx.Add(
                        new calravia.BtESUWizard.parameters.ExtraFileRule(
                            Int32.Parse(dirs[i]),
                            (calravia.BtESUWizard.parameters.ExtraFileRule.TxActionVal)Enum.Parse(
                                typeof(calravia.BtESUWizard.parameters.ExtraFileRule.TxActionVal),
                                actions[i]),
                            bool.Parse(confTx[i])
                            )
                        );
                }

                string[] dirsRx = PropertyParser.GetNodeChildrenAttributeValueList("appParams/extra/rules/rx", "dir");
                string[] actionsRx = PropertyParser.GetNodeChildrenAttributeValueList("appParams/extra/rules/rx", "action");

                // Unlike the tx arrays, these are not checked for null; a missing rx node gives
                // empty arrays, so no rx rule is added.
                for (int i = 0; i < dirsRx.Length; i++)
                {
                    AppAttributes.ExtraRulesBTEsuWizardRx.Add(
                        new calravia.BtESUWizard.parameters.ExtraFileRule(
                            Int32.Parse(dirsRx[i]),
                            (calravia.BtESUWizard.parameters.ExtraFileRule.RxActionVal)Enum.Parse(
                                typeof(calravia.BtESUWizard.parameters.ExtraFileRule.RxActionVal),
                                actionsRx[i])
                            )
                        );
                }
            }
            catch (Exception)
            {
                AppAttributes.ExtraRulesBTEsuWizardTx = new List<calravia.BtESUWizard.parameters.ExtraFileRule>();
                AppAttributes.ExtraRulesBTEsuWizardRx = new List<calravia.BtESUWizard.parameters.ExtraFileRule>();
            }
        }

        /// <summary>
        /// Follows the same steps as ParseExtraRulesBTEsuWizard but builds the protocol manager's
        /// ExtraFileRule type into ExtraRulesTx and ExtraRulesRx.
        /// </summary>
        private static void ParseExtraRules()
        {
            AppAttributes.ExtraRulesTx = new List<CalraVia.Protocol.ProtocolManager.Parameters.ExtraFileRule>();
            AppAttributes.ExtraRulesRx = new List<CalraVia.Protocol.ProtocolManager.Parameters.ExtraFileRule>();
            try
            {
                string[] dirs = PropertyParser.GetNodeChildrenAttributeValueList("appParams/extra/rules/tx", "dir");
                string[] actions = PropertyParser.GetNodeChildrenAttributeValueList("appParams/extra/rules/tx", "action");
                string[] confTx = PropertyParser.GetNodeChildrenAttributeValueList("appParams/extra/rules/tx", "confDependant", "false");
                // Returns with both lists empty, and rx rules are not read, when the tx dir or
                // action array is null.
                if (dirs == null || actions == null)
                    return;

                for (int i = 0; i < dirs.Length; i++)
                {
                    AppAttributes.ExtraRulesTx.Add(
                        new CalraVia.Protocol.ProtocolManager.Parameters.ExtraFileRule(
                            Int32.Parse(dirs[i]),
                            (CalraVia.Protocol.ProtocolManager.Parameters.ExtraFileRule.TxActionVal)Enum.Parse(
                                typeof(CalraVia.Protocol.ProtocolManager.Parameters.ExtraFileRule.TxActionVal),
                                actions[i]),
                            bool.Parse(confTx[i])
                            )
                        );
                }

                string[] dirsRx = PropertyParser.GetNodeChildrenAttributeValueList("appParams/extra/rules/rx", "dir");
                string[] actionsRx = PropertyParser.GetNodeChildrenAttributeValueList("appParams/extra/rules/rx", "action");

                // The rx arrays are not checked for null before their Length is read.
                for (int i = 0; i < dirsRx.Length; i++)
                {
                    AppAttributes.ExtraRulesRx.Add(
                        new CalraVia.Protocol.ProtocolManager.Parameters.ExtraFileRule(
                            Int32.Parse(dirsRx[i]),
                            (CalraVia.Protocol.ProtocolManager.Parameters.ExtraFileRule.RxActionVal)Enum.Parse(
                                typeof(CalraVia.Protocol.ProtocolManager.Parameters.ExtraFileRule.RxActionVal),
                                actionsRx[i])
                            )
                        );
                }
            }
            catch (Exception)
            {
                // Any failure, such as a non-numeric dir or an unknown action name, leaves both
                // lists empty.
                AppAttributes.ExtraRulesTx = new List<CalraVia.Protocol.ProtocolManager.Parameters.ExtraFileRule>();
                AppAttributes.ExtraRulesRx = new List<CalraVia.Protocol.ProtocolManager.Parameters.ExtraFileRule>();
            }
        }

        /// <summary>
        /// Matching ignores case and surrounding spaces, so " MH200N " maps to MH200N; any other
        /// text gives Unknown.
        /// </summary>
        private static CalraVia.GUIDirector.BabelFishDataImport.BabelFishStyle ParseBabelFishMode(string mode)
        {
            switch (mode.Trim().ToLower())
            {
                case "mh200n":
                    return CalraVia.GUIDirector.BabelFishDataImport.BabelFishStyle.MH200N;
                case "bmne500":
                    return CalraVia.GUIDirector.BabelFishDataImport.BabelFishStyle.BMNE500;
                default:
                    return CalraVia.GUIDirector.BabelFishDataImport.BabelFishStyle.Unknown;
            }
        }

        /// <summary>
        /// "nothing" maps to GuiMasterVisualMode.Nothing, which is distinct from None, the result
        /// for any unrecognised text.
        /// </summary>
        private static CalraVia.GUIMasterCommon.GuiMasterVisualMode ParseGuiMasterVisualMode(string visualMode)
        {
            switch (visualMode.Trim().ToLower())
            {
                case "sdc":
                    return CalraVia.GUIMasterCommon.GuiMasterVisualMode.Sdc;
                case "ppmanager":
                    return CalraVia.GUIMasterCommon.GuiMasterVisualMode.ProjectAndPlantManager;
                case "nothing":
                    return CalraVia.GUIMasterCommon.GuiMasterVisualMode.Nothing;
                default:
                    return CalraVia.GUIMasterCommon.GuiMasterVisualMode.None;
            }
        }

        /// <summary>
        /// Trims and lower-cases the text before matching. Both "btesu" and "btesupm" give BTESU,
        /// but "btesupm" also clears UseBTEsuWizard33, which makes IsBTEsu false. "pelsario" maps
        /// to NOSBADSIM4, and anything else maps to None.
        /// </summary>
        private static ManagedProtocolProvider ParseProtocolManagerType(string protocol)
        {
            switch (protocol.Trim().ToLower())
            {
                case "modbus":
                    return ManagedProtocolProvider.MODBUS;
                case "btesu":
                    return ManagedProtocolProvider.BTESU;
                case "btesupm":
                    AppAttributes.UseBTEsuWizard33 = false;
                    return ManagedProtocolProvider.BTESU;
                case "pelsario":
                    return ManagedProtocolProvider.NOSBADSIM4;
            }

            return ManagedProtocolProvider.None;
        }

        /// <summary>
        /// Only "changedevice", in any case and with surrounding spaces, gives ChangeDevice; all
        /// other text gives Nothing.
        /// </summary>
        private static OnChangeLanguageAction ParseOnChangeLanguageAction(string s)
        {
            string onChangeLanguageAction = s.ToLower().Trim();
            switch (onChangeLanguageAction)
            {
                case "changedevice":
                    return OnChangeLanguageAction.ChangeDevice;

                default:
                    return OnChangeLanguageAction.Nothing;
            }
        }

        /// <summary>
        /// ORs the flags of the menus children and then the bars children into one mask. For
        /// example, file and info children with show="true" give File | Help. The show array is
        /// indexed by the length of the id array.
        /// </summary>
        private static CalraVia.GUIMasterCommon.MenuItems ParseMenuItems()
        {
            CalraVia.GUIMasterCommon.MenuItems ret = MenuItems.None;
            string xpath = "appParams/guiMaster/menus";
            string[] ids = PropertyParser.GetNodeChildrenAttributeValueList(xpath, "id");
            string[] shows = PropertyParser.GetNodeChildrenAttributeValueList(xpath, "show");

            int dim = ids.Length;
            for (int i = 0; i < dim; i++)
            {
                string id = ids[i];
                string show = shows[i];
                ret |= ParseSingleMenuItem(id, show);
            }

            xpath = "appParams/guiMaster/bars";
            ids = PropertyParser.GetNodeChildrenAttributeValueList(xpath, "id");
            shows = PropertyParser.GetNodeChildrenAttributeValueList(xpath, "show");
            dim = ids.Length;
            for (int i = 0; i < dim; i++)
            {
                string id = ids[i];
                string show = shows[i];
                ret |= ParseSingleMenuItem(id, show);
            }

            return ret;
        }

        /// <summary>
        /// Returns None when either value is null, when show is not a boolean, or when show is
        /// false. bool.TryParse ignores case and surrounding white space, so " True " counts as
        /// shown.
        /// </summary>
        private static CalraVia.GUIMasterCommon.MenuItems ParseSingleMenuItem(string id, string show)
        {
            CalraVia.GUIMasterCommon.MenuItems ret = MenuItems.None;
            if ((id == null) || (show == null))
                return ret;

            bool show_bool;

            if (!bool.TryParse(show, out show_bool))
                show_bool = false;

            // se l'attributo vale false per quella voce non devo aggiungere il valore alla bitmask
            if (!show_bool)
                return ret;

            // "tools" maps to Parameters and "info" maps to Help; an unknown id returns None and
            // so adds nothing to the mask.
            switch (id.Trim().ToLower())
            {
                case "file":
                    ret = MenuItems.File;
                    break;

                case "tools":
                    ret = MenuItems.Parameters;
                    break;

                case "language":
                    ret = MenuItems.Language;
                    break;

                case "info":
                    ret = MenuItems.Help;
                    break;

                case "modbus":
                    ret = MenuItems.Modbus;
                    break;

                case "matricial":
                    ret = MenuItems.Matricial;
                    break;
            }

            return ret;
        }

        /// <summary>
        /// Presence depends only on the node existing. The out value is the node's text when
        /// present and null when absent.
        /// </summary>
        private static bool CheckModulePresence(string xPath, out string xmlConfFile)
        {
            xmlConfFile = null;

            if (PropertyParser.ExistNode(xPath))
            {
                xmlConfFile = PropertyParser.GetProperty(xPath);
                return true;
            }

            return false;
        }

        /// <summary>
        /// Returns the boolean attribute of the node, with defValue passed as the fallback.
        /// </summary>
        private static bool CheckModulePresence(string xPath, string attributeName, bool defValue)
        {
            return PropertyParser.GetNodeAttribute(xPath, attributeName, defValue);
        }

        /// <summary>
        /// True only for the BTESU protocol while UseBTEsuWizard33 is still set, so the "btesupm"
        /// configuration gives false.
        /// </summary>
        internal static bool IsBTEsu()
        {
            return (AppAttributes.Protocol == ManagedProtocolProvider.BTESU && AppAttributes.UseBTEsuWizard33);
        }

        /// <summary>
        /// Logs the header once when one is given, then one "File:" line per entry through the
        /// single-argument overload.
        /// </summary>
        internal static void LogBTFileInfoList(List<BTFileInfo> files, string headerDescription)
        {
            if (!String.IsNullOrEmpty(headerDescription))
                LogManager.Log(">>>>>>>>> {0} >>>>>>>>>", headerDescription);
            foreach (BTFileInfo finfo in files)
            {
                LogBTFileInfo(finfo);
            }
        }

        internal static void LogBTFileInfo(BTFileInfo finfoLog, string headerDescription)
        {
            if (!String.IsNullOrEmpty(headerDescription))
                LogManager.Log(">>>>>>>>> {0} >>>>>>>>>", headerDescription);

            // A null entry and a null FullPath are both logged as the text "Null".
            string tmp = finfoLog == null ? "Null" : finfoLog.FullPath == null ? "Null" : finfoLog.FullPath;
            LogManager.Log("File: {0}", tmp);
        }

        internal static void LogBTFileInfo(BTFileInfo finfoLog)
        {
            LogBTFileInfo(finfoLog, null);
        }


        /// <summary>
        /// Takes the parameter tree of the first device in AppHelper.Mdev. When there are no
        /// devices or any step throws, the result is an empty list.
        /// </summary>
        internal static List<GenericTreeItem> GetModbusNodeList()
        {
            List<GenericTreeItem> nodes = new List<GenericTreeItem>();

            try
            {
                ParametersTree deviceParametersTree = AppHelper.Mdev.DeviceInfos.First().DeviceParametersSet;
                nodes = deviceParametersTree.NodesTreeWithCategoriesAndParameters;
            }
            catch
            {
                nodes = new List<GenericTreeItem>();
            }

            return nodes;
        }

        #endregion
    }
}
