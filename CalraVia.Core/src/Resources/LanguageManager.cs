using System.IO;
using System.Reflection;
using System.Resources;
using System.Runtime.CompilerServices;

namespace CalraVia.Core.Resources
{
    /// <summary>
    /// Loads the text tables that the modules carry as embedded resources.
    /// </summary>
    public static class LanguageManager
    {
        /// <summary>
        /// Loads the table of a language from the calling module: the embedded resource
        /// "&lt;resourceSet&gt;.&lt;tableName&gt;", e.g. "SVM.Resources" + "SVM.strings.en".
        /// </summary>
        /// <exception cref="MissingManifestResourceException">The module has no table of that language.</exception>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static TxtResourceManager InitLanguage(string resourceSet, string tableName, string langCode)
        {
            Assembly module = Assembly.GetCallingAssembly();
            string resourceName = resourceSet + "." + tableName;
            Stream table = module.GetManifestResourceStream(resourceName);
            if (table == null)
                throw new MissingManifestResourceException(string.Format("{0} has no table {1} for language {2}", module.GetName().Name, resourceName, langCode));

            using (StreamReader reader = new StreamReader(table))
            {
                return new BTResourceManager(reader);
            }
        }
    }
}
