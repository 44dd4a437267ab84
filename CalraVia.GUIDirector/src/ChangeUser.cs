/*
 * Builds a session-picker dialog in code: a text line, a combo of the four localized session
 * names, and OK and Cancel buttons. Init must run before the dialog is shown, because it fills the
 * combo and selects the current session. OK copies the selected index into NewUser, and CleanUp
 * empties the combo.
 */
using System.Windows;
using System.Windows.Controls;
using CalraVia.GUI.CommonComponents.WPFCustomComponents;
using CalraVia.GUIDirector.Localization;

namespace CalraVia.GUIDirector
{
    /// <summary>The dialog of the device catalogue where the user chooses the session (login level 0-3) to work in.</summary>
    public class ChangeUser : BTWindow
    {
        /// <summary>
        /// The position in this array is the session level, 0 to 3, so the combo's SelectedIndex
        /// maps straight to NewUser.
        /// </summary>
        private static readonly string[] _userKeys = { "ChangeUser.General", "ChangeUser.CustomerSession", "ChangeUser.PrivateSession", "ChangeUser.FactorySession" };
        private readonly ComboBox _users = new ComboBox();
        internal readonly TextBlock txtCurrentUser = new TextBlock();

        public ChangeUser()
        {
            var ok = new Button { Content = Localize.GetString("DeviceCatalogue.Confirm"), IsDefault = true };
            // Setting DialogResult closes the window and makes ShowDialog return true.
            ok.Click += (s, e) => { NewUser = _users.SelectedIndex; DialogResult = true; };
            var cancel = new Button { Content = Localize.GetString("DeviceCatalogue.Cancel"), IsCancel = true };
            var panel = new StackPanel();
            foreach (UIElement element in new UIElement[] { txtCurrentUser, _users, ok, cancel })
                panel.Children.Add(element);
            Content = panel;
            SizeToContent = SizeToContent.WidthAndHeight;
        }

        /// <summary>The session chosen (with OK).</summary>
        public int NewUser { get; private set; }

        public bool Init(int currentUser)
        {
            Header = Localize.GetString("DeviceCatalogue.User");
            foreach (string key in _userKeys)
                _users.Items.Add(Localize.GetString(key));
            // A session outside 0-3 leaves the combo filled but with nothing selected, and Init
            // returns false.
            if (currentUser < 0 || currentUser >= _userKeys.Length)
                return false;
            _users.SelectedIndex = NewUser = currentUser;
            return true;
        }

        public bool CleanUp()
        {
            // Without this, a second Init on the same window would add the session names a second
            // time.
            _users.Items.Clear();
            return true;
        }
    }
}
