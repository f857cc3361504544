/*
 * Turns each plugin entity of the model into a value editor and moves the entity's stored value in
 * and out of that editor. CreatePlugin switches on the entity's plugin type, checks and parses the
 * attributes of its XML node, builds the matching utility and, for some types, sets the entity's
 * PluginUseSetValues flag. InitPluginsUtility walks the plugin entities and calls SetPluginValue
 * for each one. SetPluginValue and GetPluginValue both choose between the list exchange and the
 * XML exchange from that flag, so CreatePlugin has to run for an entity before its value is set or
 * read. Every error CreatePlugin raises reaches the caller as a BTException with a localized
 * message.
 */
using System;
using CalraVia.GUI.Plugins.Common;
using CalraVia.GalviVex.Model;
using CalraVia.GalviVex.Utility;
using CalraVia.GalviVex.Localization;
using CalraVia.Core.Exceptions;
using System.Xml;
using System.Collections;

using CoreAlphaNumPlugin = CalraVia.GUI.CommonComponents.Plugins.AlphaNum;
using CoreContattiPlugin = CalraVia.GUI.CommonComponents.Plugins.Contacts;
using CoreAutomationAddressPlugin = CalraVia.GUI.CommonComponents.Plugins.AutomationAddress;
using CoreCondTimePlugin = CalraVia.GUI.CommonComponents.Plugins.CondTime;
using CoreListOfMultimediaSourcesPlugin = CalraVia.GUI.CommonComponents.Plugins.ListOfMultimediaSources;
using CoreVCTAddressPlugin = CalraVia.GUI.CommonComponents.Plugins.VCTAddress;
using CoreScheduleScenarioPlugin = CalraVia.GUI.CommonComponents.Plugins.ScheduleScenario;
using CoreMultimediaWebSourcesPlugin = CalraVia.GUI.CommonComponents.Plugins.MultimediaWebSources;
using CoreCondDevicePlugin = CalraVia.GUI.CommonComponents.Plugins.CondDevice;
using CoreImprovedScenarioPlugin = CalraVia.GUI.CommonComponents.Plugins.ImprovedScenario;
using CoreMultimediaAddressPlugins = CalraVia.GUI.CommonComponents.Plugins.MultimediaAddress;
using CoreWeekDaysPlugins = CalraVia.GUI.CommonComponents.Plugins.WeekDays;
using CoreIPAddressPlugins = CalraVia.GUI.CommonComponents.Plugins.IPAddress;
using CoreIPAddressRangePlugins = CalraVia.GUI.CommonComponents.Plugins.IPAddressRange;
using CoreGeographicCoordinates = CalraVia.GUI.CommonComponents.Plugins.GeographicCoordinates;
using CoreOpenCommandBlock = CalraVia.GUI.CommonComponents.Plugins.OpenCommandBlock;
using CoreVDESystem = CalraVia.GUI.CommonComponents.Plugins.VDESystem;
using CalraVia.GUI.CommonComponents.Plugins;
using CalraVia.GUI.CommonComponents.Plugins.VDESystem;
using CalraVia.GUI.CommonComponents.Plugins.ListOfMultimediaSources;
using CalraVia.GUI.CommonComponents.Plugins.MultimediaAddress;
using CalraVia.GUI.CommonComponents.Plugins.GeographicCoordinates;
using CalraVia.GUI.CommonComponents.Plugins.HomepageDesign;
using CalraVia.Core.Utils;

namespace CalraVia.GalviVex.Managers
{
    /// <summary>
    /// Builds the value editor for each plugin entity from the attributes of its XML node, and
    /// moves stored values between the entity and its editor.
    /// </summary>
    internal class PluginManager
    {
        /// <summary>
        /// Attribute names shared by several plugin types. Each case reads only the ones it needs,
        /// and whether a given one is mandatory or optional differs from case to case.
        /// </summary>
        private const string COMMON_ISMULTIPLE = "isMultiple";
        private const string COMMON_ISEVOLUTED = "isEvoluted";
        private const string COMMON_ISPOINTTOPOINT = "isPointToPoint";
        private const string COMMON_MODE = "mode";
        private const string COMMON_WIDTH = "width";
        private const string COMMON_HEIGHT = "height";
        private const string COMMON_TITLE = "title";
        private const string COMMON_ID = "id";
        private const string COMMON_CID = "cid";

        /// <summary>
        /// Public, so the addressType name and the false fallback for isEvoluted in the
        /// automation-address case can also be used outside this class.
        /// </summary>
        public const string XML_AUTOMATIONADDRESS_ATTR_ADDRESSTYPE = "addressType";
        public const bool AUTOMATIONADDRESS_DEFAULT_EVOLUTED = false;

