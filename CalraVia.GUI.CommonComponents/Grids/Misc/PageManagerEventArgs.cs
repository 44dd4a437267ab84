using System;

namespace CalraVia.GUI.CommonComponents.Grids.Misc
{
    /// <summary>The page that a page manager (TabManager) selected.</summary>
    public partial class PageManagerEventArgs : EventArgs
    {
        public PageManagerEventArgs(int selectedId)
        {
            SelectedId = selectedId;
        }

        /// <summary>The id that the selected page was added with.</summary>
        public int SelectedId { get; private set; }
    }
}
