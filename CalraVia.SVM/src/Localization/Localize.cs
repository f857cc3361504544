/*
 * Looks up localized text through two static resource managers, shared process-wide, that callers
 * assign before any lookup. GetString(key) resolves the key through BTUtil across the master and
 * SVM managers, and the overloads feed that text to string.Format with one to four arguments.
 */
namespace CalraVia.SVM.Localization
{
    using CalraVia.Core.Utils;
    using CalraVia.Core.Resources;

    internal class Localize
    {
        private static TxtResourceManager _master = null;
        private static TxtResourceManager _svmResourceManager = null;

        internal static TxtResourceManager Master 
        { 
            get { return Localize._master; }
            set { Localize._master = value; } 
        }
        
        internal static TxtResourceManager SvmResourceManager 
        { 
            get { return Localize._svmResourceManager; }
            set { Localize._svmResourceManager = value; } 
        }

        internal static string GetString(string key)
        {
            // Both managers are passed on each call, so reassigning either property changes later
            // lookups immediately.
            return BTUtil.GetStringFromMultipleDictionary(key, _master,_svmResourceManager);
        }

        internal static string GetString(string key, string arg0)
        {
            // string.Format throws FormatException if the text uses a placeholder index above the
            // arguments supplied.
            return string.Format(GetString(key), arg0);
        }

        internal static string GetString(string key, string arg0, string arg1)
        {
            return string.Format(GetString(key), arg0, arg1);
        }

        internal static string GetString(string key, string arg0, string arg1, string arg2)
        {
            return string.Format(GetString(key), arg0, arg1, arg2);
        }

        internal static string GetString(string key, string arg0, string arg1, string arg2, string arg3)
        {
            return string.Format(GetString(key), arg0, arg1, arg2, arg3);
        }
        
    }
}
