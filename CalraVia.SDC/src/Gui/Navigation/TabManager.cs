using System;
using System.Windows.Forms;
using CalraVia.GUI.CommonComponents.Grids.Misc;

namespace CalraVia.SDC.Gui.Navigation
{
    /// <summary>
    /// Tab strip of the steps: one page per step, the selected page is the step shown.
    /// </summary>
    public class TabManager : UserControl
    {
        /// <summary>
        /// Raised whenever the selected page changes, by the user or by SelectedPageIndex.
        /// </summary>
        public event EventHandler<PageManagerEventArgs> SelectedIndexChanged;

        private TabControl _tabs;
        private int _selectedPageIndex = -1;

        public TabManager()
        {
            _tabs = new TabControl();
            _tabs.Dock = DockStyle.Fill;
            _tabs.SelectedIndexChanged += new EventHandler(_tabs_SelectedIndexChanged);
            this.Controls.Add(_tabs);
            this.Dock = DockStyle.Fill;
        }

        /// <summary>
        /// Zero based index of the selected page. Setting another index selects that page and
        /// raises SelectedIndexChanged.
        /// </summary>
        public int SelectedPageIndex
        {
            get { return _selectedPageIndex; }
            set
            {
                if (value == _selectedPageIndex)
                {
                    return;
                }

                _selectedPageIndex = value;
                _tabs.SelectedIndex = value;

                if (SelectedIndexChanged != null)
                {
                    SelectedIndexChanged(this, new PageManagerEventArgs(value));
                }
            }
        }

        public void AddPage(string title)
        {
            _tabs.TabPages.Add(new TabPage(title));
        }

        public void DoDispose()
        {
            _tabs.SelectedIndexChanged -= new EventHandler(_tabs_SelectedIndexChanged);
            this.Dispose();
        }

        private void _tabs_SelectedIndexChanged(object sender, EventArgs e)
        {
            this.SelectedPageIndex = _tabs.SelectedIndex;
        }
    }
}
