/*
 * Wraps a TabControl that shows a dynamic node's pages. The _muted flag stops SelectedIndexChanged
 * from being raised while AddPages, SetSelectedPageIndex, ResetPageManager and MovePage change the
 * tabs, so those changes are not reported as user selections. Setting SelectedPageIndex directly
 * is not muted. A mouse press and release on different tabs is turned into MovePage, but only when
 * reordering was allowed at construction.
 */
namespace CalraVia.GalviVex.Managers
{
    using System.Collections.Generic;
    using System.Windows.Forms;
    using CalraVia.GalviVex.Gui.DynamicGrid.Managers;
    using CalraVia.GUI.CommonComponents.Grids.Misc;
    using DevComponents.DotNetBar;

    /// <summary>
    /// The tab pages of a dynamic node's grid: a tab strip whose selection raises
    /// SelectedIndexChanged (with the page's index) and whose tabs, when reordering is allowed,
    /// the user drags to another place (PageMoved).
    /// </summary>
    internal class TabManager
    {
        private readonly TabControl _tabs = new TabControl { Dock = DockStyle.Top, Height = 22 };
        private readonly bool _canReorderTabs;
        private bool _muted;
        /// <summary>
        /// Holds the index of the tab under the last mouse press, or -1 when there is none. Every
        /// MouseUp resets it.
        /// </summary>
        private int _dragIndex = -1;

        internal event TabManagerEventHandler SelectedIndexChanged;
        internal event TabManagerPageMovedEventHandler PageMoved;

        internal TabManager(bool canReorderTabs)
        {
            _canReorderTabs = canReorderTabs;
            _tabs.SelectedIndexChanged += (s, e) =>
            {
                // A selected index of -1, meaning no page, is not reported.
                if (!_muted && _tabs.SelectedIndex >= 0 && SelectedIndexChanged != null)
                    SelectedIndexChanged(this, new PageManagerEventArgs(_tabs.SelectedIndex));
            };
            _tabs.MouseDown += (s, e) => _dragIndex = TabAt(e.X, e.Y);
            _tabs.MouseUp += (s, e) =>
            {
                int target = TabAt(e.X, e.Y);
                // Example: pressing on tab 0 and releasing on tab 2 moves that page to index 2.
                // Releasing outside the tabs, or on the same tab, does nothing.
                if (_canReorderTabs && _dragIndex >= 0 && target >= 0 && target != _dragIndex)
                    MovePage(_dragIndex, target);
                _dragIndex = -1;
            };
        }

        internal Control GetTabManagerInstance
        {
            get { return _tabs; }
        }

        internal bool SetVisible
        {
            set { _tabs.Visible = value; }
        }

        internal int SelectedPageIndex
        {
            get { return _tabs.SelectedIndex; }
            // Unlike SetSelectedPageIndex, this setter is not muted, so a change raises
            // SelectedIndexChanged.
            set { _tabs.SelectedIndex = value; }
        }

        internal void AddPages(List<string> names)
        {
            _muted = true;
            names.ForEach(name => _tabs.TabPages.Add(new TabPage(name)));
            _muted = false;
        }

        /// <summary>Selects the page without raising SelectedIndexChanged.</summary>
        internal void SetSelectedPageIndex(int index)
        {
            _muted = true;
            _tabs.SelectedIndex = index;
            _muted = false;
        }

        internal void ResetPageManager()
        {
            _muted = true;
            _tabs.TabPages.Clear();
            _muted = false;
        }

        /// <summary>Puts the page at oldIndex to newIndex and raises PageMoved.</summary>
        internal void MovePage(int oldIndex, int newIndex)
        {
            // Muted so the remove, insert and reselect steps do not report their in-between
            // selections. PageMoved is raised only after unmuting.
            _muted = true;
            TabPage page = _tabs.TabPages[oldIndex];
            _tabs.TabPages.RemoveAt(oldIndex);
            // newIndex counts after the removal, so moving 0 to 2 in A,B,C gives B,C,A.
            _tabs.TabPages.Insert(newIndex, page);
            _tabs.SelectedIndex = newIndex;
            _muted = false;
            if (PageMoved != null)
                PageMoved(new TabStripTabMovedEventArgs(oldIndex, newIndex));
        }

        private int TabAt(int x, int y)
        {
            // Returns the first tab whose header rectangle contains the point, or -1 if none does.
            for (int i = 0; i < _tabs.TabCount; i++)
                if (_tabs.GetTabRect(i).Contains(x, y))
                    return i;
            return -1;
        }

        internal void Refresh()
        {
            _tabs.Refresh();
        }

        internal void Invalidate()
        {
            _tabs.Invalidate();
        }

        internal bool GetInvokeRequired()
        {
            return _tabs.InvokeRequired;
        }

        internal void Dispose()
        {
            _tabs.Dispose();
        }
    }
}
