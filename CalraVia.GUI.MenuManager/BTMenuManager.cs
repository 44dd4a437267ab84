/*
 * A single shared instance caches ribbons by menu key and keeps the enabled, visible and
 * group-visible state of elements in dictionaries keyed by element key. Every built button, toggle
 * or keyed group is registered under its key and gets the stored state at once; later state
 * changes update every registered element for that key. Disable overrides the per-key enabled
 * state without erasing it. Clicks become events, and view toggles changed from code are marked
 * through their Tag so that they raise no event.
 */
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Xml;

namespace CalraVia.GUI.MenuManager
{
    /// <summary>
    /// Builds the main window's ribbons from Menus.xml beside this assembly
    /// (menus/menu[@key]/tab[@name,@title]/group[@key,@title]/button|toggle[@key,@title]) and adds to each a
    /// view tab (a toggle per pane, a reset button, a button per pane group, a button per language).
    /// It keeps the enabled and visible state of every element by key, also for ribbons not built yet,
    /// and raises an event for each click.
    /// </summary>
    public class BTMenuManager
    {
        const string ViewTabName = "view";
        const string ResetViewKey = "resetView";

        /// <summary>
        /// Single instance for the process, created by GetInstance.
        /// </summary>
        static BTMenuManager _instance;

        readonly string _language;
        readonly List<CultureInfo> _cultures;
        readonly List<ViewItem> _viewItems;
        readonly List<GroupItem> _groupItems;
        /// <summary>
        /// Per-key states; a key with no entry counts as enabled or visible.
        /// </summary>
        readonly Dictionary<string, bool> _enabled = new Dictionary<string, bool>();
        readonly Dictionary<string, bool> _visible = new Dictionary<string, bool>();
        readonly Dictionary<string, bool> _groupVisible = new Dictionary<string, bool>();
        readonly Dictionary<string, object> _ribbons = new Dictionary<string, object>();
        // ribbon elements by key (buttons, toggles, groups), kept as object so that the state above works without WPF
        readonly Dictionary<string, List<object>> _elements = new Dictionary<string, List<object>>();
        /// <summary>
        /// Set by Disable; while it is true, every registered element is disabled whatever _enabled
        /// holds.
        /// </summary>
        bool _locked;
        string _applicationName;

        public event MenuButtonClickedEventHandler ButtonClicked;
        public event MenuButtonClickedEventHandler LanguageButtonClicked;
        public event ResetViewEventHandler ResetViewButtonClicked;
        public event MenuToggleEventHandler ViewItemButtonToggled;
        public event MenuToggleEventHandler ToggleButtonClicked;
        public event GroupItemClickedEventHandler GroupItemButtonClicked;

        BTMenuManager(string language, List<CultureInfo> cultures, List<ViewItem> viewItems, List<GroupItem> groupItems)
        {
            _language = language;
            _cultures = cultures;
            _viewItems = viewItems;
            _groupItems = groupItems;
        }

        public static BTMenuManager GetInstance(string language, List<CultureInfo> cultures, List<ViewItem> viewItems, List<GroupItem> groupItems)
        {
            // The arguments are used only on the first call; later calls return the existing
            // instance with its original language, cultures and items.
            return _instance ?? (_instance = new BTMenuManager(language, cultures, viewItems, groupItems));
        }

        /// <summary>The ribbon of the menu key, built once; null when Menus.xml has no such menu.</summary>
        public UserControl GetRibbon(string key)
        {
            object ribbon;
            // A menu that is not found is not cached, so each such call reads Menus.xml again.
            if (!_ribbons.TryGetValue(key ?? string.Empty, out ribbon))
            {
                XmlNode menu = LoadMenu(key);
                if (menu == null)
                    return null;
                ribbon = BuildRibbon(menu);
                _ribbons[key] = ribbon;
            }
            return (UserControl)ribbon;
        }

        public void Enable()
        {
            _locked = false;
            ApplyAll();
        }

        public void Disable()
        {
            // The per-key entries are kept, so Enable brings back each element's own state: a key
            // disabled with DisableElements stays disabled after Enable.
            _locked = true;
            ApplyAll();
        }

        public void EnableElements(List<string> keys)
        {
            Set(_enabled, keys, true);
        }

        public void DisableElements(List<string> keys)
        {
            Set(_enabled, keys, false);
        }

        public void ShowElements(List<string> keys)
        {
            Set(_visible, keys, true);
        }

        public void HideElements(List<string> keys)
        {
            Set(_visible, keys, false);
        }

        public void SetMenuGroupVisibility(string key, bool visible)
        {
            // Group visibility is a separate dictionary under the same keys, and Apply hides an
            // element when either dictionary holds false for it.
            Set(_groupVisible, new List<string> { key }, visible);
        }

