/*
 * Holds the tab-page editing options: drag and drop, renaming and its shortcut, and the allowed
 * item count per page.
 */
namespace CalraVia.GalviVex.Model
{
    /// <summary>
    /// Contains all the elements about the tab pages edition
    /// </summary>
    internal class TabPagesEditing
    {
        internal bool AllowDragDrop { get; set; }

        internal bool AllowRename { get; set; }

        internal bool EnableRenameShortcut { get; set; }

        internal int MinItemsInPage { get; set; }

        internal int MaxItemsInPage { get; set; }

        internal TabPagesEditing()
        {
            AllowDragDrop = true;
            AllowRename = false;
            EnableRenameShortcut = false;
            MinItemsInPage = 1;
            // By default drag and drop is on, renaming is off, and the item count has no practical
            // upper bound.
            MaxItemsInPage = int.MaxValue;
        }
    }
}