        /// <summary>
        /// CondTime format attributes are optional. Their defaults are the string "0" because they
        /// go through Enum.Parse, which turns a numeric string into the enum value 0.
        /// </summary>
        private const string XML_CONDTIME_ATTR_RETURNFORMAT = "returnFormat";
        private const string CONDTIME_DEFAULT_RETURNFORMAT = "0";
        private const string XML_CONDTIME_ATTR_VISUALIZATIONFORMAT = "visualizationFormat";
        private const string CONDTIME_DEFAULT_VISUALIZATIONFORMAT = "0";

        /// <summary>
        /// Attributes of the IP address editor. The two bool defaults are turned into strings with
        /// ToString and parsed back through the same TryParse path as a value read from XML.
        /// </summary>
        private const string XML_IPADDRESS_ATTR_IPTYPE = "ipType";
        private const string XML_IPADDRESS_ATTR_DEFAULTVALUE = "defaultValue";
        private const string XML_IPADDRESS_ATTR_ENABLEDHCP = "enableDHCP";
        private const bool IPADDRESS_ENABLEDHCP_DEFAULT = false;
        private const string XML_IPADDRESS_ATTR_ALLOWEMPTY = "allowEmpty";
        private const bool IPADDRESS_ALLOWEMPTY_DEFAULT = false;

        /// <summary>
        /// Same attribute text as the IP address default value, kept under a separate name for the
        /// range editor.
        /// </summary>
        private const string XML_IPADDRESSRANGE_ATTR_DEFAULTVALUE = "defaultValue";

        /// <summary>
        /// Attributes of the multimedia sources list: irMode and channelMode are mandatory, and
        /// showSourceType is optional.
        /// </summary>
        private const string XML_MULTIMEDIASOURCES_ATTR_CHANNELMODE = "channelMode";
        private const string XML_MULTIMEDIASOURCES_ATTR_IRMODE = "irMode";
        private const string XML_MULTIMEDIASOURCES_SHOWSOURCETYPE = "showSourceType";

        /// <summary>
        /// Attributes of the IP media player case, where confXml, dbPath and sourceType are
        /// mandatory and multipleSelection is optional.
        /// </summary>
        private const string XML_IPMEDIAPLAYER_ATTR_TYPE = "sourceType";
        private const string XML_IPMEDIAPLAYER_ATTR_CONFXML = "confXml";
        private const string XML_IPMEDIAPLAYER_ATTR_DBPATH = "dbPath";
        private const string XML_IPMEDIAPLAYER_ATTR_MULTIPLESELECTION = "multipleSelection";
        private const bool IPMEDIAPLAYER_MULTIPLESELECTION_DEFAULT = false;

        /// <summary>
        /// Attributes of the multimedia address case: systemType and disableEnv are mandatory, and
        /// showDescr and regExp are optional.
        /// </summary>
        private const string XML_MULTIMEDIAADDRESS_ATTR_SYSTEMTYPE = "systemType";
        private const string XML_MULTIMEDIAADDRESS_ATTR_DISABLEENV = "disableEnv";
        private const string XML_MULTIMEDIAADDRESS_ATTR_SHOWDESCR = "showDescr";
        private const bool MULTIMEDIAADDRESS_SHOWDESCR_DEFAULT = false;
        private const string XML_MULTIMEDIAADDRESS_ATTR_REGEXP = "regExp";

        /// <summary>
        /// VDE system extras: maxNumber falls back to 1 when absent, and ifGeneral is passed to the
        /// editor as a plain string.
        /// </summary>
        private const string VDE_SYSTEM_MAX_NUMBER = "maxNumber";
        private const int VDE_SYSTEM_MAX_NUMBER_DEFAULT = 1;
        private const string VDE_SYSTEM_IFGENERAL = "ifGeneral";

        /// <summary>
        /// PTarget is required by the alphanumeric case, and the PI names are the attributes a
        /// contacts node must carry.
        /// </summary>
        public const string XML_P_OBJETIVO = "PTarget";
        public const string P_UID = "PI1";
        public const string P_callLength = "PI3";
        public const string P_lockcode = "PI4";
        public const string P_callMode = "PI5";
        public const string P_strucstring = "PI6";
        public const string P_numUs = "PI7";
        public const string P_contacto = "PI8";
        public const string P_prinsec = "PI9";

