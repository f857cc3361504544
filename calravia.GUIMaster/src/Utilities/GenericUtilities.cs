using System;
using System.Collections;
using System.Globalization;
using System.Windows.Forms;
using CalraVia.Core.Resources;
using CalraVia.GUI.Template.v2;

namespace calravia.GUIMaster.Utilities
{
    /// <summary>
    /// State of the main window shared by its managers: language, text table, theme, cultures and
    /// the settings the director hands over.
    /// </summary>
    internal class GenericUtilities
    {
        private static BTResourceManager _resourceManager;
        private static Hashtable _cultureHT = new Hashtable();

        /// <summary>
        /// Language of the window, in the form of app.ini ("en", "it").
        /// </summary>
        internal static string AppLanguage { get; set; }

        internal static bool TextID { get; set; }

        /// <summary>
        /// True when the user is asked before the window closes (askUserWhenClosing).
        /// </summary>
        internal static bool AskUserWhenClosing { get; set; }

        internal static BTThemeParser ThemeParser { get; set; }

        internal static BTResourceManager ResourceManager
        {
            get { return _resourceManager; }
        }

        /// <summary>
        /// The cultures of the application's languages by name ("en", "it").
        /// </summary>
        internal static Hashtable CultureHT
        {
            get { return _cultureHT; }
        }

        /// <summary>
        /// Fills the culture table from the comma list of the application's languages.
        /// </summary>
        internal static void InitCultures(string appLanguages)
        {
            _cultureHT.Clear();
            foreach (string code in appLanguages.Split(','))
                _cultureHT[code.Trim().Replace('_', '-')] = new CultureInfo(code.Trim().Replace('_', '-'));
        }

        /// <summary>
        /// Loads the text table of AppLanguage.
        /// </summary>
        internal static void InitResourceManager()
        {
            _resourceManager = (BTResourceManager)LanguageManager.InitLanguage("GUIMaster.Resources", "GUIMaster.strings." + AppLanguage, AppLanguage);
            _resourceManager.TextID = TextID;
        }

        internal static string GetString(string key)
        {
            return _resourceManager.GetString(key, new string[0]);
        }

        internal static CultureInfo GetCulture(string name)
        {
            return _cultureHT[name] as CultureInfo;
        }

        /// <summary>
        /// The name of the language in that language ("English", "italiano").
        /// </summary>
        internal static string GetLanguageNameFromCode(string code)
        {
            CultureInfo culture = GetCulture(code.Replace('_', '-'));
            return culture != null ? culture.NativeName : code;
        }

        /// <summary>
        /// Whether the window may close: asks the user when the settings say so.
        /// </summary>
        internal static bool AskUserCloseApp()
        {
            if (!AskUserWhenClosing)
                return true;

            return MessageBox.Show(GetString("mainForm.message.confirmClose"), AppAttributes.SoftwareFriendlyName.Replace('_', ' '),
                MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes;
        }
    }
}