        public void SetSelectedTab(string menuKey, string tabName)
        {
            // Builds the ribbon if it does not exist yet.
            UserControl ribbon = GetRibbon(menuKey);
            if (ribbon == null)
                return;
            // Relies on the layout from BuildRibbon, with the title TextBlock first and the
            // TabControl second. Tab names are the XML name attributes plus "view".
            foreach (TabItem tab in ((TabControl)((DockPanel)ribbon.Content).Children[1]).Items)
                if (tab.Name == tabName)
                    tab.IsSelected = true;
        }

        public void SetApplicationName(string name)
        {
            _applicationName = name;
            // Only ribbons already built are updated here; ribbons built later take the name in
            // BuildRibbon.
            foreach (UserControl ribbon in _ribbons.Values)
                ((TextBlock)((DockPanel)ribbon.Content).Children[0]).Text = name;
        }

        public void LocalizeViewItems(List<ViewItem> viewItems)
        {
            // Sets the content of every element registered under the item's key, which replaces
            // the text of the matching view toggle.
            foreach (ViewItem item in viewItems)
                foreach (ContentControl control in Elements(item.Key))
                    control.Content = item.Title;
        }

        public void LocalizeGroupItems(List<GroupItem> groupItems)
        {
            foreach (GroupItem item in groupItems)
                foreach (ContentControl control in Elements(item.Name))
                    control.Content = item.Title;
        }

        /// <summary>Checks or unchecks a view item (a pane closed by the user) without raising ViewItemButtonToggled.</summary>
        public void ChangeViewItemState(string key, bool isChecked)
        {
            // The model item is updated too, so a ribbon built later starts with the same check
            // state.
            ViewItem item = _viewItems.Find(v => v.Key == key);
            if (item != null)
                item.IsChecked = isChecked;
            foreach (object element in Elements(key))
                SetChecked(element, isChecked);
        }

        void SetChecked(object element, bool isChecked)
        {
            var toggle = (ToggleButton)element;
            // A Tag of true marks the change as coming from code; ViewItemToggled sees it and
            // returns before raising ViewItemButtonToggled.
            toggle.Tag = true;
            toggle.IsChecked = isChecked;
            toggle.Tag = null;
        }

        void Set(Dictionary<string, bool> states, List<string> keys, bool value)
        {
            foreach (string key in keys)
            {
                // The state is stored even when no element has the key yet, so Register applies it
                // when the element is built later.
                states[key] = value;
                foreach (object element in Elements(key))
                    Apply(key, element);
            }
        }

        void ApplyAll()
        {
            foreach (var entry in _elements)
                foreach (object element in entry.Value)
                    Apply(entry.Key, element);
        }

        void Apply(string key, object element)
        {
            var control = (FrameworkElement)element;
            bool value;
            // Enabled unless the manager is locked or the key is explicitly disabled.
            control.IsEnabled = !_locked && (!_enabled.TryGetValue(key, out value) || value);
            // Example: after ShowElements with "x" and then SetMenuGroupVisibility("x", false), x
            // is collapsed, because a false in either dictionary hides it.
            bool shown = (!_visible.TryGetValue(key, out value) || value) && (!_groupVisible.TryGetValue(key, out value) || value);
            control.Visibility = shown ? Visibility.Visible : Visibility.Collapsed;
        }

        List<object> Elements(string key)
        {
            List<object> list;
            // An unknown key gives an empty list, so the callers' loops do nothing.
            return _elements.TryGetValue(key, out list) ? list : new List<object>();
        }

        void Register(string key, object element)
        {
            if (!_elements.ContainsKey(key))
                _elements[key] = new List<object>();
            // Several elements may share a key, such as the same button key in two ribbons, and
            // all of them follow that key's state.
            _elements[key].Add(element);
            // Applies any state that was set before the element existed.
            Apply(key, element);
        }

        static XmlNode LoadMenu(string key)
        {
            // Menus.xml is read from the folder of this assembly on each call.
            string path = Path.Combine(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), "Menus.xml");
            if (!File.Exists(path))
                return null;
            var doc = new XmlDocument();
            doc.Load(path);
            // Returns null when no menu element has a matching key attribute.
            return doc.SelectSingleNode(string.Format("menus/menu[@key='{0}']", key));
        }

