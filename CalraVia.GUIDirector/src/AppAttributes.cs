/*
 * Holds process-wide settings in static fields that the rest of the application reads and
 * overwrites at run time. These include the application version and branding, device and USB
 * identifiers, file names, feature flags, protocol and BabelFish style, extra-file rules and the
 * XPath locations of project elements. The static constructor seeds the version from
 * Application.ProductVersion. SetApplicationVersion and the SoftwareFriendlyName setter rebuild
 * the versioned software name from the current version, and BabelFishManagerFactory reads Language
 * and ProjectNamePath from here.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using CalraVia.GUIMasterCommon;
using CalraVia.Core.Exceptions;
using CalraVia.Protocol.ProtocolManager.Parameters;
using CalraVia.Protocol.ProtocolManager.Model;
using CalraVia.Core;
using calravia.common.babelfishreader.core;
using CalraVia.GUIDirector.Localization;
using System.Drawing;
using CalraVia.Core.FileManagement;
using calravia.BtESUWizard.parameters;
using CalraVia.GUIDirector.BabelFishDataImport;
using CalraVia.GUIDirector.Protocol.ProtocolInfos;
using CalraVia.GUIDirector.Properties;

namespace CalraVia.GUIDirector
{
    /// <summary>
    /// Has no instance members, so all state is shared across the process; nothing here
    /// synchronizes access to it.
    /// </summary>
    class AppAttributes
    {
        private static System.Version _ver;

        #region Application constants
        

        /// <summary>
        /// Starts empty and is exposed as a mutable public list, so any caller can add or remove
        /// entries.
        /// </summary>
        public static List<string> DependentModulesLocation = new List<string>();

        internal const string AppResourcesDllName = "appResources.dll";
        internal const string AppParamsDllName = "AppParams.dll";
        internal const string AppParamsXmlName = "appParams.xml";
        internal const string IniFileName = "app.ini";

        private static string _brand = "CalraVia";
        private static string _link = "www.calravia.com";
        private static string _softwareFriendlyName = "GuiDirector";
        private static string _softwareNameWithVersion = "";

        private const string CreatorSwName_XPath_Default = "configurator/creator_sw/name";
        private const string CreatorSwVerSW_XPath_Default = "configurator/creator_sw/ver_sw"; 

        
        // for INIT module request 
        private static string _deviceID = "3465";
        /// <summary>
        /// Holds one entry with two semicolon-separated parts; UsbVidsPids returns this same array,
        /// so callers can change its elements in place.
        /// </summary>
        private static string[] _usbVidsPids = { "1DA4;0003" };

        internal static string ProjectFileExtension = "*.prj";
        internal static string DefaultProjectFileName = "project.prj";
        private const string DEVICELANG_XPATH_DEFAULT = "configurator/setup/device/lang";
        private const string TIMEZONE_XPATH_DEFAULT = "configurator/setup/clock/timezone";
        private const string PROJECT_NAME_XPATH_DEFAULT = "configurator/setup/projectName";
        private const string PROJECTPARAM_NAME_XPATH_DEFAULT = "configurator/setup/projectName";
        private const string PROJECTADDRESSBOOK_NAME_XPATH_DEFAULT = "Addressbook/Name";
        private const string PROJECTPARAM_UID_XPATH_DEFAULT = "projectXML/cfgSCS/UID";
        private const string PROJECTADDRESSBOOK_UID_XPATH_DEFAULT = "Addressbook/UID";
        private const string PROJECTPLANTTYPE_XPATH_DEFAULT = "Addressbook/HouseTyp";
        private const string PROJECTCALLINGMODE_XPATH_DEFAULT = "Addressbook/CallingCode/Mode";

        // For GUIDirector/GUIMaster I.F.
        private static int _managedFirmwareVersion = 1;
        /// <summary>
        /// Width 604 and height 515 in pixels, shared by dialogs that use the standard size.
        /// </summary>
        public static readonly Size DialogStandardSize = new Size(604, 515);

        internal static string ProjectPassword = "calravia";

        #endregion

        #region GUIDirector/GUIMaster constants
        /// <summary>
        /// Application.ProductVersion must parse as a Version once its build metadata ("+...") is
        /// left out, or the type initializer fails.
        /// SoftwareNameWithVersion stays empty until SetApplicationVersion or the
        /// SoftwareFriendlyName setter runs.
        /// </summary>
        static AppAttributes()
        {
            // For example, a ProductVersion of "2.5.1+a1b2" splits to "2.5.1" and yields Version
            // 2.5.1.
            _ver = new System.Version(Application.ProductVersion.Split('+')[0]);
        }

        public static string Brand
        {
            get { return _brand; }
            set { _brand = value; }
        }

        public static string Link
        {
            get { return _link; }
            set { _link = value; }
        }

        public static int CfgInitializer { get; set; }

        public static string AppContext { get; set; }
        #endregion

        #region Version management


        /// <summary>
        /// Each argument must parse as an Int32, or Int32.Parse throws; negative values make the
        /// Version constructor throw. For example, "3", "7", "12" gives 3.7.12 with no revision,
        /// and SoftwareNameWithVersion then becomes "GuiDirector_0307" under the default friendly
        /// name.
        /// </summary>
        public static void SetApplicationVersion(string v, string r, string b)
        {
            _ver = new System.Version(Int32.Parse(v), Int32.Parse(r), Int32.Parse(b));
            RecalculateSwNameAndVersion();
        }

        public static System.Version GetApplicationVersion()
        {
            return _ver;
        }

        public static string GetApplicationVersionToStr()
        {
            return string.Format("{0}.{1}.{2}", _ver.Major.ToString(), _ver.Minor.ToString(), _ver.Build.ToString());
        }

        public static string SoftwareFriendlyName
        {
            get { return _softwareFriendlyName; }
            set
            {
                _softwareFriendlyName = value;
                RecalculateSwNameAndVersion();
            }
        }

        /// <summary>
        /// Uses only Major and Minor, each padded on the left to two digits. Version 3.7 gives
        /// "GuiDirector_0307". PadLeft never truncates, so Major 12 with Minor 105 gives
        /// "GuiDirector_12105". Build and Revision are ignored, so a build-only change keeps the
        /// same name.
        /// </summary>
        private static void RecalculateSwNameAndVersion()
        {
            _softwareNameWithVersion = string.Format(
                "{0}_{1}{2}",
                _softwareFriendlyName,
                _ver.Major.ToString().PadLeft(2, '0'),
                _ver.Minor.ToString().PadLeft(2, '0')
                );
        }

        /// <summary>
        /// Read-only; changing Brand, Link or DeviceID does not affect it.
        /// </summary>
        public static string SoftwareNameWithVersion
        {
            get { return _softwareNameWithVersion; }
        }

        public static string DeviceID
        {
            get { return _deviceID; }
            set { _deviceID = value; }
        }

        public static string[] UsbVidsPids
        {
            get { return _usbVidsPids; }
            set { _usbVidsPids = value; }
        }

        public static int ManagedFirmwareVersion
        {
            get { return _managedFirmwareVersion; }
            set { _managedFirmwareVersion = value; }
        }
        #endregion

        #region application variables
        /// <summary>
        /// Defaults to false until set at run time.
        /// </summary>
        internal static bool TextID;

        /// <summary>
        /// Both the field and the Language property are visible inside the assembly. The value is
        /// null until assigned, and BabelFishManagerFactory passes it to each new BabelFish reader.
        /// </summary>
        internal static string _language;
        internal static string Language
        {
            get { return _language; }
            set { _language = value; }
        }

        private static string _extraPwd = "btxtrpsw";

        public static string ExtraPwd
        {
            get { return _extraPwd; }
            set { _extraPwd = value; }
        }

        private static string _deviceLang = string.Empty;
        public static string DeviceLang
        {
            get { return _deviceLang; }
            set { _deviceLang = value; }
        }

        private static string _timeZone = string.Empty;

        public static string TimeZone
        {
            get { return _timeZone; }
            set { _timeZone = value; }
        }

        /// <summary>
        /// The getter returns the stored instance, so callers can add expressions without the
        /// setter; the setter replaces the whole list.
        /// </summary>
        private static List<string> _localizatorRegExps = new List<string>();

        public static List<string> LocalizatorRegExps
        {
            get { return _localizatorRegExps; }
            set { _localizatorRegExps = value; }
        }        

        private static string _languageGroup = string.Empty;

        public static string LanguageGroup
        {
            get { return _languageGroup; }
            set { _languageGroup = value; }
        }        
        
        #endregion

        #region working with files
        private static bool _manageProjectFile = true; // Indica se il prj, qualora presente nel dispositivo, va modificato affinche' compaiano i parametri del dispositivo anch'esso.

        public static bool ManageProjectFile
        {
            get { return _manageProjectFile; }
            set { _manageProjectFile = value; }
        }

        /// <summary>
        /// Null until assigned; the same holds for _prj2confFileName.
        /// </summary>
        private static string _conf2prjFileName;

        public static string Conf2prjFileName
        {
            get { return _conf2prjFileName; }
            set { _conf2prjFileName = value; }
        }

        private static string _prj2confFileName;

        public static string Prj2confFileName
        {
            get { return _prj2confFileName; }
            set { _prj2confFileName = value; }
        }
        #endregion

        #region GUIMaster/GUIDirector Interface constants initialized at run-time
        /*
         * Control IF interface constants, known at run-time: their values shall be set at init time    
         */
        internal static CalraVia.GUIMasterCommon.GuiMasterVisualMode
            VisualMode = CalraVia.GUIMasterCommon.GuiMasterVisualMode.None;
        #endregion

        #region ConfGenerate plus
        /// <summary>
        /// Starts as NotSpecified; IsStartProtocolCommunicationNeeded is true only while this
        /// equals CONTROLIF.
        /// </summary>
        internal static CalraVia.Protocol.ProtocolManager.Model.ManagedProtocolProvider Protocol = CalraVia.Protocol.ProtocolManager.Model.ManagedProtocolProvider.NotSpecified;
        internal static bool UseBTEsuWizard33 = true;
        /// <summary>
        /// Null until assigned, so readers must check before use.
        /// </summary>
        internal static CalraVia.GUIDirector.Protocol.ProtocolInfos.ProtocolInfos ProtocolInformations = null;
        internal static bool ValidityManagerPresent = false;
        internal static bool LocalizerPresent = false;
        internal static bool SdcPresent = false;
        internal static bool MatricialDigitalMode = false;
        static internal string SdcXmlFileName = null;
        internal static bool SvmPresent = false;

        /// <summary>
        /// BabelFishManagerFactory.GetBabelFishManager returns a manager only for MH200N and
        /// BMNE500 and returns null for any other style, Unknown included.
        /// </summary>
        internal static BabelFishDataImport.BabelFishStyle BabelFishManagerStyle = BabelFishDataImport.BabelFishStyle.Unknown;
        static internal string SvmXmlFileName;
        internal static bool IsStartProtocolCommunicationNeeded
        {
            get
            {
                return AppAttributes.Protocol == ManagedProtocolProvider.CONTROLIF;
            }
        }

        /*
         * Here we store available menuItems: used by the app towards ConfGenLight, in order for ConfGenLight
         * to handle its own menuItems
         */ 
        internal static MenuItems ActiveMenuItems;

        #endregion

        #region ExtraFiles

        /// <summary>
        /// These five lists have no initializer and stay null until assigned. The Rx and Tx lists
        /// use the ProtocolManager ExtraFileRule type, while the BTEsuWizard lists use the
        /// same-named type from the wizard parameters namespace.
        /// </summary>
        internal static List<CalraVia.Protocol.ProtocolManager.Parameters.ExtraFileRule> ExtraRulesRx;
        internal static List<CalraVia.Protocol.ProtocolManager.Parameters.ExtraFileRule> ExtraRulesTx;
        internal static List<CalraVia.Core.FileManagement.BTFileInfo> ExtraFilesForUpload;
        internal static List<calravia.BtESUWizard.parameters.ExtraFileRule> ExtraRulesBTEsuWizardTx;
        internal static List<calravia.BtESUWizard.parameters.ExtraFileRule> ExtraRulesBTEsuWizardRx;

        #endregion

        #region Localizator

        /// <summary>
        /// Defaults to Nothing, and user confirmation defaults to off.
        /// </summary>
        internal static OnChangeLanguageAction ChangeLanguageAction = OnChangeLanguageAction.Nothing;

        internal static bool ChangeLanguageRequireUserConfirmation = false;

        #endregion

        #region XML project element path

        /// <summary>
        /// Each path starts from its default constant and can be replaced at run time. The factory
        /// passes ProjectNamePath to every BabelFish manager as the tag for the project name.
        /// </summary>
        internal static string TimeZonePath = TIMEZONE_XPATH_DEFAULT;

        internal static string DeviceLangPath = DEVICELANG_XPATH_DEFAULT;

        internal static string ProjectNamePath = PROJECT_NAME_XPATH_DEFAULT;

        /// <summary>
        /// Starts with the same XPath as ProjectNamePath, but the two can be changed independently.
        /// </summary>
        internal static string ProjectParameterNamePath = PROJECTPARAM_NAME_XPATH_DEFAULT;

        internal static string ProjectAddressBookNamePath = PROJECTADDRESSBOOK_NAME_XPATH_DEFAULT;

        internal static string ProjectParameterUIDPath = PROJECTPARAM_UID_XPATH_DEFAULT;

        internal static string ProjectAddressBookUIDPath = PROJECTADDRESSBOOK_UID_XPATH_DEFAULT;

        internal static string ProjectPlantTypePath = PROJECTPLANTTYPE_XPATH_DEFAULT;

        internal static string ProjectCallingModePath = PROJECTCALLINGMODE_XPATH_DEFAULT;

        /// <summary>
        /// These two paths point under configurator/creator_sw, one to its name element and one to
        /// its ver_sw element.
        /// </summary>
        internal static string CreatorSwNamePath = CreatorSwName_XPath_Default;

        internal static string CreatorSwVerSwPath = CreatorSwVerSW_XPath_Default;

        #endregion

        #region BMNE_500 Device Name
        /// <summary>
        /// Empty until assigned.
        /// </summary>
        static internal string DeviceName = string.Empty;
        #endregion
    }
}
