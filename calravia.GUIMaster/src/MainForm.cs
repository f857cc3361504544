/*
 * Builds the main window's menu bar and status bar when it is constructed, and sends each menu
 * click to the controller that is assigned afterwards through Controller. Every top menu and every
 * command is registered by name in one dictionary, and later lookups by key use it to relabel,
 * enable, disable or tick items. GenericUtilities must already hold its text table and culture
 * table when the form is created, because the constructor ends by labelling every item from them.
 * A close started by the user goes through the controller's Exit, which can cancel it.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Windows.Forms;
using CalraVia.GUIMasterCommon;
using Janus.Windows.UI.StatusBar;
using calravia.GUIMaster.Managers;
using calravia.GUIMaster.Utilities;

namespace calravia.GUIMaster
{
    /// <summary>
    /// The main window: the menus the settings enable (file, device, language, info, Modbus,
    /// matricial), an item for each command of the AppController, the step panel in
    /// tableLayoutPanelMain, the validity list in validatorPanelContainer and the status bar.
    /// </summary>
    internal partial class MainForm : Form
    {
        private const string MODBUS_MENU = "modbus";

        /// <summary>
        /// Holds top menus and commands together, keyed by name. Dictionary.Add throws on a
        /// repeated key, so a command name, a menu name and a language code must never be the same.
        /// </summary>
        private readonly Dictionary<string, ToolStripMenuItem> _items = new Dictionary<string, ToolStripMenuItem>();
        private AppController _controller;
        private bool _closeConfirmed;

        internal MainForm(MenuItems menuItems, bool isValidatorVisible)
        {
            InitializeComponent();
            // Without the validator, the second pane of the split is collapsed and the step panel
            // takes the whole width.
            splitContainerMain.Panel2Collapsed = !isValidatorVisible;
            // Panels are keyed so that other code can find them by name. FileName springs to fill
            // the width the fixed panels leave, and ProgressBar hosts a real ProgressBar control.
            statusBar.Panels.AddRange(new[]
            {
                new UIStatusBarPanel { Key = "LanguageId" },
                new UIStatusBarPanel { Key = "FileStatus", Width = 24 },
                new UIStatusBarPanel { Key = "FileName", Spring = true },
                new UIStatusBarPanel { Key = "ProjectValidity", Width = 24 },
                new UIStatusBarPanel { Key = "ProgressBar", Width = 150, Control = new ProgressBar() }
            });

            // A menu whose flag is missing is still created, only hidden, so its commands are
            // still in _items and SetCommandStatus finds them.
            AddMenu("file", (menuItems & MenuItems.File) != 0,
                Command("NewProject", () => _controller.NewProject()),
                Command("OpenProject", () => _controller.OpenProject()),
                Command("SaveProject", () => _controller.SaveProject(false)),
                Command("SaveProjectAs", () => _controller.SaveProject(true)),
                Command("Import", () => _controller.Import()),
                Command("CSVExport", () => _controller.DoCSVExport()),
                Command("Exit", Close));
            AddMenu("device", (menuItems & MenuItems.Parameters) != 0,
                Command("Upload", () => _controller.DoUpload()),
                Command("Download", () => _controller.DoDownload()),
                Command("UpdateFirmware", () => _controller.DoUpdateFirmware()),
                Command("DeviceInfo", () => _controller.DoRequestDeviceInfo()));
            AddMenu("language", (menuItems & MenuItems.Language) != 0,
                GenericUtilities.CultureHT.Keys.Cast<string>().OrderBy(code => code).Select(code => Command(code, () => ChangeLanguage(code))).ToArray());
            AddMenu("info", (menuItems & MenuItems.Help) != 0,
                Command("About", () => _controller.ShowAppInfo()),
                Command("Logging", () => _controller.DoActivateLogs(_items["Logging"].Checked = !_items["Logging"].Checked)));
            // Starts ticked when the current log level is above zero.
            _items["Logging"].Checked = LogManager.GetLogLevel() > 0;
            AddMenu(MODBUS_MENU, (menuItems & MenuItems.Modbus) != 0,
                Command("BeginMonitoring", () => _controller.BeginMonitoring()),
                Command("StopMonitoring", () => _controller.StopMonitoring()),
                Command("PrintToFile", () => _controller.PrintToFile()),
                Command("ChangeDevice", () => _controller.ChangeDevice()),
                Command("Tests", () => _controller.DoTestSelectionAndExecution()),
                Command("ModbusNodes", () => _controller.ShowModBasNodes()));
            AddMenu("matricial", (menuItems & MenuItems.Matricial) != 0,
                Command("InitialMenuMatricial", () => _controller.CallInitialMenuMatricial()));

            ApplyTexts();
        }

        /// <summary>
        /// The controller the commands go to.
        /// </summary>
        internal AppController Controller
        {
            // The command lambdas read this field when they are clicked, so it only has to be set
            // before the first click or close.
            set { _controller = value; }
        }

        internal void SetModbusCommandStatus()
        {
            // Enables every command of the Modbus menu; SetBTEsuCommandStatus disables all of
            // them. The top menu itself is left as it is.
            SetMenuStatus(MODBUS_MENU, true);
        }

        internal void SetBTEsuCommandStatus()
        {
            SetMenuStatus(MODBUS_MENU, false);
        }

        /// <summary>
        /// Enables or disables a command by its key (the names of BuildMenus, e.g. "Upload").
        /// </summary>
        internal void SetCommandStatus(string key, bool status)
        {
            ToolStripMenuItem item;
            // Unknown keys are ignored. A menu key such as "file" enables or disables that whole
            // top menu.
            if (_items.TryGetValue(key, out item))
                item.Enabled = status;
        }

        /// <summary>
        /// Labels the menus and commands in the current language.
        /// </summary>
        internal void ApplyTexts()
        {
            Text = AppAttributes.SoftwareFriendlyName.Replace('_', ' ');
            foreach (KeyValuePair<string, ToolStripMenuItem> item in _items)
            {
                // A key that is a culture name marks a language command. It is labelled with the
                // language's own name and ticked only when it equals AppLanguage with '_' turned
                // into '-', e.g. "en_US" matches "en-US". Other keys take their text from
                // "mainForm.menu." plus the key and keep their tick.
                CultureInfo culture = GenericUtilities.GetCulture(item.Key);
                item.Value.Text = culture != null ? GenericUtilities.GetLanguageNameFromCode(item.Key) : GenericUtilities.GetString("mainForm.menu." + item.Key);
                item.Value.Checked = culture != null ? item.Key == GenericUtilities.AppLanguage.Replace('_', '-') : item.Value.Checked;
            }
        }

        private void ChangeLanguage(string code)
        {
            // The language changes only when the controller confirms it; the labels are then
            // redone in the new language.
            if (_controller.UserConfirmLanguageChange(code))
            {
                _controller.SetLanguage(code, this);
                ApplyTexts();
            }
        }

        private void SetMenuStatus(string menu, bool status)
        {
            // The menu key must have been added by AddMenu, or the dictionary lookup throws.
            foreach (ToolStripItem item in _items[menu].DropDownItems)
                item.Enabled = status;
        }

        private void AddMenu(string key, bool visible, params ToolStripMenuItem[] commands)
        {
            ToolStripMenuItem menu = new ToolStripMenuItem { Name = key, Visible = visible };
            menu.DropDownItems.AddRange(commands);
            menuStrip.Items.Add(menu);
            _items.Add(key, menu);
        }

        private ToolStripMenuItem Command(string key, Action action)
        {
            ToolStripMenuItem item = new ToolStripMenuItem { Name = key };
            // The handler only calls the stored action, so Exit's Close goes through OnFormClosing
            // just as the window's close box does.
            item.Click += (sender, e) => action();
            _items.Add(key, item);
            return item;
        }

        protected override void OnFormClosing(FormClosingEventArgs e)
        {
            // the controller asks the user and lets the director save before the window goes
            if (!_closeConfirmed && e.CloseReason == CloseReason.UserClosing)
            {
                _closeConfirmed = _controller.Exit(true);
                e.Cancel = !_closeConfirmed;
            }

            base.OnFormClosing(e);
        }
    }
}
