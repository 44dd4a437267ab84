/*
 * Keeps a registry of docked panes by key and builds each pane with a text header, an optional
 * close button and WPF or WinForms content. Adding under a key already in use first removes the
 * old pane, so a key names at most one pane. Side panes share one split container per dock side
 * unless they ask for their own, and a side container is dropped once it is empty. Titles are
 * stored as resource keys so Localize can rewrite the headers, and SaveLayout and LoadLayout
 * snapshot and restore pane visibility.
 */
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Forms.Integration;
using System.Windows.Media;
using CalraVia.Core.Resources;
using CalraVia.GUI.CommonComponents.Misc;
using CalraVia.GUI.Template.v2;
using Telerik.Windows.Controls;

namespace CalraVia.GUI.CommonComponents.WPFCustomComponents
{
    /// <summary>
    /// The main window's docking area: one pane per component key, in a centre group or in groups docked
    /// at the left, right or bottom. A pane holds a WPF control, or a WinForms control inside a host.
    /// </summary>
    public class WpfDockingControl : UserControl
    {
        readonly RadDocking _docking = new RadDocking();
        readonly RadPaneGroup _center = new RadPaneGroup();
        readonly Dictionary<string, RadPane> _panes = new Dictionary<string, RadPane>();
        /// <summary>
        /// Title resource key per pane key, read back by Localize to rebuild the header texts.
        /// </summary>
        readonly Dictionary<string, string> _titles = new Dictionary<string, string>();
        /// <summary>
        /// Visibility snapshot taken by the last SaveLayout.
        /// </summary>
        readonly Dictionary<string, Visibility> _layout = new Dictionary<string, Visibility>();
        /// <summary>
        /// Only panes listed here react to StartBlinkingPane.
        /// </summary>
        readonly List<string> _blinkingEnabled = new List<string>();
        TxtResourceManager _resourceManager;

        public event PaneClosedEventHandler OnPaneClosed;

        public WpfDockingControl(TxtResourceManager resourceManager, BTThemeParser themeParser)
        {
            _resourceManager = resourceManager;
            _docking.Children.Add(_center);
            Content = _docking;
            themeParser.ApplyTheme(this);
        }

        public void AddControlToCenter(string key, object control, string title)
        {
            RemoveControl(key);
            _center.Items.Add(CreatePane(key, control, title, false));
        }

        public void AddControlToSide(string key, object control, Anchorages anchorage, string title, double size, bool canFloat, bool canPin, bool canClose, bool isPinned, bool ownGroup)
        {
            RemoveControl(key);
            // Anything but Right or Bottom, including Center and DOCKED, docks to the left.
            Dock dock = anchorage == Anchorages.Right ? Dock.Right : anchorage == Anchorages.Bottom ? Dock.Bottom : Dock.Left;
            // With ownGroup false, the pane joins the existing container on the same side. The
            // size is used only when a container is created, so later panes on that side do not
            // change it.
            RadSplitContainer container = ownGroup ? null : _docking.Children.OfType<RadSplitContainer>().FirstOrDefault(c => DockPanel.GetDock(c) == dock);
            if (container == null)
            {
                container = new RadSplitContainer();
                DockPanel.SetDock(container, dock);
                if (dock == Dock.Bottom)
                    container.Height = size;
                else
                    container.Width = size;
                container.Children.Add(new RadPaneGroup());
                // Inserting before the last child keeps the centre group last, because it was
                // added first and every container goes in front of it.
                _docking.Children.Insert(_docking.Children.Count - 1, container);
            }
            ((RadPaneGroup)container.Children[0]).Items.Add(CreatePane(key, control, title, canClose));
        }

        public void RemoveControl(string key)
        {
            RadPane pane;
            if (!_panes.TryGetValue(key, out pane))
                return;
            var group = (RadPaneGroup)pane.Parent;
            group.Items.Remove(pane);
            _panes.Remove(key);
            // A side container left with no panes is removed; the centre group stays even when
            // empty.
            if (group != _center && group.Items.Count == 0)
                _docking.Children.Remove((UIElement)group.Parent);
        }

