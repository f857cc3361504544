// Stand-in for the scenario editor program of the CalraVia brand (COM OEditor40): its window.
using System.Drawing;
using System.IO;
using System.Windows.Forms;

namespace OEditor40
{
    /// <summary>
    /// The text of a scenario file (empty when the file is not there yet), with Save
    /// (AcceptButton: writes the file and answers OK) and Cancel (CancelButton).
    /// </summary>
    public class ScenarioForm : Form
    {
        public ScenarioForm(string caption, string path)
        {
            Text = caption;
            ClientSize = new Size(480, 320);
            StartPosition = FormStartPosition.CenterParent;

            ScenarioBox = new TextBox { Multiline = true, AcceptsReturn = true, ScrollBars = ScrollBars.Both, WordWrap = false, Dock = DockStyle.Fill };
            ScenarioBox.Text = File.Exists(path) ? File.ReadAllText(path) : string.Empty;
            Button save = new Button { Text = "Save", DialogResult = DialogResult.OK };
            save.Click += delegate { File.WriteAllText(path, ScenarioBox.Text); };
            Button cancel = new Button { Text = "Cancel", DialogResult = DialogResult.Cancel };
            FlowLayoutPanel buttons = new FlowLayoutPanel { Dock = DockStyle.Bottom, FlowDirection = FlowDirection.RightToLeft, AutoSize = true };
            buttons.Controls.Add(cancel);
            buttons.Controls.Add(save);
            Controls.Add(ScenarioBox);
            Controls.Add(buttons);
            AcceptButton = save;
            CancelButton = cancel;
        }

        /// <summary>
        /// The scenarios, one a line.
        /// </summary>
        public TextBox ScenarioBox { get; private set; }
    }
}
