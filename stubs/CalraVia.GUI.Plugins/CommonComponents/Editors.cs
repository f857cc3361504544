// Stand-in for the product's plug-in editor library (CalraVia.GUI.Plugins): the editor classes the
// parameter grid builds, with the constructors it calls. Each is the one plain editor
// (PluginsUtility) under its own caption; the settings they are built with are taken and not used.
// The enums are parsed from the attributes of the parameters file (a name or a number).
using CalraVia.GUI.Plugins.Common;

namespace CalraVia.GUI.CommonComponents.Plugins.AlphaNum
{
    public class AlphaNumUtility : PluginsUtility
    {
        public AlphaNumUtility(string langCode, bool textId)
            : base("Alphanumeric code")
        {
        }
    }
}

namespace CalraVia.GUI.CommonComponents.Plugins.Contacts
{
    public class ContactosUtility : PluginsUtility
    {
        public ContactosUtility(string langCode, bool textId)
            : base("Contacts")
        {
        }
    }
}

namespace CalraVia.GUI.CommonComponents.Plugins.AutomationAddress
{
    /// <summary>
    /// The kind of bus address picked.
    /// </summary>
    public enum AddressType
    {
        Point,
        Group,
        Environment,
        General
    }

    public class AutomationAddressUtility : PluginsUtility
    {
        public AutomationAddressUtility(string langCode, bool textId, int logLevel, AddressType addressType, bool isPointToPoint, bool isMultiple, bool isEvoluted)
            : base("Automation address")
        {
        }
    }
}

namespace CalraVia.GUI.CommonComponents.Plugins.CondTime
{
    /// <summary>
    /// The kind of time condition.
    /// </summary>
    public enum Mode
    {
        Time,
        Interval
    }

    /// <summary>
    /// How the editor shows a time.
    /// </summary>
    public enum CondTimeVisualizationFormat
    {
        HoursMinutes,
        HoursMinutesSeconds
    }

    /// <summary>
    /// How the editor gives a time back.
    /// </summary>
    public enum CondTimeReturnFormat
    {
        Text,
        Seconds
    }

    public class CondTimeUtility : PluginsUtility
    {
        public CondTimeUtility(string langCode, bool textId, int logLevel, CondTimeVisualizationFormat visualizationFormat, CondTimeReturnFormat returnFormat, Mode mode)
            : base("Time condition")
        {
        }
    }
}

namespace CalraVia.GUI.CommonComponents.Plugins.ListOfMultimediaSources
{
    public class ListOfMultimediaSourcesUtility : PluginsUtility
    {
        /// <summary>
        /// How the sources are played.
        /// </summary>
        public enum ChannelMode
        {
            Single,
            Multiple
        }

        public ListOfMultimediaSourcesUtility(string langCode, bool textId, int logLevel, bool irMode, ChannelMode channelMode, bool showSourceType)
            : base("Multimedia sources")
        {
        }
    }
}

namespace CalraVia.GUI.CommonComponents.Plugins.VCTAddress
{
    public class VCTAddressUtility : PluginsUtility
    {
        public VCTAddressUtility(string langCode, bool textId, int logLevel)
            : base("Video door-entry address")
        {
        }
    }
}

namespace CalraVia.GUI.CommonComponents.Plugins.ScheduleScenario
{
    public class ScheduleScenarioUtility : PluginsUtility
    {
        public ScheduleScenarioUtility(string langCode, bool textId, int logLevel)
            : base("Scenario schedule")
        {
        }
    }
}

namespace CalraVia.GUI.CommonComponents.Plugins.MultimediaWebSources
{
    /// <summary>
    /// The kind of web source listed.
    /// </summary>
    public enum PluginType
    {
        WebRadio,
        MediaServer
    }

    public class MMWebSourcesUtility : PluginsUtility
    {
        public MMWebSourcesUtility(string langCode, int logLevel, string confXml, string dbPath, PluginType sourceType, bool multipleSelection)
            : base("Web sources")
        {
        }
    }
}

namespace CalraVia.GUI.CommonComponents.Plugins.CondDevice
{
    public class CondDeviceUtility : PluginsUtility
    {
        public CondDeviceUtility(string langCode, bool textId, int logLevel, bool isEvoluted)
            : base("Device condition")
        {
        }
    }
}

namespace CalraVia.GUI.CommonComponents.Plugins.ImprovedScenario
{
    public class ImprovedScenarioUtility : PluginsUtility
    {
        public ImprovedScenarioUtility(string langCode, bool textId, int logLevel)
            : base("Scenario")
        {
        }
    }
}

namespace CalraVia.GUI.CommonComponents.Plugins.MultimediaAddress
{
    /// <summary>
    /// The multimedia system an address belongs to.
    /// </summary>
    public enum SystemTypes
    {
        Sound,
        Video
    }

    public class MultimediaAddressUtility : PluginsUtility
    {
        public MultimediaAddressUtility(string langCode, bool textId, int logLevel, SystemTypes systemType, bool isPointToPoint, bool isMultiple, bool disableEnv, int width, int height, string title, bool showDescr, string regExp, string cid, string id)
            : base(string.IsNullOrEmpty(title) ? "Multimedia address" : title)
        {
        }
    }
}

namespace CalraVia.GUI.CommonComponents.Plugins.WeekDays
{
    public class WeekDaysUtility : PluginsUtility
    {
        public WeekDaysUtility(string langCode, bool textId, int logLevel)
            : base("Week days")
        {
        }
    }
}

namespace CalraVia.GUI.CommonComponents.Plugins.IPAddress
{
    public class IPAddressUtility : PluginsUtility
    {
        public IPAddressUtility(string langCode, bool textId, int logLevel, int ipType, string defaultValue, bool enableDHCP, bool allowEmpty)
            : base("IP address")
        {
        }
    }
}

namespace CalraVia.GUI.CommonComponents.Plugins.IPAddressRange
{
    public class IPAddressRangeUtility : PluginsUtility
    {
        public IPAddressRangeUtility(string langCode, bool textId, int logLevel, string defaultValue)
            : base("IP address range")
        {
        }
    }
}

namespace CalraVia.GUI.CommonComponents.Plugins.GeographicCoordinates
{
    public class GeographicCoordinatesUtility : PluginsUtility
    {
        public GeographicCoordinatesUtility(string langCode, bool textId, int logLevel, int format)
            : base("Geographic coordinates")
        {
        }
    }
}

namespace CalraVia.GUI.CommonComponents.Plugins.OpenCommandBlock
{
    public class OpenCommandBlockUtility : PluginsUtility
    {
        public OpenCommandBlockUtility(string langCode, bool textId, int logLevel, bool isMultiple, bool isEvoluted)
            : base("Command block")
        {
        }
    }
}

namespace CalraVia.GUI.CommonComponents.Plugins.VDESystem
{
    /// <summary>
    /// What the picker picks.
    /// </summary>
    public enum WorkingMode
    {
        Device,
        Group
    }

    public class VDESystemUtility : PluginsUtility
    {
        public VDESystemUtility(string langCode, bool textId, int logLevel, WorkingMode mode, bool isPointToPoint, bool isMultiple, int maxNumber, bool isEvoluted, int width, int height, string title, string ifGeneral)
            : base(string.IsNullOrEmpty(title) ? "Video door-entry system" : title)
        {
        }
    }
}

namespace CalraVia.GUI.CommonComponents.Plugins.HomepageDesign
{
    public class HomepageDesignUtility : PluginsUtility
    {
        public HomepageDesignUtility(string langCode, bool textId, int logLevel)
            : base("Home page")
        {
        }
    }
}
