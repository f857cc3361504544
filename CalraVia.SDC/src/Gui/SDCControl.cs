/*
 * Hosts the SDC layout as a user control. The designer part builds a two-row table whose top row
 * holds the control area, and the constructor then tags both panels, fills the parent and turns on
 * double-buffered painting.
 */
using System.Windows.Forms;
using CalraVia.Core.SDCCore;
using CalraVia.Core.Utils;
using CalraVia.SDC.Manager;
using CalraVia.SDC.Utility;

using System.Drawing.Drawing2D;
using System.Resources;
using CalraVia.SDC.Model;
namespace CalraVia.SDC.Gui
{
    public partial class SDCControl : UserControl
    {
        public SDCControl()
        {
            InitializeComponent();
            // Must come after InitializeComponent, because both panels are created there and are
            // null before it.
            InitializeTags();
            Dock = DockStyle.Fill;
            // Together these three styles make the control paint itself through a back buffer,
            // inside WM_PAINT only, which limits flicker on resize.
            SetStyle(ControlStyles.UserPaint, true);
            SetStyle(ControlStyles.AllPaintingInWmPaint, true);
            SetStyle(ControlStyles.OptimizedDoubleBuffer, true);
        }

        /// <summary>
        /// Initiallizing tags for localization
        /// </summary>
        private void InitializeTags()
        {
            sdcLayoutPanel.Tag = "standardForm/tableLayoutPanel";
            controlArea.Tag = "standardForm/tableLayoutPanel";
        }


        #region Lavorazione variabili handle di Windows  Form generata

        /// <summary>
        /// Pulire le risorse in uso.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #endregion


    }

}
