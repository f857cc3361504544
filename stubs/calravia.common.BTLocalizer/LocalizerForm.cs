// Stand-in for the dialog of the localization portal client (calravia.common.BTLocalizer), which cannot be
// had: the packages of the portal folder for the devices, and the languages of the one picked.
using System.Collections.Generic;
using System.Windows.Forms;
using BTLocalizerGUI.LocalizerWCF;

namespace calravia.common.BTLocalizer
{
    /// <summary>
    /// Modal choice of a package and one of its languages; OK only when both are picked.
    /// </summary>
    internal class LocalizerForm : Form
    {
        private readonly string _deviceLang;
        private readonly ListBox _packageList = new ListBox();
        private readonly ComboBox _languageBox = new ComboBox();
        private readonly Button _okButton = new Button();

        internal LocalizerForm(string portalFolder, List<LpzPackage> packages, string deviceLang)
        {
            _deviceLang = deviceLang;

            TableLayoutPanel layout = new TableLayoutPanel();
            layout.Dock = DockStyle.Fill;
            layout.ColumnCount = 1;
            layout.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100));

            Label packagesLabel = new Label();
            packagesLabel.AutoSize = true;
            packagesLabel.Text = string.Format(packages.Count > 0 ? "Language packages for this device in {0}:" : "No language package for this device in {0}", portalFolder);
            _packageList.Dock = DockStyle.Fill;
            _packageList.IntegralHeight = false;
            _packageList.Items.AddRange(packages.ToArray());
            _packageList.SelectedIndexChanged += PackageChanged;

            Label languageLabel = new Label();
            languageLabel.AutoSize = true;
            languageLabel.Text = "Language:";
            _languageBox.Dock = DockStyle.Fill;
            _languageBox.DropDownStyle = ComboBoxStyle.DropDownList;
            _languageBox.SelectedIndexChanged += (s, e) => UpdateOk();

            _okButton.Text = "OK";
            _okButton.DialogResult = DialogResult.OK;
            Button cancelButton = new Button();
            cancelButton.Text = "Cancel";
            cancelButton.DialogResult = DialogResult.Cancel;
            FlowLayoutPanel buttons = new FlowLayoutPanel();
            buttons.AutoSize = true;
            buttons.Dock = DockStyle.Fill;
            buttons.FlowDirection = FlowDirection.RightToLeft;
            buttons.Controls.Add(cancelButton);
            buttons.Controls.Add(_okButton);

            layout.RowCount = 5;
            layout.RowStyles.Add(new RowStyle(SizeType.AutoSize));
            layout.RowStyles.Add(new RowStyle(SizeType.Percent, 100));
            layout.RowStyles.Add(new RowStyle(SizeType.AutoSize));
            layout.RowStyles.Add(new RowStyle(SizeType.AutoSize));
            layout.RowStyles.Add(new RowStyle(SizeType.AutoSize));
            layout.Controls.Add(packagesLabel, 0, 0);
            layout.Controls.Add(_packageList, 0, 1);
            layout.Controls.Add(languageLabel, 0, 2);
            layout.Controls.Add(_languageBox, 0, 3);
            layout.Controls.Add(buttons, 0, 4);
            Controls.Add(layout);

            AcceptButton = _okButton;
            CancelButton = cancelButton;
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MaximizeBox = false;
            MinimizeBox = false;
            ShowInTaskbar = false;
            StartPosition = FormStartPosition.CenterParent;

            if (packages.Count > 0)
                _packageList.SelectedIndex = 0;
            UpdateOk();
        }

        internal LpzPackage SelectedPackage
        {
            get { return _packageList.SelectedItem as LpzPackage; }
        }

        internal SupportedLanguage SelectedLanguage
        {
            get { return _languageBox.SelectedItem as SupportedLanguage; }
        }

        private void PackageChanged(object sender, System.EventArgs e)
        {
            _languageBox.Items.Clear();
            if (SelectedPackage != null && SelectedPackage.Lpz.SupportedLanguages.Count > 0)
            {
                _languageBox.Items.AddRange(SelectedPackage.Lpz.SupportedLanguages.ToArray());
                _languageBox.SelectedItem = LocalizationGUILauncher.DefaultLanguage(SelectedPackage.Lpz, _deviceLang);
            }
            UpdateOk();
        }

        private void UpdateOk()
        {
            _okButton.Enabled = SelectedPackage != null && SelectedLanguage != null;
        }
    }
}
