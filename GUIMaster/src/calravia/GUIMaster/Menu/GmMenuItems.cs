/*
 * Builds the application's fixed main-menu tree. CreateMenuItems creates each item through the
 * GmMenuItem(string, IDictionary) constructor, which fetches that item's Command from the supplied
 * dictionary with commands[key]. It then groups the children under nine top-level items and
 * returns them in a fixed order, and the constructor stores that array in ParentMenus. Each
 * "FinalSeparator" entry gets its own new Command instead of one from the dictionary. Items marked
 * UnUsed have their Command hidden as soon as the flag is set, and later SetVisibility calls keep
 * them hidden.
 */
using System.Collections.Generic;
using CalraVia.GUI.CommonComponents.WPFCustomComponents;

namespace CalraVia.GUIMaster.Menu
{
    internal class GmMenuItems
    {
        #region Ctor.

        internal GmMenuItems(Dictionary<string, Command> commands,
            Command separatorCommand,
            Command separator2Command)
        {
            // The tree is built once, here; nothing else in this class changes ParentMenus
            // afterwards.
            ParentMenus = CreateMenuItems(commands, separatorCommand, separator2Command);
        }

        #endregion

        #region Internal properties.

        internal GmMenuItem[] ParentMenus { get; set; }

        #endregion

        #region Internal methods.

