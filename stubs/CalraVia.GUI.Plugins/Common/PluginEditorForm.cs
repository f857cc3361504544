// Stand-in for the product's plug-in editor library (CalraVia.GUI.Plugins): the dialog every editor
// shows.
using System.Drawing;
using System.Windows.Forms;

namespace CalraVia.GUI.Plugins.Common
{
    /// <summary>
    /// The value in a text box, with Apply (AcceptButton, answers OK) and Cancel (CancelButton).
    /// </summary>
    public class PluginEditorForm : Form
    {
        public PluginEditorForm(string title, string value)
        {
            Text = title;
            ClientSize = new Size(360, 200);
            StartPosition = FormStartPosition.CenterParent;
            MinimizeBox = false;
            ShowInTaskbar = false;

            ValueBox = new TextBox { Multiline = true, ScrollBars = ScrollBars.Vertical, Dock = DockStyle.Fill, Text = value };
            Button apply = new Button { Text = "Apply", DialogResult = DialogResult.OK };
            Button cancel = new Button { Text = "Cancel", DialogResult = DialogResult.Cancel };
            FlowLayoutPanel buttons = new FlowLayoutPanel { Dock = DockStyle.Bottom, FlowDirection = FlowDirection.RightToLeft, AutoSize = true };
            buttons.Controls.Add(cancel);
            buttons.Controls.Add(apply);
            Controls.Add(ValueBox);
            Controls.Add(buttons);
            AcceptButton = apply;
            CancelButton = cancel;
        }

        /// <summary>
        /// The value being edited.
        /// </summary>
        public TextBox ValueBox { get; private set; }
    }
}
