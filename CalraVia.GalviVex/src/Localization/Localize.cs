using CalraVia.Core.Resources;
using CalraVia.Core.Utils;

namespace CalraVia.GalviVex.Localization
{
    /// <summary>
    /// Texts of the component by key: from its own table (GalviVex.strings.&lt;lang&gt;), else from
    /// the host's master table, else the key itself. Shared by every instance of the component.
    /// </summary>
    internal class Localize
    {
        private static TxtResourceManager _master = null;
        private static TxtResourceManager _galviVexResourceManager = null;

        internal static TxtResourceManager Master
        {
            get { return _master; }
            set { _master = value; }
        }

        internal static TxtResourceManager GalviVexResourceManager
        {
            get { return _galviVexResourceManager; }
            set { _galviVexResourceManager = value; }
        }

        internal static string GetString(string key)
        {
            return BTUtil.GetStringFromMultipleDictionary(key, _master, _galviVexResourceManager);
        }

        /// <summary>
        /// The text of the key with {0}, {1}... filled by the arguments.
        /// </summary>
        internal static string GetString(string key, params string[] args)
        {
            return string.Format(GetString(key), args);
        }
    }
}
