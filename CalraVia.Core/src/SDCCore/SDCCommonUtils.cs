using System.Globalization;

namespace CalraVia.Core.SDCCore
{
    /// <summary>
    /// Helpers shared by the components of the step panel.
    /// </summary>
    public static class SDCCommonUtils
    {
        /// <summary>
        /// The three-letter ISO 639-2 code of a language code of the program ("it", "en", or a
        /// culture such as "it-CH" or "ita_CHE"), in lower case; a code that names no language is
        /// given back as it is.
        /// </summary>
        public static string ConvertLangIso(string langCode)
        {
            string language = langCode.Split('_', '-')[0];
            if (language.Length == 3)
                return language.ToLowerInvariant();
            try
            {
                return new CultureInfo(language).ThreeLetterISOLanguageName;
            }
            catch (CultureNotFoundException)
            {
                return langCode;
            }
        }
    }
}