        /// <summary>
        /// Returns the editor utility for the entity's plugin type. Every failure reaches the
        /// caller as a BTException: attribute errors keep their own message, and any other
        /// exception becomes "err.PluginNodeNotValid".
        /// </summary>
        static internal PluginManagerBase CreatePlugin(ModelEntity p)
        {
            // Language, text-id and log-level settings are read once per call and handed to
            // whichever utility the switch builds, so a later change to them affects only editors
            // created afterwards.
            string langCode = GalviVexUtility.LangCode;
            bool textId = GalviVexUtility.TextId;
            int logLevel = GalviVexUtility.LogLevel;
            bool isEvoluted, isPointToPoint, isMultiple, allowEmpty;
            int width, height;
            // strvalue0 and strvalue1 carry case-specific strings, such as id and cid, the IP
            // default value, or ifGeneral, depending on which case runs.
            string title, strvalue0, strvalue1, attrValue, attrName;
            // Each case either assigns this or throws, and the default case throws, so a normal
            // return never hands back null.
            PluginsUtility theUtility = null;
            try
            {
                // Each case checks its mandatory attributes before constructing the utility, so a
                // node that is missing one produces no editor at all.
                switch (p.PluginType)
                {
                    case PluginType.AlphaNum:
                        attrName = XML_P_OBJETIVO;
                        // The value is read only to make "PTarget" required; the alphanumeric
                        // editor is built without it.
                        attrValue =  CheckPluginMandatoryAttribute(p.PluginNode, attrName, p.PluginType);
                        // This utility and the contacts one are built without a log level, unlike
                        // most of the utilities below.
                        theUtility = new CoreAlphaNumPlugin.AlphaNumUtility(langCode, textId);
                        break;
                    case PluginType.Contactos:
                        // Contacts need all eight PI attributes present. Their values are not read
                        // here, and the first missing one stops the check.
                        CheckPluginMandatoryAttribute(p.PluginNode, P_UID, p.PluginType);
                        CheckPluginMandatoryAttribute(p.PluginNode, P_callLength, p.PluginType);
                        CheckPluginMandatoryAttribute(p.PluginNode, P_lockcode, p.PluginType);
                        CheckPluginMandatoryAttribute(p.PluginNode, P_callMode, p.PluginType);
                        CheckPluginMandatoryAttribute(p.PluginNode, P_strucstring, p.PluginType);
                        CheckPluginMandatoryAttribute(p.PluginNode, P_numUs, p.PluginType);
                        CheckPluginMandatoryAttribute(p.PluginNode, P_contacto, p.PluginType);
                        CheckPluginMandatoryAttribute(p.PluginNode, P_prinsec, p.PluginType);

                        theUtility = new CoreContattiPlugin.ContactosUtility(langCode, textId);
                        break;
                    // Attributes are read in the order addressType, isMultiple, isPointToPoint, so
                    // a node with several problems reports only the first of them.
                    case PluginType.AutomationAddress:
                        attrName = XML_AUTOMATIONADDRESS_ATTR_ADDRESSTYPE;
                        attrValue = CheckPluginMandatoryAttribute(p.PluginNode, attrName, p.PluginType);
                        // Declared outside the try because the catch always throws, which lets the
                        // compiler treat aType as assigned after the block.
                        CoreAutomationAddressPlugin.AddressType aType;
                        try
                        {
                            // Enum.Parse matches names and also accepts numeric strings, so "2"
                            // succeeds even if no member has that value. Unknown names throw, and
                            // that is turned into the localized invalid-value error.
                            aType = (CoreAutomationAddressPlugin.AddressType)Enum.Parse(typeof(CoreAutomationAddressPlugin.AddressType), attrValue);
                        }
                        catch
                        {
                            // The localized template receives the raw value first and the
                            // attribute name second.
                            throw new BTException(string.Format(Localize.GetString("err.Plugin.PluginAttributeValueNotValid"), attrValue, attrName));
                        }
                        // attrName is updated before every read so that the error message names
                        // the attribute that actually failed.
                        attrName = COMMON_ISMULTIPLE;
                        // isMultiple is mandatory here, and below it also decides how the value is
                        // exchanged with the editor.
                        attrValue = CheckPluginMandatoryAttribute(p.PluginNode, attrName, p.PluginType);
                        // bool.TryParse accepts only the words true and false, so a value such as
                        // "1" or "yes" fails here and the error names isMultiple.
                        if (!bool.TryParse(attrValue, out isMultiple))
                        {
                            throw new BTException(string.Format(Localize.GetString("err.Plugin.PluginAttributeValueNotValid"), attrValue, attrName));
                        }
                        attrName = COMMON_ISPOINTTOPOINT;
                        attrValue = CheckPluginMandatoryAttribute(p.PluginNode, attrName, p.PluginType);
                        if (!bool.TryParse(attrValue, out isPointToPoint))
                        {
                            throw new BTException(string.Format(Localize.GetString("err.Plugin.PluginAttributeValueNotValid"), attrValue, attrName));
                        }
                        // isEvoluted is optional here and defaults to false, unlike VDESystem,
                        // where it is mandatory.
                        isEvoluted = XmlPropertiesFileParser.GetAttributeValueFromXMLNode(p.PluginNode, COMMON_ISEVOLUTED, AUTOMATIONADDRESS_DEFAULT_EVOLUTED);

                        // A single-address editor exchanges its value through SetValues/GetValues.
                        // A multiple-address editor keeps the default XML exchange.
                        if(!isMultiple)
                        {
                            // This method only ever sets the flag to true. When isMultiple is
                            // true, the flag keeps whatever value the entity already had.
                            p.PluginUseSetValues = true;
                        }

                        // The three flags are passed in the order isPointToPoint, isMultiple,
                        // isEvoluted, which is not the order in which they were read.
                        theUtility = new CoreAutomationAddressPlugin.AutomationAddressUtility(langCode, textId, logLevel, aType, isPointToPoint, isMultiple, isEvoluted);
                        break;
                    // The braces scope condTimeMode and the format locals to this case.
                    case PluginType.CondTime:
                        {
                            // mode is the only mandatory CondTime attribute and is parsed before
                            // the optional formats, so a bad mode is reported with its own
                            // attribute name.
                            attrName = COMMON_MODE;
                            attrValue = CheckPluginMandatoryAttribute(p.PluginNode, attrName, p.PluginType);
                            CoreCondTimePlugin.Mode condTimeMode;
                            try
                            {
                                condTimeMode = (CoreCondTimePlugin.Mode)Enum.Parse(typeof(CoreCondTimePlugin.Mode), attrValue);
                            }
                            catch
                            {
                                throw new BTException(string.Format(Localize.GetString("err.Plugin.PluginAttributeValueNotValid"), attrValue, attrName));
                            }
                            // Missing format attributes fall back to "0". An unparsable value is
                            // not caught locally, so the outer handler reports it as
                            // "err.PluginNodeNotValid" and not as an invalid attribute.
                            string visFormat = p.PluginNode.Attributes[XML_CONDTIME_ATTR_VISUALIZATIONFORMAT] == null ? CONDTIME_DEFAULT_VISUALIZATIONFORMAT : p.PluginNode.Attributes[XML_CONDTIME_ATTR_VISUALIZATIONFORMAT].Value;
                            CoreCondTimePlugin.CondTimeVisualizationFormat condTimeVisFormat = (CoreCondTimePlugin.CondTimeVisualizationFormat)Enum.Parse(typeof(CoreCondTimePlugin.CondTimeVisualizationFormat), visFormat);

                            string retFormat = p.PluginNode.Attributes[XML_CONDTIME_ATTR_RETURNFORMAT] == null ? CONDTIME_DEFAULT_RETURNFORMAT : p.PluginNode.Attributes[XML_CONDTIME_ATTR_RETURNFORMAT].Value;
                            // Example: returnFormat="2" parses to enum value 2. A name the enum
                            // does not declare throws and ends as the generic node error.
                            CoreCondTimePlugin.CondTimeReturnFormat condTimeRetFormat = (CoreCondTimePlugin.CondTimeReturnFormat)Enum.Parse(typeof(CoreCondTimePlugin.CondTimeReturnFormat), retFormat);

                            // The mandatory mode is passed last, after the two format values.
                            theUtility = new CoreCondTimePlugin.CondTimeUtility(langCode, textId, logLevel, condTimeVisFormat, condTimeRetFormat, condTimeMode);
                        }
                        break;
                    // The booleans and the channel mode are checked in the order irMode,
                    // channelMode, and the optional showSourceType is read last.
                    case PluginType.MultimediaSources:
                        {
                            attrName = XML_MULTIMEDIASOURCES_ATTR_IRMODE;
                            attrValue = CheckPluginMandatoryAttribute(p.PluginNode, attrName, p.PluginType);
                            bool irMode;
                            if (!bool.TryParse(attrValue, out irMode))
                            {
                                throw new BTException(string.Format(Localize.GetString("err.Plugin.PluginAttributeValueNotValid"), attrValue, attrName));
                            }
                            attrName = XML_MULTIMEDIASOURCES_ATTR_CHANNELMODE;
                            attrValue = CheckPluginMandatoryAttribute(p.PluginNode, attrName, p.PluginType);
                            CoreListOfMultimediaSourcesPlugin.ListOfMultimediaSourcesUtility.ChannelMode chMode;
                            try
                            {
                                chMode = (CoreListOfMultimediaSourcesPlugin.ListOfMultimediaSourcesUtility.ChannelMode)Enum.Parse(typeof(CoreListOfMultimediaSourcesPlugin.ListOfMultimediaSourcesUtility.ChannelMode), attrValue);
                            }
                            catch
                            {
                                throw new BTException(string.Format(Localize.GetString("err.Plugin.PluginAttributeValueNotValid"), attrValue, attrName));
                            }

                            attrName = XML_MULTIMEDIASOURCES_SHOWSOURCETYPE;
                            // showSourceType defaults to true when the attribute is absent.
                            bool showSourceType = XmlPropertiesFileParser.GetAttributeValueFromXMLNode(p.PluginNode, attrName, true);

                            // The flags reach the constructor in the same order they were read:
                            // irMode, channel mode, showSourceType.
                            theUtility = new CoreListOfMultimediaSourcesPlugin.ListOfMultimediaSourcesUtility(langCode, textId, logLevel, irMode, chMode, showSourceType);
                        }
                        break;
                    // The VCT address, schedule scenario, improved scenario, week days and
                    // homepage design cases read no attributes, so they never touch PluginNode.
                    case PluginType.VCTAddress:
                        theUtility = new CoreVCTAddressPlugin.VCTAddressUtility(langCode, textId, logLevel);
                        break;
                    case PluginType.ScheduleScenario:
                        theUtility = new CoreScheduleScenarioPlugin.ScheduleScenarioUtility(langCode, textId, logLevel);
                        break;
                    // The braces scope confXml, dbPath, mType and multipleSelection to this case.
                    case PluginType.IPMediaPlayer:
                        {
                            attrName = XML_IPMEDIAPLAYER_ATTR_CONFXML;
                            // confXml and dbPath only have to be present. Their text, even an
                            // empty one, is passed on without any check.
                            string confXml = CheckPluginMandatoryAttribute(p.PluginNode, attrName, p.PluginType);

                            attrName = XML_IPMEDIAPLAYER_ATTR_DBPATH;
                            string dbPath = CheckPluginMandatoryAttribute(p.PluginNode, attrName, p.PluginType);

                            // sourceType is the last mandatory attribute checked. It is parsed
                            // into the multimedia web sources plugin type, which is a different
                            // enum from the entity's PluginType.
                            attrName = XML_IPMEDIAPLAYER_ATTR_TYPE;
                            attrValue = CheckPluginMandatoryAttribute(p.PluginNode, attrName, p.PluginType);
                            CoreMultimediaWebSourcesPlugin.PluginType mType;
                            try
                            {
                                mType = (CoreMultimediaWebSourcesPlugin.PluginType)Enum.Parse(typeof(CoreMultimediaWebSourcesPlugin.PluginType), attrValue);
                            }
                            catch
                            {
                                throw new BTException(string.Format(Localize.GetString("err.Plugin.PluginAttributeValueNotValid"), attrValue, attrName));
                            }

                            // An absent attribute means false. A present but non-boolean value
                            // makes Boolean.Parse throw, and that surfaces as
                            // "err.PluginNodeNotValid".
                            bool multipleSelection = p.PluginNode.Attributes[XML_IPMEDIAPLAYER_ATTR_MULTIPLESELECTION] != null && Boolean.Parse(p.PluginNode.Attributes[XML_IPMEDIAPLAYER_ATTR_MULTIPLESELECTION].Value);

                            // This constructor takes no textId, unlike the other utilities.
                            theUtility = new CoreMultimediaWebSourcesPlugin.MMWebSourcesUtility(langCode, logLevel, confXml, dbPath, mType, multipleSelection);
                        }
                        break;
                    // For condition devices isEvoluted is mandatory and must parse as a boolean,
                    // so a node without it gets no editor.
                    case PluginType.CondDevice:
                        attrName = COMMON_ISEVOLUTED;
                        attrValue = CheckPluginMandatoryAttribute(p.PluginNode, attrName, p.PluginType);
                        bool evol;
                        if (!bool.TryParse(attrValue, out evol))
                        {
                            throw new BTException(string.Format(Localize.GetString("err.Plugin.PluginAttributeValueNotValid"), attrValue, attrName));
                        }
                        theUtility = new CoreCondDevicePlugin.CondDeviceUtility(langCode, textId, logLevel, evol);
                        break;
                    case PluginType.ImprovedScenario:
                        theUtility = new CoreImprovedScenarioPlugin.ImprovedScenarioUtility(langCode, textId, logLevel);
                        break;
                    // Mandatory attributes are checked in the order systemType, isPointToPoint,
                    // isMultiple, disableEnv, and everything read after them is optional.
                    case PluginType.MultimediaAddress:
                        attrName = XML_MULTIMEDIAADDRESS_ATTR_SYSTEMTYPE;
                        attrValue = CheckPluginMandatoryAttribute(p.PluginNode, attrName, p.PluginType);
                        CoreMultimediaAddressPlugins.SystemTypes systemType;
                        try
                        {
                            systemType = (CoreMultimediaAddressPlugins.SystemTypes)Enum.Parse(typeof(CoreMultimediaAddressPlugins.SystemTypes), attrValue);
                        }
                        catch
                        {
                            throw new BTException(string.Format(Localize.GetString("err.Plugin.PluginAttributeValueNotValid"), attrValue, attrName));
                        }
                        attrName = COMMON_ISPOINTTOPOINT;
                        attrValue = CheckPluginMandatoryAttribute(p.PluginNode, attrName, p.PluginType);
                        if (!bool.TryParse(attrValue, out isPointToPoint))
                        {
                            throw new BTException(string.Format(Localize.GetString("err.Plugin.PluginAttributeValueNotValid"), attrValue, attrName));
                        }
                        attrName = COMMON_ISMULTIPLE;
                        attrValue = CheckPluginMandatoryAttribute(p.PluginNode, attrName, p.PluginType);
                        if (!bool.TryParse(attrValue, out isMultiple))
                        {
                            throw new BTException(string.Format(Localize.GetString("err.Plugin.PluginAttributeValueNotValid"), attrValue, attrName));
                        }
                        // disableEnv is parsed with Boolean.TryParse, which is the same method as
                        // bool.TryParse, so it accepts the same words.
                        attrName = XML_MULTIMEDIAADDRESS_ATTR_DISABLEENV;
                        attrValue = CheckPluginMandatoryAttribute(p.PluginNode, attrName, p.PluginType);
                        bool disableEnv;
                        if (!Boolean.TryParse(attrValue, out disableEnv))
                        {
                            throw new BTException(string.Format(Localize.GetString("err.Plugin.PluginAttributeValueNotValid"), attrValue, attrName));
                        }
                        // -1 is passed on when width or height is absent.
                        width = XmlPropertiesFileParser.GetAttributeValueFromXMLNode(p.PluginNode, COMMON_WIDTH, -1);
                        height = XmlPropertiesFileParser.GetAttributeValueFromXMLNode(p.PluginNode, COMMON_HEIGHT, -1);
                        title = XmlPropertiesFileParser.GetAttributeValueFromXMLNode(p.PluginNode, COMMON_TITLE, (string)null);
                        // The title attribute holds a localization key and is resolved before use.
                        // A missing or empty title stays as it is.
                        if (!String.IsNullOrEmpty(title)) title = Localize.GetString(title);
                        // showDescr falls back to false when the attribute is absent.
                        bool showDescr = XmlPropertiesFileParser.GetAttributeValueFromXMLNode(p.PluginNode, XML_MULTIMEDIAADDRESS_ATTR_SHOWDESCR, false);
                        // regExp is handed over as written, or as null when absent. It is neither
                        // compiled nor checked here.
                        string regExp = XmlPropertiesFileParser.GetAttributeValueFromXMLNode(p.PluginNode, XML_MULTIMEDIAADDRESS_ATTR_REGEXP, (string)null);
                        // id and cid default to null rather than to an empty string, so the editor
                        // can tell an absent value from an empty one.
                        strvalue0 = XmlPropertiesFileParser.GetAttributeValueFromXMLNode(p.PluginNode, COMMON_ID, (string)null);
                        strvalue1 = XmlPropertiesFileParser.GetAttributeValueFromXMLNode(p.PluginNode, COMMON_CID, (string)null);
                        // The id and cid values are passed in reverse order: cid (strvalue1) comes
                        // before id (strvalue0).
                        theUtility = new CoreMultimediaAddressPlugins.MultimediaAddressUtility(langCode, textId, logLevel, systemType, isPointToPoint, 
                                                                                                isMultiple, disableEnv, width, height, title, showDescr, 
                                                                                                regExp, strvalue1, strvalue0);
                        break;
                    case PluginType.WeekDays:
                        theUtility = new CoreWeekDaysPlugins.WeekDaysUtility(langCode, textId, logLevel);
                        break;
                    case PluginType.IPAddress:
                        attrName = XML_IPADDRESS_ATTR_IPTYPE;
                        attrValue = CheckPluginMandatoryAttribute(p.PluginNode, attrName, p.PluginType);
                        int ipType;
                        // ipType must be an integer. Any integer is accepted here.
                        if (!int.TryParse(attrValue, out ipType))
                        {
                            // Example: ipType="4" parses and passes, while "v4" or an empty value
                            // reaches this throw with ipType named in the message.
                            throw new BTException(string.Format(Localize.GetString("err.Plugin.PluginAttributeValueNotValid"), attrValue, attrName));
                        }

                        attrName = XML_IPADDRESS_ATTR_DEFAULTVALUE;
                        // defaultValue is mandatory even though it is only a default.
                        strvalue0 = CheckPluginMandatoryAttribute(p.PluginNode, attrName, p.PluginType);

                        attrName = XML_IPADDRESS_ATTR_ENABLEDHCP;
                        // Optional booleans default to the string form of false ("False").
                        // bool.TryParse is case-insensitive, so any value spelled "true" or
                        // "false" is accepted.
                        attrValue = XmlPropertiesFileParser.GetAttributeValueFromXMLNode(p.PluginNode, attrName, IPADDRESS_ENABLEDHCP_DEFAULT.ToString());
                        bool enableDHCP;
                        if (!bool.TryParse(attrValue, out enableDHCP))
                        {
                            throw new BTException(string.Format(Localize.GetString("err.Plugin.PluginAttributeValueNotValid"), attrValue, attrName));
                        }

                        // allowEmpty follows the same pattern as enableDHCP: absent means "False",
                        // and anything other than a boolean word is rejected.
                        attrName = XML_IPADDRESS_ATTR_ALLOWEMPTY;
                        attrValue = XmlPropertiesFileParser.GetAttributeValueFromXMLNode(p.PluginNode, attrName, IPADDRESS_ALLOWEMPTY_DEFAULT.ToString());
                        if (!bool.TryParse(attrValue, out allowEmpty))
                        {
                            throw new BTException(string.Format(Localize.GetString("err.Plugin.PluginAttributeValueNotValid"), attrValue, attrName));
                        }

                        // IP editors always exchange their value through SetValues/GetValues.
                        p.PluginUseSetValues = true;
                        // The default value string is passed through without any check that it is
                        // a valid IP address.
                        theUtility = new CoreIPAddressPlugins.IPAddressUtility(langCode, textId, logLevel, ipType, strvalue0, enableDHCP, allowEmpty);
                        break;
                    // The range editor needs only its mandatory defaultValue, which is passed on
                    // exactly as read.
                    case PluginType.IPAddressRange:
                        attrName = XML_IPADDRESSRANGE_ATTR_DEFAULTVALUE;
                        strvalue0 = CheckPluginMandatoryAttribute(p.PluginNode, attrName, p.PluginType);

                        // Like the single IP address editor, the range editor exchanges its value
                        // as a one-element list.
                        p.PluginUseSetValues = true;
                        theUtility = new CoreIPAddressRangePlugins.IPAddressRangeUtility(langCode, textId, logLevel, strvalue0);
                        break;
                    case PluginType.GeographicCoordinates:
                        // The attribute name here is a literal rather than one of the constants
                        // above.
                        attrName = "format";
                        // format defaults to 0 when the attribute is absent.
                        attrValue = XmlPropertiesFileParser.GetAttributeValueFromXMLNode(p.PluginNode, attrName, "0");
                        int format;
                        // Example: format="2" gives 2, and format="abc" fails with format named in
                        // the message. Any integer is accepted, including a negative one.
                        if (!Int32.TryParse(attrValue, out format))
                        {
                            throw new BTException(string.Format(Localize.GetString("err.Plugin.PluginAttributeValueNotValid"), attrValue, attrName));
                        }
                        theUtility = new CoreGeographicCoordinates.GeographicCoordinatesUtility(langCode, textId, logLevel, format);
                        break;
                    // isMultiple is mandatory for open command blocks. isEvoluted is read after it
                    // with a string default.
                    case PluginType.OpenCommandBlock:
                        attrName = COMMON_ISMULTIPLE;
                        attrValue = CheckPluginMandatoryAttribute(p.PluginNode, attrName, p.PluginType);
                        if (!bool.TryParse(attrValue, out isMultiple))
                        {
                            throw new BTException(string.Format(Localize.GetString("err.Plugin.PluginAttributeValueNotValid"), attrValue, attrName));
                        }
                        attrName = COMMON_ISEVOLUTED;
                        // Here isEvoluted is optional and defaults to "false", unlike in
                        // VDESystem.
                        attrValue = XmlPropertiesFileParser.GetAttributeValueFromXMLNode(p.PluginNode, attrName, "false");
                        if (!bool.TryParse(attrValue, out isEvoluted))
                        {
                            throw new BTException(string.Format(Localize.GetString("err.Plugin.PluginAttributeValueNotValid"), attrValue, attrName));
                        }
                        theUtility = new CoreOpenCommandBlock.OpenCommandBlockUtility(langCode, textId, logLevel, isMultiple, isEvoluted);
                        break;
                    // VDE system requires mode, isPointToPoint, isMultiple and isEvoluted, checked
                    // in that order, and then reads its optional size, title and ifGeneral.
                    case PluginType.VDESystem:
                        attrName = COMMON_MODE;
                        attrValue = CheckPluginMandatoryAttribute(p.PluginNode, attrName, p.PluginType);
                        // WorkingMode comes from the VDESystem namespace imported at the top, not
                        // through the CoreVDESystem alias.
                        WorkingMode wkMode;
                        try
                        {
                            wkMode = (WorkingMode)Enum.Parse(typeof(WorkingMode), attrValue);
                        }
                        catch
                        {
                            throw new BTException(string.Format(Localize.GetString("err.Plugin.PluginAttributeValueNotValid"), attrValue, attrName));
                        }
                        attrName = COMMON_ISPOINTTOPOINT;
                        attrValue = CheckPluginMandatoryAttribute(p.PluginNode, attrName, p.PluginType);
                        if (!bool.TryParse(attrValue, out isPointToPoint))
                        {
                            throw new BTException(string.Format(Localize.GetString("err.Plugin.PluginAttributeValueNotValid"), attrValue, attrName));
                        }
                        attrName = COMMON_ISMULTIPLE;
                        attrValue = CheckPluginMandatoryAttribute(p.PluginNode, attrName, p.PluginType);
                        if (!bool.TryParse(attrValue, out isMultiple))
                        {
                            throw new BTException(string.Format(Localize.GetString("err.Plugin.PluginAttributeValueNotValid"), attrValue, attrName));
                        }
                        attrName = COMMON_ISEVOLUTED;
                        attrValue = CheckPluginMandatoryAttribute(p.PluginNode, attrName, p.PluginType);
                        if (!bool.TryParse(attrValue, out isEvoluted))
                        {
                            throw new BTException(string.Format(Localize.GetString("err.Plugin.PluginAttributeValueNotValid"), attrValue, attrName));
                        }

                        // maxNumber defaults to 1 when absent. A non-numeric value is handled
                        // inside the parser helper.
                        int maxNumber = XmlPropertiesFileParser.GetAttributeValueFromXMLNode(p.PluginNode, VDE_SYSTEM_MAX_NUMBER, VDE_SYSTEM_MAX_NUMBER_DEFAULT);
                        // An absent width or height becomes -1, as in the multimedia address case.
                        width = XmlPropertiesFileParser.GetAttributeValueFromXMLNode(p.PluginNode, COMMON_WIDTH, -1);
                        height = XmlPropertiesFileParser.GetAttributeValueFromXMLNode(p.PluginNode, COMMON_HEIGHT, -1);
                        title = XmlPropertiesFileParser.GetAttributeValueFromXMLNode(p.PluginNode, COMMON_TITLE, (string)null);
                        // As in the multimedia address case, a non-empty title is looked up as a
                        // localization key before it is passed on.
                        if (!String.IsNullOrEmpty(title)) title = Localize.GetString(title);
                        attrName = VDE_SYSTEM_IFGENERAL;
                        // ifGeneral defaults to an empty string, not null.
                        strvalue0 = XmlPropertiesFileParser.GetAttributeValueFromXMLNode(p.PluginNode, attrName, String.Empty);

                        // maxNumber is passed between isMultiple and isEvoluted, and ifGeneral
                        // comes last.
                        theUtility = new CoreVDESystem.VDESystemUtility(langCode, textId, logLevel, wkMode, isPointToPoint, isMultiple, maxNumber,
                                                                        isEvoluted, width, height, title, strvalue0);
                        break;
                    // HomepageDesignUtility is named through its imported namespace and needs no
                    // attributes.
                    case PluginType.HomepageDesign:
                        theUtility = new HomepageDesignUtility(langCode, textId, logLevel);
                        break;
                    // A plugin type without a case is rejected rather than returning null.
                    default:
                        throw new BTException(Localize.GetString("err.PluginNotValid"));
                }
            }
            catch (Exception ex)
            {
                // Rethrowing keeps the specific attribute message and its stack; only unexpected
                // exceptions are replaced by the generic node error.
                if (ex is BTException)
                    throw;
                // The original exception is dropped here, so the message names neither the
                // attribute nor the cause. For example, a null PluginNode in a case that reads
                // attributes ends up here.
                throw new BTException(Localize.GetString("err.PluginNodeNotValid"));
            }
            return theUtility;
        }

