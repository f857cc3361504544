// Stand-in for the status bar control of the Janus WinForms suite (Janus.Windows.UI.StatusBar.UIStatusBar),
// which no package registry serves. Only what the main window's status bar manager uses is here: panels
// found by key, each showing a text, an image or a hosted control, laid out left to right over WinForms.
using System;
using System.Windows.Forms;

namespace Janus.Windows.UI.StatusBar
{
    /// <summary>
    /// A bar docked at the bottom of its form: the visible panels side by side, each as wide as its
    /// Width, the Spring panels sharing what is left.
    /// </summary>
    public class UIStatusBar : Control
    {
        private readonly ToolTip _toolTip = new ToolTip();

        public UIStatusBar()
        {
            Panels = new UIStatusBarPanelCollection(this);
            Dock = DockStyle.Bottom;
            Height = 24;
        }

        public UIStatusBarPanelCollection Panels { get; private set; }

        internal void SetToolTip(Control host, string text)
        {
            _toolTip.SetToolTip(host, text);
        }

        protected override void OnLayout(LayoutEventArgs levent)
        {
            base.OnLayout(levent);

            int fixedWidth = 0;
            int springs = 0;
            foreach (UIStatusBarPanel panel in Panels)
            {
                if (!panel.Visible)
                    continue;
                if (panel.Spring)
                    springs++;
                else
                    fixedWidth += panel.Width;
            }

            int spare = Math.Max(0, ClientSize.Width - fixedWidth);
            int x = 0;
            foreach (UIStatusBarPanel panel in Panels)
            {
                if (!panel.Visible)
                    continue;
                int width = panel.Spring ? spare / springs : panel.Width;
                panel.Host.SetBounds(x, 0, width, ClientSize.Height);
                x += width;
            }
        }
    }
}
