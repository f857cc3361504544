/*
 * Wraps a single static AMS.Profile Ini instance to read, write and test entries by section and
 * entry name. Typed helpers cover the language, the log level and the working session mode.
 * CreateIni must run before any other member, because every member goes through _iniUser.
 */
using AMS.Profile;

namespace CalraVia.GUIMasterCommon
{
	/// <summary>
	/// manages the settings ini file.
	/// </summary>
	public class IniFileManager
	{
		private const string localizationSection = "Localization";
		private const string languageEntry = "Language";

		private const string logSection = "Log";
		private const string logLevelEntry = "level";

		/// <summary>
		/// The working session mode entry is stored under the Modbus section.
		/// </summary>
		private const string modbusSection = "Modbus";
	    private const string workingSessionEntry = "WorkingSessionMode";

	    /// <summary>
	    /// Null until CreateIni runs; each static method uses this one instance.
	    /// </summary>
	    private static Ini _iniUser;

		/// <summary>
		/// Each call replaces the previous instance, so later reads and writes go to the new path.
		/// </summary>
		public static void CreateIni(string path)
		{
			_iniUser = new Ini(path);
		}
		
		public static void SetLanguage(string val) 
		{
			SetValue(localizationSection, languageEntry, val);
		}

	    public static string GetLanguage() 
		{
			return GetValue(localizationSection, languageEntry);
		}

        public static bool DoesLanguageExist()
        {
            return HasEntry(localizationSection, languageEntry);
        }

		public static void SetLogLevel(string val)
		{
			SetValue(logSection, logLevelEntry, val);
		}

        public static string GetLogLevel()
		{
			return GetValue(logSection, logLevelEntry);
		}

        public static bool DoesLogLevelExist()
        {
            return HasEntry(logSection, logLevelEntry);
        }

        public static bool DoesWorkingSessionModeExists()
        {
            return HasEntry(modbusSection, workingSessionEntry);
        }

	    public static void SetWorkingSessionMode(string value)
	    {
	        SetValue(modbusSection, workingSessionEntry, value);
	    }

	    public static string GetWorkingSessioneMode()
	    {
	        return GetValue(modbusSection, workingSessionEntry);
	    }

		public static void SetValue(string section, string entry, string val)
		{
			_iniUser.SetValue(section, entry, val);
		}

		public static string GetValue(string section, string entry)
		{
			// The stored object is converted with ToString; HasEntry and the Does…Exist helpers
			// let a caller test for an entry before reading it.
			return _iniUser.GetValue(section, entry).ToString();
		}

		public static bool HasEntry(string section, string entry)
		{
			return _iniUser.HasEntry(section, entry);
		} 
	}
}
