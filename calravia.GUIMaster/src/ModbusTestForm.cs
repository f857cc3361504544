/*
 * Shows a checklist of Modbus tests and, on Run, executes the ticked ones one after another
 * through the protocol manager passed to Init, writing each outcome into its row. Each row keeps
 * its Test object in Tag, so the list itself is the only record of what will be run. Init must be
 * called before Run is clicked. UnInit clears the rows, drops the manager and disposes the dialog.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using CalraVia.Protocol.ProtocolManager;
using CalraVia.Protocol.ProtocolManager.Model.Tests;
using calravia.GUIMaster.Utilities;

namespace calravia.GUIMaster
{
    /// <summary>
    /// Dialog of the tests of a Modbus device: each test with its box; Run runs the ticked ones on
    /// the device through the protocol manager and shows for each whether it passed and what the
    /// device answered.
    /// </summary>
    internal class ModbusTestForm : Form
    {
        private readonly ListView _testList;
        private readonly Button _runButton;
        private ProtocolManager _protocolManager;

        internal ModbusTestForm()
        {
            // The three columns are name, result and detail. RunTests writes sub-items 1 and 2 by
            // position, so this column order must be kept.
            _testList = new ListView { Name = "testList", View = View.Details, CheckBoxes = true, FullRowSelect = true, Dock = DockStyle.Fill };
            _testList.Columns.Add(GenericUtilities.GetString("modbusTestForm.test"), 240);
            _testList.Columns.Add(GenericUtilities.GetString("modbusTestForm.result"), 90);
            _testList.Columns.Add(GenericUtilities.GetString("modbusTestForm.detail"), 250);

            _runButton = new Button { Name = "runButton", Text = GenericUtilities.GetString("modbusTestForm.run") };
            _runButton.Click += (sender, e) => RunTests();
            Button closeButton = new Button { Text = GenericUtilities.GetString("modbusTestForm.close"), DialogResult = DialogResult.Cancel };
            // The right-to-left flow puts the first button added, Close, at the right edge.
            FlowLayoutPanel buttons = new FlowLayoutPanel { Dock = DockStyle.Bottom, FlowDirection = FlowDirection.RightToLeft, Height = 36 };
            buttons.Controls.Add(closeButton);
            buttons.Controls.Add(_runButton);
            // The list is added before the bottom panel, so the panel docks first and the filling
            // list takes the space that remains.
            Controls.Add(_testList);
            Controls.Add(buttons);

            Text = GenericUtilities.GetString("modbusTestForm.title");
            ClientSize = new Size(600, 360);
            StartPosition = FormStartPosition.CenterParent;
            MinimizeBox = false;
            MaximizeBox = false;
            ShowInTaskbar = false;
            // Escape and the Close button both give the Cancel result.
            CancelButton = closeButton;
        }

        /// <summary>
        /// Lists the tests, all ticked, to be run through protocolManager.
        /// </summary>
        internal void Init(Tests tests, ProtocolManager protocolManager)
        {
            _protocolManager = protocolManager;
            _testList.Items.Clear();
            foreach (Test test in tests)
            {
                // Result and detail start empty, and every test starts ticked.
                ListViewItem item = new ListViewItem(new[] { test.Description, string.Empty, string.Empty });
                item.Tag = test;
                item.Checked = true;
                _testList.Items.Add(item);
            }
        }

        /// <summary>
        /// Lets go of the tests and the protocol manager, and of the dialog.
        /// </summary>
        internal void UnInit()
        {
            _testList.Items.Clear();
            _protocolManager = null;
            // The form cannot be shown again after this, so a new dialog is needed for the next
            // run.
            Dispose();
        }

        protected override void OnLoad(EventArgs e)
        {
            // The theme is applied before base.OnLoad, so Load handlers already see it.
            if (GenericUtilities.ThemeParser != null)
                GenericUtilities.ThemeParser.ApplyTheme(this);

            base.OnLoad(e);
        }

        private void RunTests()
        {
            Cursor = Cursors.WaitCursor;
            foreach (ListViewItem item in _testList.Items)
            {
                if (!item.Checked)
                    continue;

                // Runs synchronously on the UI thread, so the window stays busy until every ticked
                // test ends. Unticked rows keep their earlier result, passed rows turn green and
                // failed rows turn red.
                TestResult result = _protocolManager.RunTest((Test)item.Tag);
                item.SubItems[1].Text = GenericUtilities.GetString(result.Passed ? "modbusTestForm.passed" : "modbusTestForm.failed");
                item.SubItems[2].Text = result.Detail;
                item.ForeColor = result.Passed ? Color.DarkGreen : Color.Red;
            }
            Cursor = Cursors.Default;
        }
    }
}
