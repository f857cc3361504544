using System.Collections;
using System.Runtime.CompilerServices;
using System.Threading;
using System.Windows.Forms;
using CalraVia.BTValidityManager;
using CalraVia.GUI.Template.v2;
using CalraVia.GUIMasterCommon;
using CalraVia.SDC;
using calravia.GUIMaster.Managers;
using calravia.GUIMaster.Utilities;

[assembly: InternalsVisibleTo("CalraVia.GUIDirector")]
[assembly: InternalsVisibleTo("CalraVia.Tests")]

namespace calravia.GUIMaster
{
    /// <summary>
    /// The main window module: it builds the window around the step panel and the validity list
    /// and hands the director the AppController, whose events are the window's commands and whose
    /// setters update it.
    /// </summary>
    public class GUIMaster : GUIMasterModule
    {
        private readonly MainForm _mainForm;
        private readonly AppController _appController;

        public override event ErrorCollectedEventHandler ErrorCollected;

        public GUIMaster(BTThemeParser themeParser, Hashtable appAttributesHT, bool textID, bool isValidatorVisible, MenuItems menuItems, SDCManager sdcModule, ValidityManager validityManagerModule)
        {
            AppAttributes.SoftwareFriendlyName = appAttributesHT["softwareFriendlyName"].ToString();
            GenericUtilities.ThemeParser = themeParser;
            GenericUtilities.TextID = textID;
            GenericUtilities.AskUserWhenClosing = (bool)appAttributesHT["askUserWhenClosing"];
            GenericUtilities.InitCultures(appAttributesHT["appLanguages"].ToString());
            GenericUtilities.AppLanguage = Thread.CurrentThread.CurrentUICulture.Name.Replace('-', '_');
            GenericUtilities.InitResourceManager();

            _mainForm = new MainForm(menuItems, isValidatorVisible);
            AppHelper.AppMainForm = _mainForm;
            _appController = AppController.GetInstance(_mainForm, sdcModule, validityManagerModule, StatusBarManager.GetInstance(_mainForm.statusBar));
            _mainForm.Controller = _appController;
            themeParser.ApplyTheme(_mainForm);
        }

        /// <summary>
        /// The main window, for Application.Run.
        /// </summary>
        public Form MainForm
        {
            get { return _mainForm; }
        }

        /// <summary>
        /// The window's commands (events) and updates (setters).
        /// </summary>
        internal AppController AppController
        {
            get { return _appController; }
        }
    }
}
