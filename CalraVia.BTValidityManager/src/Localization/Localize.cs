using CalraVia.Core.Resources;
using CalraVia.Core.Utils;

namespace CalraVia.BTValidityManager.Localization
{
    /// <summary>
    /// Static lookup of the validity list's texts: its own table first, then the master's.
    /// </summary>
    internal class Localize
    {
        private static TxtResourceManager _master = null;
        private static TxtResourceManager _vmResourceManager = null;

        internal static string GetString(string key)
        {
            return BTUtil.GetStringFromMultipleDictionary(key, _master, _vmResourceManager);
        }

        /// <summary>
        /// Loads the table of the language, e.g. "it" gives "BTValidityManager.strings.it".
        /// </summary>
        internal static void InitLanguage(string langCode, TxtResourceManager master)
        {
            _vmResourceManager = LanguageManager.InitLanguage("BTValidityManager.Resources", "BTValidityManager.strings." + langCode, langCode);
            _master = master;
        }
    }
}