        /// <summary>
        /// Throws if the attribute is absent, otherwise returns its raw value, which may be empty.
        /// Parsing and validating that value is left to the caller.
        /// </summary>
        private static string CheckPluginMandatoryAttribute(XmlNode theNode, string attributeName, PluginType ptype)
        {
            // The attribute lookup by name is case-sensitive, so isMultiple written as IsMultiple
            // counts as missing and raises the mandatory error.
            if (theNode.Attributes[attributeName] == null)
                throw new BTException(string.Format(Localize.GetString("err.Plugin.PluginAttributeMandatory"), attributeName, ptype.ToString()));

            // A present but empty attribute returns an empty string. Callers that parse booleans,
            // integers or enums then reject it as an invalid value.
            return theNode.Attributes[attributeName].Value;
        }

        /// <summary>
        /// Pushes each plugin entity's stored value into its editor. It relies on CreatePlugin
        /// having already set PluginUseSetValues.
        /// </summary>
        internal static void InitPluginsUtility(Entities model)
        {
            // Each plugin entity is handled in turn. One whose editor has not been created yet is
            // skipped by SetPluginValue, and an exception from any editor stops the loop.
            model.GetEntities(ModelEntityType.Plugin).ForEach(delegate(ModelEntity p)
            {
                SetPluginValue(p);
            });
        }

