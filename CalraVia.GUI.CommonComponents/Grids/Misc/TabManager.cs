/*
 * Wraps a WPF TabControl so that callers name pages by an integer id kept in each tab's Tag
 * instead of by position. Pages are added with a header and an id. Renaming finds pages by id,
 * while visibility and selection go by index. When the selection changes, the handler reads the
 * selected tab's id and raises SelectedIndexChanged.
 */
using System;
using System.Windows;
using System.Windows.Controls;

namespace CalraVia.GUI.CommonComponents.Grids.Misc
{
    /// <summary>
    /// A strip of tab pages (WPF): each page has a name and an id; selecting one raises
    /// SelectedIndexChanged with the page's id.
    /// </summary>
    public partial class TabManager : UserControl
    {
        readonly TabControl _tabs = new TabControl();

        public TabManager()
        {
            Content = _tabs;
            _tabs.SelectionChanged += Tabs_SelectionChanged;
        }

        public event EventHandler<PageManagerEventArgs> SelectedIndexChanged;

        public int SelectedPageIndex
        {
            get { return _tabs.SelectedIndex; }
            set { _tabs.SelectedIndex = value; }
        }

        public void AddPage(string name, int id)
        {
            _tabs.Items.Add(new TabItem { Header = name, Tag = id });
        }

        public void ChangePageName(string name, int id)
        {
            // Every page carrying the id is renamed, so pages sharing an id are renamed together.
            foreach (TabItem page in _tabs.Items)
                if ((int)page.Tag == id)
                    page.Header = name;
        }

        /// <summary>Shows or hides the page at the index.</summary>
        public void SetTabVisibility(bool visible, int index)
        {
            if (index >= 0 && index < _tabs.Items.Count)
                ((TabItem)_tabs.Items[index]).Visibility = visible ? Visibility.Visible : Visibility.Collapsed;
        }

        void Tabs_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // SelectionChanged bubbles up from selectors nested inside pages, so only changes made
            // by this tab control that leave a page selected are passed on.
            if (e.Source != _tabs || _tabs.SelectedItem == null)
                return;
            EventHandler<PageManagerEventArgs> handler = SelectedIndexChanged;
            if (handler != null)
                handler(this, new PageManagerEventArgs((int)((TabItem)_tabs.SelectedItem).Tag));
        }
    }
}