        /// <summary>
        /// Static, so the tree can be built without an instance. Every key used below except the
        /// "...FinalSeparator" ones must exist in commands. A single missing key makes the
        /// Dictionary indexer throw KeyNotFoundException, and no partial array is returned.
        /// </summary>
        internal static GmMenuItem[] CreateMenuItems(Dictionary<string, Command> commands,
            Command separatorCommand,
            Command separator2Command)
        {
            // The size 9 matches the slots 0 to 8 filled below, one per top-level menu, in display
            // order. Adding a top-level menu means growing this array and giving the new menu its
            // own slot.
            var menuItems = new GmMenuItem[9];

            #region "File" menu.

            // Array order is the order of the submenu entries. "separator" appears twice, and both
            // entries look up the same dictionary key. The last entry builds its Command inline
            // with IsSeparator set, so "fileFinalSeparator" does not need to be in commands. That
            // entry is marked IsLastSeparator.
            var fileMenuItems = new GmMenuItem[] {
                new GmMenuItem("newPrj", commands),
                new GmMenuItem("open", commands),
                new GmMenuItem("mhzImport", commands), 
                new GmMenuItem("separator", commands),
                new GmMenuItem("save", commands),
                new GmMenuItem("saveAs", commands),
                new GmMenuItem("separator", commands),
                new GmMenuItem("exit", commands),
                new GmMenuItem("fileFinalSeparator", new Command() { IsSeparator = true } ) { IsLastSeparator = true }
            };

            var fileMenuItem = new GmMenuItem("file", commands) { Children = fileMenuItems };

            menuItems[0] = fileMenuItem;

            #endregion

            #region "Matricial" menu

            var matricialMenuItems = new GmMenuItem[] { 
                new GmMenuItem("initialMenuMatricial", commands), 
                new GmMenuItem("separator", commands),
                new GmMenuItem("saveMatricial", commands), 
                new GmMenuItem("saveAsMatricial", commands), 
                new GmMenuItem("separator", commands),
                new GmMenuItem("exitMatricial", commands),
                new GmMenuItem("fileMatricialFinalSeparator", new Command() { IsSeparator = true } ) { IsLastSeparator = true } 
            };

            // The UnUsed setter writes to Command.IsVisible, so it relies on Command already being
            // assigned. The constructor assigns it before the object initializer runs. Example: a
            // later SetVisibility(true) on this item sets its Command.IsVisible to true && !true =
            // false. It still calls SetVisibility(true) on each child, and children with their own
            // UnUsed false become visible.
            var MatricialMenuItem = new GmMenuItem("fileMatricial", commands) { UnUsed = true, Children = matricialMenuItems };

            menuItems[1] = MatricialMenuItem;

            #endregion



            #region "Plant Manager" menu

            var plantManagerMenuItems = new GmMenuItem[] 
            { 
                new GmMenuItem("newPlant", commands), 
                new GmMenuItem("openPlant", commands), 
                new GmMenuItem("separator", commands),
                new GmMenuItem("savePlant", commands),
                new GmMenuItem("savePlantAs", commands), 
                new GmMenuItem("separator", commands),
                new GmMenuItem("exitPlant", commands), 
                new GmMenuItem("filePlantManagerFinalSeparator", new Command() { IsSeparator = true } ) { IsLastSeparator = true } 
            };

            // Unlike the "Matricial" menu, this one is not marked UnUsed, so SetVisibility
            // controls it.
            var plantManagerMenuItem = new GmMenuItem("filePlantManager", commands) { Children = plantManagerMenuItems };

            menuItems[2] = plantManagerMenuItem;

            #endregion

            #region "Edit" menu.

            var editMenuItems = new GmMenuItem[] { 
                new GmMenuItem("copy", commands), 
                new GmMenuItem("paste", commands),
                new GmMenuItem("separator", commands),
                new GmMenuItem("selectAll", commands), 
                new GmMenuItem("deselectAll", commands), 
                new GmMenuItem("editFinalSeparator", new Command() { IsSeparator = true } ) { IsLastSeparator = true } 
            };

            var editMenuItem = new GmMenuItem("edit", commands) { Children = editMenuItems };

            menuItems[3] = editMenuItem;

            #endregion

            #region "Device" menu.

            var deviceMenuItems = new GmMenuItem[] { 
                new GmMenuItem("configure", commands),
                new GmMenuItem("separator", commands),
                new GmMenuItem("remove", commands), 
                new GmMenuItem("separator", commands),
                new GmMenuItem("deviceExport", commands),
                new GmMenuItem("deviceImport", commands),
                new GmMenuItem("deviceFinalSeparator", new Command() { IsSeparator = true } ) { IsLastSeparator = true } 
            };

            var deviceMenuItem = new GmMenuItem("device", commands) { Children = deviceMenuItems };

            menuItems[4] = deviceMenuItem;

            #endregion

            #region "Tools" menu.

            // "separator2" entries use a different dictionary key from the plain "separator"
            // entries used in the other menus.
            var toolsMenuItems = new GmMenuItem[] { 
                new GmMenuItem("upload", commands), 
                new GmMenuItem("download", commands),
                new GmMenuItem("updateFrw", commands), 
                new GmMenuItem("requestInfo", commands), 
                new GmMenuItem("separator2", commands),
                new GmMenuItem("import", commands) { UnUsed = true } ,
                new GmMenuItem("separator2", commands) { UnUsed = true } ,
                new GmMenuItem("csvExport", commands) { UnUsed = true },
                new GmMenuItem("toolsFinalSeparator", new Command() { IsSeparator = true } ) { IsLastSeparator = true } 
            };

            var toolsMenuItem = new GmMenuItem("tools", commands) { Children = toolsMenuItems };

            menuItems[5] = toolsMenuItem;

            #endregion

            #region "View" menu.

            // The View menu has no entries. SetVisibility's loop over Children does nothing for
            // it, and only the "view" Command itself is affected.
            var viewMenuItems = new GmMenuItem[] { };

            var viewMenuItem = new GmMenuItem("view", commands) { Children = viewMenuItems };

            menuItems[6] = viewMenuItem;

            #endregion

            #region "Language" menu.

            // Each entry carries IsLanguage = true so code that reads the tree can tell language
            // choices apart from ordinary commands. Unlike the other submenus, this list ends
            // without a final separator.
            var languageMenuItems = new GmMenuItem[] { 
                new GmMenuItem("english", commands) { IsLanguage = true },
                new GmMenuItem("italian", commands) { IsLanguage = true },
                new GmMenuItem("french", commands) { IsLanguage = true },
                new GmMenuItem("german", commands) { IsLanguage = true },
                new GmMenuItem("flemish", commands) { IsLanguage = true },
                new GmMenuItem("spanish", commands) { IsLanguage = true },
                new GmMenuItem("portuguese", commands) { IsLanguage = true },
                new GmMenuItem("arabic", commands) { IsLanguage = true},
                new GmMenuItem("chinese_TW", commands) { IsLanguage = true},
                new GmMenuItem("chinese_CN", commands) { IsLanguage = true},
                new GmMenuItem("turkish", commands) { IsLanguage = true},
                new GmMenuItem("greek", commands) { IsLanguage = true},
                new GmMenuItem("croatian", commands) { IsLanguage = true},
                new GmMenuItem("hungarian", commands) { IsLanguage = true},
                new GmMenuItem("polish", commands) { IsLanguage = true},
                new GmMenuItem("russian", commands) { IsLanguage = true},
                new GmMenuItem("slovenian", commands) { IsLanguage = true}
            };

            var languageMenuItem = new GmMenuItem("language", commands) { Children = languageMenuItems };

            menuItems[7] = languageMenuItem;

            #endregion

            #region "Info" menu.

            // Like the other submenus except Language, this one ends with an inline separator
            // marked IsLastSeparator.
            var infoMenuItems = new GmMenuItem[] { 
                new GmMenuItem("appInfo", commands), 
                new GmMenuItem("supportedVersion", commands),
                new GmMenuItem("checkUpdates", commands), 
                new GmMenuItem("infoFinalSeparator", new Command() { IsSeparator = true } ) { IsLastSeparator = true } 
        };

            var infoMenuItem = new GmMenuItem("info", commands) { Children = infoMenuItems };

            menuItems[8] = infoMenuItem;
            #endregion

            // Every slot from 0 to 8 has been filled, so the caller gets no null entries.
            return menuItems;
        }

        #endregion
    }
}
