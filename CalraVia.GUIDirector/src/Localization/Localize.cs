using CalraVia.Core.Resources;
using CalraVia.Core.Utils;

namespace CalraVia.GUIDirector.Localization
{
    /// <summary>
    /// The director's text table (GUIDirector.strings.&lt;lang&gt;), also the master table of the
    /// modules. InitLanguage must run before the first GetString.
    /// </summary>
    internal class Localize
    {
        private static TxtResourceManager _resManager = null;

        internal static TxtResourceManager ResManager
        {
            get { return _resManager; }
        }

        /// <summary>
        /// Loads the table of the language.
        /// </summary>
        internal static void InitLanguage(string langCode)
        {
            _resManager = LanguageManager.InitLanguage("GUIDirector.Resources", "GUIDirector.strings." + langCode, langCode);
        }

        internal static string GetString(string key)
        {
            return BTUtil.GetStringFromMultipleDictionary(key, null, _resManager);
        }

        internal static string GetString(string key, string arg0)
        {
            return string.Format(GetString(key), arg0);
        }

        internal static string GetString(string key, string arg0, string arg1)
        {
            return string.Format(GetString(key), arg0, arg1);
        }
    }
}