        object BuildRibbon(XmlNode menu)
        {
            var tabs = new TabControl();
            foreach (XmlNode tabNode in menu.SelectNodes("tab"))
            {
                var groups = new StackPanel { Orientation = Orientation.Horizontal };
                foreach (XmlNode groupNode in tabNode.SelectNodes("group"))
                {
                    var buttons = new StackPanel { Orientation = Orientation.Horizontal };
                    // Each element child of a group becomes a button. An element named toggle
                    // becomes a ToggleButton and any other name a plain Button, and each one needs
                    // a key attribute.
                    foreach (XmlNode buttonNode in groupNode.ChildNodes.OfType<XmlElement>())
                        buttons.Children.Add((UIElement)CreateButton(buttonNode.Attributes["key"].Value, Title(buttonNode), buttonNode.Name == "toggle"));
                    var group = new GroupBox { Header = Title(groupNode), Content = buttons };
                    // Groups are registered only when they carry a key, so only keyed groups
                    // follow ShowElements, HideElements and SetMenuGroupVisibility.
                    if (groupNode.Attributes["key"] != null)
                        Register(groupNode.Attributes["key"].Value, group);
                    groups.Children.Add(group);
                }
                tabs.Items.Add(new TabItem { Name = tabNode.Attributes["name"].Value, Header = Title(tabNode), Content = groups });
            }
            // The view tab always comes after the XML tabs and is named "view".
            tabs.Items.Add(new TabItem { Name = ViewTabName, Header = "View", Content = BuildViewTab() });

            var ribbon = new DockPanel();
            // Uses the name known at build time.
            var title = new TextBlock { Text = _applicationName };
            DockPanel.SetDock(title, Dock.Top);
            ribbon.Children.Add(title);
            ribbon.Children.Add(tabs);
            return new UserControl { Content = ribbon };
        }

        StackPanel BuildViewTab()
        {
            var panel = new StackPanel { Orientation = Orientation.Horizontal };
            foreach (ViewItem item in _viewItems)
            {
                var toggle = new ToggleButton { Content = item.Title, IsChecked = item.IsChecked };
                // Per-toggle copy captured by the two handlers.
                string key = item.Key;
                toggle.Checked += (s, e) => ViewItemToggled(toggle, key, true);
                toggle.Unchecked += (s, e) => ViewItemToggled(toggle, key, false);
                Register(key, toggle);
                panel.Children.Add(toggle);
            }
            var reset = new Button { Content = "Reset" };
            reset.Click += (s, e) => ResetView();
            Register(ResetViewKey, reset);
            panel.Children.Add(reset);
            foreach (GroupItem group in _groupItems)
            {
                var button = new Button { Content = group.Title };
                GroupItem clicked = group;
                button.Click += (s, e) =>
                {
                    if (GroupItemButtonClicked != null)
                        GroupItemButtonClicked(this, _viewItems, clicked);
                };
                Register(group.Name, button);
                panel.Children.Add(button);
            }
            foreach (CultureInfo culture in _cultures)
            {
                // Culture names use a hyphen and the language code an underscore, so "it-IT"
                // becomes "it_IT" before the comparison.
                var button = new ToggleButton { Content = culture.NativeName, IsChecked = culture.Name.Replace('-', '_') == _language };
                string code = culture.Name;
                button.Click += (s, e) =>
                {
                    if (LanguageButtonClicked != null)
                        LanguageButtonClicked(this, code);
                };
                // Language buttons are not registered, so the lock and the per-key states do not
                // apply to them.
                panel.Children.Add(button);
            }
            return panel;
        }

        void ViewItemToggled(ToggleButton toggle, string key, bool isChecked)
        {
            // A non-null Tag means SetChecked is changing the state from code.
            if (toggle.Tag != null)
                return;
            ViewItem item = _viewItems.Find(v => v.Key == key);
            item.IsChecked = isChecked;
            if (ViewItemButtonToggled != null)
                ViewItemButtonToggled(this, key, isChecked);
        }

        void ResetView()
        {
            // Goes through ChangeViewItemState, so no per-item toggle events fire; a single
            // ResetViewButtonClicked follows with the whole list.
            foreach (ViewItem item in _viewItems)
                ChangeViewItemState(item.Key, true);
            if (ResetViewButtonClicked != null)
                ResetViewButtonClicked(this, _viewItems);
        }

        object CreateButton(string key, string title, bool isToggle)
        {
            ButtonBase button;
            if (isToggle)
            {
                var toggle = new ToggleButton { Content = title };
                // Click fires after the toggle has changed state, so IsChecked holds the new
                // value; a null state is reported as false.
                toggle.Click += (s, e) =>
                {
                    if (ToggleButtonClicked != null)
                        ToggleButtonClicked(this, key, toggle.IsChecked == true);
                };
                button = toggle;
            }
            else
            {
                button = new Button { Content = title };
                button.Click += (s, e) =>
                {
                    if (ButtonClicked != null)
                        ButtonClicked(this, key);
                };
            }
            button.Margin = new Thickness(2);
            // Registering applies any state already stored for the key.
            Register(key, button);
            return button;
        }

        static string Title(XmlNode node)
        {
            // Falls back to the key attribute when there is no title.
            return node.Attributes["title"] != null ? node.Attributes["title"].Value : node.Attributes["key"].Value;
        }
    }
}
