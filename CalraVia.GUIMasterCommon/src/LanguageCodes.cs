namespace CalraVia.GUIMasterCommon
{
    /// <summary>
    /// Constants list for the codes related to the supported languages
    /// </summary>
    public class LanguageCodes
    {
        /// <summary>
        /// LC_ID for English
        /// </summary>
        public const string English = "en";

        /// <summary>
        /// LC_ID for Italian
        /// </summary>
        public const string Italian = "it";

        /// <summary>
        /// LC_ID for German
        /// </summary>
        public const string German = "de";

        /// <summary>
        /// LC_ID for French
        /// </summary>
        public const string French = "fr";

        /// <summary>
        /// LC_ID for Flemish
        /// </summary>
        public const string Flemish = "nl";

        /// <summary>
        /// LC_ID for Spanish
        /// </summary>
        public const string Spanish = "es";

        /// <summary>
        /// LC_ID for Portuguese
        /// </summary>
        public const string Portuguese = "pt";

        /// <summary>
        /// LC_ID for Slovenian
        /// </summary>
        public const string Slovenian = "sl";

        /// <summary>
        /// LC_ID for Romanian
        /// </summary>
        public const string Romanian = "ro";

        /// <summary>
        /// LC_ID for Slovak
        /// </summary>
        public const string Slovak = "sk";

        /// <summary>
        /// LC_ID for Hungarian
        /// </summary>
        public const string Hungarian = "hu";

        /// <summary>
        /// LC_ID for Czech
        /// </summary>
        public const string Czech = "cs";

        /// <summary>
        /// LC_ID for Croatian
        /// </summary>
        public const string Croatian = "hr";

        /// <summary>
        /// LC_ID for Simplified Chinese
        /// </summary>
        public const string SimplifiedChinese = "zh_CN";

        /// <summary>
        /// LC_ID for Traditional Chinese
        /// </summary>
        public const string TraditionalChinese = "zh_TW";

        /// <summary>
        /// LC_ID for Arabic
        /// </summary>
        public const string Arabic = "ar";

        /// <summary>
        /// LC_ID for Hebrew
        /// </summary>
        public const string Hebrew = "he";

        /// <summary>
        /// LC_ID for Hindi
        /// </summary>
        public const string Hindi = "hi";

        /// <summary>
        /// LC_ID for Russian
        /// </summary>
        public const string Russian = "ru";
    }
}
