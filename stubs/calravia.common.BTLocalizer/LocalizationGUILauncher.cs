// Stand-in for the client of the localization portal (calravia.common.BTLocalizer.LocalizationGUILauncher),
// which cannot be had. The portal is a folder of language packages (.lpz, see LpzPackage.cs): the folder
// named by the environment variable CALRAVIA_LOCALIZATION_PORTAL, else <temp folder>/CalraViaPortal. The
// dialog lists the packages with files for the devices, the user picks one and a language, and the
// package's files for the devices are left in the portal-interface folder.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Windows.Forms;
using BTLocalizerGUI.LocalizerWCF;
using CalraVia.GUI.Template.v2;

namespace calravia.common.BTLocalizer
{
    /// <summary>
    /// Shows the package choice and answers what was chosen. Every call records its outcome, read
    /// back with GetResult.
    /// </summary>
    public class LocalizationGUILauncher : ILocalizationGUILauncher
    {
        /// <summary>
        /// The environment variable naming the portal folder.
        /// </summary>
        public const string PortalVariable = "CALRAVIA_LOCALIZATION_PORTAL";

        private OperationResult _result = new OperationResult { Success = true };
        private bool _canceled;
        private bool _busy;
        private LPZFile _selectedLPZ;
        private SupportedLanguage _selectedLanguage;
        private string _deviceLang;

        /// <summary>
        /// The portal folder: CALRAVIA_LOCALIZATION_PORTAL, else CalraViaPortal in the temp folder.
        /// </summary>
        public static string PortalFolder
        {
            get
            {
                string folder = Environment.GetEnvironmentVariable(PortalVariable);
                return string.IsNullOrEmpty(folder) ? Path.Combine(Path.GetTempPath(), "CalraViaPortal") : folder;
            }
        }

        /// <summary>
        /// Shows the modal choice of a package of the portal (portalFolder, or PortalFolder when empty)
        /// with files for the devices, and of one of its languages (the device language first when it
        /// has it). On OK the package's files for the devices are left in portalInterfaceFolder, which is
        /// emptied first. The firmware version, configuration folder, application language and log
        /// folder are not used by this stand-in.
        /// </summary>
        public void ShowDialog(BTThemeParser themeParser, string brand, string title, IWin32Window owner, int width, int height, List<Device> devices,
            string portalFolder, string deviceLang, string fwVersion, string portalInterfaceFolder, string confFilesFolder, string appLanguage, string logFolder)
        {
            _busy = true;
            _canceled = true;
            _selectedLPZ = null;
            _selectedLanguage = null;
            _deviceLang = deviceLang;
            try
            {
                string portal = string.IsNullOrEmpty(portalFolder) ? PortalFolder : portalFolder;
                using (LocalizerForm form = new LocalizerForm(portal, LpzPackage.ReadPortal(portal, devices), deviceLang))
                {
                    form.Text = title;
                    form.Size = new Size(width, height);
                    if (themeParser != null)
                        themeParser.ApplyTheme(form);

                    if (form.ShowDialog(owner) == DialogResult.OK)
                    {
                        form.SelectedPackage.Extract(portalInterfaceFolder);
                        _selectedLPZ = form.SelectedPackage.Lpz;
                        _selectedLanguage = form.SelectedLanguage;
                        _canceled = false;
                    }
                }
                _result = new OperationResult { Success = true };
            }
            catch (Exception ex)
            {
                _result = new OperationResult { Success = false, Message = ex.Message, StackTrace = ex.StackTrace };
                MessageBox.Show(owner, ex.Message, title, MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
            finally
            {
                _busy = false;
            }
        }

        /// <summary>
        /// True when the last dialog closed without a package being chosen.
        /// </summary>
        public bool Cancel()
        {
            return Answer(() => _canceled);
        }

        /// <summary>
        /// True while the dialog is open.
        /// </summary>
        public bool IsBusy()
        {
            return Answer(() => _busy);
        }

        public bool HasBeenSelectedLPZ()
        {
            return Answer(() => _selectedLPZ != null);
        }

        public LPZFile getSelectedLPZ()
        {
            return Answer(() => Selected(_selectedLPZ));
        }

        public SupportedLanguage getSelectedLanguage()
        {
            return Answer(() => Selected(_selectedLanguage));
        }

        /// <summary>
        /// The package's language of the device language given to ShowDialog, else its first language.
        /// </summary>
        public SupportedLanguage getDefaultLanguage(LPZFile lpz)
        {
            return Answer(() => DefaultLanguage(lpz, _deviceLang));
        }

        public OperationResult GetResult()
        {
            return _result;
        }

        internal static SupportedLanguage DefaultLanguage(LPZFile lpz, string deviceLang)
        {
            SupportedLanguage language = lpz.SupportedLanguages.Find(l => l.Id == deviceLang);
            return language ?? lpz.SupportedLanguages[0];
        }

        private static T Selected<T>(T value) where T : class
        {
            if (value == null)
                throw new InvalidOperationException("No language package has been chosen");
            return value;
        }

        private T Answer<T>(Func<T> call)
        {
            try
            {
                T value = call();
                _result = new OperationResult { Success = true };
                return value;
            }
            catch (Exception ex)
            {
                _result = new OperationResult { Success = false, Message = ex.Message, StackTrace = ex.StackTrace };
                return default(T);
            }
        }
    }
}
