using System.Windows.Forms;

namespace calravia.GUIMaster
{
    /// <summary>
    /// The main window, for the dialogs and managers that need it.
    /// </summary>
    internal static class AppHelper
    {
        internal static Form AppMainForm { get; set; }
    }
}
