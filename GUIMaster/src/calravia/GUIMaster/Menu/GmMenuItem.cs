using System;
using System.Collections.Generic;
using CalraVia.GUI.CommonComponents.WPFCustomComponents;

namespace CalraVia.GUIMaster.Menu
{
    // The class is a wrapper for a Command
    // which contains additional members (Children of the menu).
    internal class GmMenuItem
    {
        #region Ctor.

        // Private ctor, shared by the other constructors.
        private GmMenuItem() 
        {
            Children = new GmMenuItem[0];
            IsLanguage = false;
            IsLastSeparator = false;
        }

        // Normal ctor.
        internal GmMenuItem(string key, Command command)
            : this()
        {
            Key = key;
            Command = command;

            // By default all the commands are "used".
            // If a command is not used, UnUsed
            // property has to be set to true.
            UnUsed = false;
        }

        // Normal ctor.
        internal GmMenuItem(string key, IDictionary<string, Command> commands)
            : this(key, commands[key])
        { }

        #endregion

        #region Fields.

        private bool _unUsed;

        #endregion

        #region Properties.

        // Determines whether a menu is a language menu.
        internal bool IsLanguage { get; set; }

        // String key of the dictionary.
        // Used to create localized strings.
        internal string Key { get; set; }

        internal Command Command { get; set; }

        // Items to display in submenu.
        internal GmMenuItem[] Children { get; set; }

        internal bool IsSeparator
        {
            get {
                return Command.IsSeparator; }
        }

        internal bool IsLastSeparator { get; set; }

        #endregion

        #region Internal methods.

        internal bool UnUsed
        {
            get { return _unUsed; }
            
            set
            {
                _unUsed = value;

                // If item is unused,
                // do not display it!
                if (_unUsed)
                {
                    Command.IsVisible = false;
                }
            }
        }

        // Recursively sets the visibility of command (and its children).
        // !! Don't change visibility of an unused command !!
        internal void SetVisibility(bool visible)
        {
            Command.IsVisible = visible && !_unUsed;

            foreach (var child in Children)
            {
                child.SetVisibility(visible);
            }
        }

        #endregion
    }
}
