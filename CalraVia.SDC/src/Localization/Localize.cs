/*
 * Holds two static resource managers, one general and one for SDC, and resolves text keys by
 * passing both to a shared lookup helper.
 */
using CalraVia.Core.Resources;
using CalraVia.Core.Utils;

namespace CalraVia.SDC.Localization
{
    class Localize
    {
        /// <summary>
        /// These are static, so one pair of managers serves the whole SDC module. They must be
        /// assigned before GetString is called, since the parsers call it when raising errors.
        /// </summary>
        private static CalraVia.Core.Resources.TxtResourceManager _master;
        private static CalraVia.Core.Resources.TxtResourceManager _sdcResourceManager;

        internal static TxtResourceManager Master
        {
            get { return _master; }
            set { _master = value; }
        }


        internal static TxtResourceManager SdcResourceManager
        {
            get { return _sdcResourceManager; }
            set { _sdcResourceManager = value; }
        }

        /// <summary>
        /// Return the string for key
        /// </summary>
        /// <param name="key"></param>
        /// <returns></returns>
        internal static string GetString(string key)
        {
            return CalraVia.Core.Utils.BTUtil.GetStringFromMultipleDictionary(key, _master, _sdcResourceManager);
        }
    }
}
