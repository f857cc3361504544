/*
 * Holds the path of the default configuration file, taken from the application's startup
 * directory.
 */
#region

using System;
using System.Windows.Forms;

#endregion

namespace Nit.Pelsario.Harness
{
    public partial class HarnessForm : Form
    {
        #region Fields

        static String DefaultXMLFilePath = Application.StartupPath + "\\Default_CFG.PELSARIO";

        #endregion
    }
}
