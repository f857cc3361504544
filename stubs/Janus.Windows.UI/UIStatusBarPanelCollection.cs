// Stand-in for the panel collection of the Janus status bar (Janus.Windows.UI.StatusBar), which no package
// registry serves: the panels of one bar, in order, found by index or key.
using System.Collections;
using System.Collections.Generic;

namespace Janus.Windows.UI.StatusBar
{
    /// <summary>
    /// The panels of a UIStatusBar, left to right in the order they were added.
    /// </summary>
    public class UIStatusBarPanelCollection : IEnumerable<UIStatusBarPanel>
    {
        private readonly UIStatusBar _owner;
        private readonly List<UIStatusBarPanel> _panels = new List<UIStatusBarPanel>();

        internal UIStatusBarPanelCollection(UIStatusBar owner)
        {
            _owner = owner;
        }

        public int Count
        {
            get { return _panels.Count; }
        }

        public UIStatusBarPanel this[int index]
        {
            get { return _panels[index]; }
        }

        /// <summary>
        /// The panel with that key, or null when there is none.
        /// </summary>
        public UIStatusBarPanel this[string key]
        {
            get { return _panels.Find(p => p.Key == key); }
        }

        public void Add(UIStatusBarPanel panel)
        {
            _panels.Add(panel);
            panel.Attach(_owner);
            _owner.PerformLayout();
        }

        public void AddRange(UIStatusBarPanel[] panels)
        {
            foreach (UIStatusBarPanel panel in panels)
                Add(panel);
        }

        public IEnumerator<UIStatusBarPanel> GetEnumerator()
        {
            return _panels.GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }
    }
}