        /// <summary>
        /// Entities without an editor are skipped. The value goes through SetValues as a
        /// one-element list, or through SetXmlData, depending on the flag set in CreatePlugin.
        /// </summary>
        internal static void SetPluginValue(ModelEntity ntt)
        {
            if (ntt.Plugin == null)
                return;
            if (ntt.PluginUseSetValues)
            {
                // The value travels as element 0 of a one-element list, which is the same slot
                // GetPluginValue reads back.
                ArrayList args = new ArrayList();
                args.Add(ntt.Value);
                ntt.Plugin.SetValues(args);
            }
            else
                ntt.Plugin.SetXmlData(ntt.Value);
        }
        /// <summary>
        /// Mirror of SetPluginValue: reads element 0 of GetValues, or the XML data. Unlike the
        /// setter, it does not check for a null Plugin.
        /// </summary>
        internal static string GetPluginValue(ModelEntity ntt)
        {
            // The flag is read as CreatePlugin left it, so reading goes through the same exchange
            // that was used to set the value.
            if (ntt.PluginUseSetValues)
            {
                ArrayList res = ntt.Plugin.GetValues();
                // Element 0 is cast to string. An empty list throws ArgumentOutOfRangeException, a
                // non-string element throws InvalidCastException, and a null element comes back as
                // null.
                return (string)res[0];
            }
            else
                return ntt.Plugin.GetXmlData();
        }
    }
}