        public void SetControlVisibilty(string key, bool isVisible)
        {
            RadPane pane;
            if (!_panes.TryGetValue(key, out pane))
                return;
            pane.Visibility = isVisible ? Visibility.Visible : Visibility.Collapsed;
            // Showing a pane also selects it, which brings it to the front of its group.
            if (isVisible)
                pane.IsSelected = true;
        }

        public void ShowPanel(string key)
        {
            SetControlVisibilty(key, true);
        }

        public void SetBlinkingEnabledPane(string key)
        {
            if (!_blinkingEnabled.Contains(key))
                _blinkingEnabled.Add(key);
        }

        /// <summary>Marks the header of a pane that may blink: red for errors, orange for warnings, plain for none.</summary>
        public void StartBlinkingPane(string key, BlinkType blinkType)
        {
            RadPane pane;
            // Keys never passed to SetBlinkingEnabledPane, and keys without a pane, are ignored.
            if (!_blinkingEnabled.Contains(key) || !_panes.TryGetValue(key, out pane))
                return;
            pane.Foreground = blinkType == BlinkType.Errors ? Brushes.Red : blinkType == BlinkType.Warnings ? Brushes.Orange : SystemColors.ControlTextBrush;
        }

        /// <summary>Keeps which panes are shown, for LoadLayout to bring back.</summary>
        public void SaveLayout()
        {
            _layout.Clear();
            foreach (var pane in _panes)
                _layout[pane.Key] = pane.Value.Visibility;
        }

        public void LoadLayout()
        {
            // Only panes in the last snapshot are touched, and keys removed since then are skipped
            // by SetControlVisibilty; panes added after SaveLayout keep their state.
            foreach (var entry in _layout)
                SetControlVisibilty(entry.Key, entry.Value == Visibility.Visible);
        }

        /// <summary>Titles are resource keys: shows them in the language of the resource manager.</summary>
        public void Localize(TxtResourceManager resourceManager)
        {
            _resourceManager = resourceManager;
            // Depends on the header built by CreatePane: a StackPanel whose first child is the
            // title TextBlock.
            foreach (var pane in _panes)
                ((TextBlock)((StackPanel)pane.Value.Header).Children[0]).Text = Text(_titles[pane.Key]);
        }

        string Text(string key)
        {
            string text = _resourceManager == null || string.IsNullOrEmpty(key) ? null : _resourceManager.GetString(key);
            // A missing or empty translation falls back to the key, so a title "paneLog" with no
            // resource entry is shown as "paneLog".
            return string.IsNullOrEmpty(text) ? key : text;
        }

        RadPane CreatePane(string key, object control, string title, bool canClose)
        {
            var header = new StackPanel { Orientation = Orientation.Horizontal };
            header.Children.Add(new TextBlock { Text = Text(title) });
            if (canClose)
            {
                var close = new Button { Content = "x", Margin = new Thickness(4, 0, 0, 0), Padding = new Thickness(2, 0, 2, 0) };
                close.Click += (s, e) =>
                {
                    // Closing only hides the pane; it stays registered, so ShowPanel or LoadLayout
                    // can bring it back.
                    SetControlVisibilty(key, false);
                    if (OnPaneClosed != null)
                        OnPaneClosed(key);
                };
                header.Children.Add(close);
            }
            // A WPF UIElement is used as it is; any other content is cast to a WinForms Control
            // and wrapped in a WindowsFormsHost.
            var pane = new RadPane
            {
                Header = header,
                Content = control as UIElement ?? new WindowsFormsHost { Child = (System.Windows.Forms.Control)control }
            };
            _panes[key] = pane;
            _titles[key] = title;
            return pane;
        }
    }
}
