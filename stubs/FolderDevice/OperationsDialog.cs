// Stand-in for the modal dialog of the protocol libraries (the protocol manager's LaunchGUI and
// the BtESU wizard's RunEmbedded): it lists the operations queued on the device information, runs
// them on the device folder (Device.cs) as soon as it is shown, and shows the result of each.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using CalraVia.GUI.Template.v2;

namespace FolderDevice
{
    /// <summary>
    /// Runs the steps in order when shown, stopping at the first failure; OK is enabled once they
    /// are over. With exitOnFail the dialog closes by itself at a failure.
    /// </summary>
    public class OperationsDialog : Form
    {
        private readonly bool _exitOnFail;
        private readonly Label _status = new Label();
        private readonly ListView _list = new ListView();
        private readonly TextBox _details = new TextBox();
        private readonly Button _ok = new Button();
        private readonly Button _cancel = new Button();
        private bool _allSucceeded;

        private OperationsDialog(string title, IList<DeviceStep> steps, bool exitOnFail)
        {
            _exitOnFail = exitOnFail;
            Text = title;
            ClientSize = new Size(560, 380);
            StartPosition = FormStartPosition.CenterParent;
            MinimizeBox = false;
            MaximizeBox = false;
            ShowInTaskbar = false;

            _details.Multiline = true;
            _details.ReadOnly = true;
            _details.ScrollBars = ScrollBars.Vertical;
            _details.Dock = DockStyle.Fill;

            _list.View = View.Details;
            _list.FullRowSelect = true;
            _list.Dock = DockStyle.Top;
            _list.Height = 150;
            _list.Columns.Add("Operation", 260);
            _list.Columns.Add("Result", 260);
            foreach (DeviceStep step in steps)
            {
                ListViewItem item = new ListViewItem(new[] { step.Name, "waiting" });
                item.Tag = step;
                _list.Items.Add(item);
            }

            _status.Dock = DockStyle.Top;
            _status.Height = 24;
            _status.Text = "Running the operations on the device...";

            _ok.Text = "OK";
            _ok.DialogResult = DialogResult.OK;
            _ok.Enabled = false;
            _cancel.Text = "Cancel";
            _cancel.DialogResult = DialogResult.Cancel;
            FlowLayoutPanel buttons = new FlowLayoutPanel();
            buttons.FlowDirection = FlowDirection.RightToLeft;
            buttons.Dock = DockStyle.Bottom;
            buttons.Height = 34;
            buttons.Controls.Add(_cancel);
            buttons.Controls.Add(_ok);

            // Docking goes from the last control added to the first, so the filling one comes first.
            Controls.Add(_details);
            Controls.Add(_list);
            Controls.Add(_status);
            Controls.Add(buttons);
            AcceptButton = _ok;
            CancelButton = _cancel;

            Shown += delegate { BeginInvoke(new MethodInvoker(RunSteps)); };
        }

        /// <summary>
        /// Shows the dialog modal on parent (none when null) and returns true when every step
        /// succeeded and the user closed it with OK; false on Cancel or a failure.
        /// </summary>
        public static bool Run(Form parent, BTThemeParser theme, string title, IList<DeviceStep> steps, bool exitOnFail)
        {
            using (OperationsDialog dialog = new OperationsDialog(title, steps, exitOnFail))
            {
                if (theme != null)
                {
                    theme.ApplyTheme(dialog);
                }
                return dialog.ShowDialog(parent) == DialogResult.OK && dialog._allSucceeded;
            }
        }

        private void RunSteps()
        {
            _allSucceeded = true;
            foreach (ListViewItem item in _list.Items)
            {
                DeviceStep step = (DeviceStep)item.Tag;
                try
                {
                    string result = step.Run();
                    item.SubItems[1].Text = "OK";
                    _details.AppendText(step.Name + ": " + result + Environment.NewLine);
                }
                catch (Exception ex)
                {
                    _allSucceeded = false;
                    item.SubItems[1].Text = "FAILED";
                    _details.AppendText(step.Name + ": " + ex.Message + Environment.NewLine);
                    break;
                }
            }

            _status.Text = _allSucceeded ? "All the operations succeeded." : "An operation failed.";
            _ok.Enabled = true;
            if (!_allSucceeded && _exitOnFail)
            {
                DialogResult = DialogResult.Abort;
            }
        }
    }
}
