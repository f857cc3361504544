using System.Windows.Forms;

namespace CalraVia.GalviVex.Gui
{
    /// <summary>
    /// The control of the component: holds the property grid and the tabbed grid, one of them
    /// shown at a time.
    /// </summary>
    internal class GalviVex : UserControl
    {
        internal GalviVex()
        {
            Tag = "galvivex";
            Dock = DockStyle.Fill;
        }

        /// <summary>
        /// Adds a control that fills the container.
        /// </summary>
        internal void AddControl(Control control)
        {
            control.Dock = DockStyle.Fill;
            Controls.Add(control);
        }

        internal bool GetInvokeRequired()
        {
            return InvokeRequired;
        }
    }
}
