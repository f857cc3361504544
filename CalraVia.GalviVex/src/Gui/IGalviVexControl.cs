using System.Windows.Forms;

namespace CalraVia.GalviVex.Gui
{
    /// <summary>
    /// A view of the component placed in its container.
    /// </summary>
    internal interface IGalviVexControl
    {
        bool GetInvokeRequired();

        Control GetControl();
    }
}
