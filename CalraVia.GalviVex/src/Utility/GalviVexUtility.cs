using System;
using CalraVia.Core.Resources;
using CalraVia.GUI.Template.v2;
using CalraVia.GalviVex.Model;
using CalraVia.GalviVex.Resources;

namespace CalraVia.GalviVex.Utility
{
    /// <summary>
    /// Settings of the component that its parts read (theme, language, text ids, log level,
    /// application name). Shared by every instance: the last one built sets them.
    /// </summary>
    internal static class GalviVexUtility
    {
        internal static BTThemeParser ThemeParser { get; set; }

        internal static string LangCode { get; set; }

        internal static bool TextId { get; set; }

        internal static int LogLevel { get; set; }

        internal static string ApplicationName { get; set; }

        /// <summary>
        /// The component's text table of the language.
        /// </summary>
        internal static TxtResourceManager GetResourceManager(string langCode)
        {
            return LanguageManager.InitLanguage(ResourceTables.RESOURCE_SET, string.Format(ResourceTables.TABLE_NAME, langCode), langCode);
        }

        /// <summary>
        /// The type named by the type attribute of the parameters file, in any letter case
        /// ("string", "int", "list", "numericlist", "taglist", "numericrange", "trackbar",
        /// "plugin", "editorscenari"); Undefined for any other text.
        /// </summary>
        internal static ModelEntityType ConvertType(string xmlType)
        {
            foreach (ModelEntityType type in Enum.GetValues(typeof(ModelEntityType)))
            {
                if (string.Equals(type.ToString(), xmlType.Trim(), StringComparison.OrdinalIgnoreCase))
                    return type;
            }
            return ModelEntityType.Undefined;
        }
    }
}
