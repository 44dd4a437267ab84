/*
 * Declares a delegate that receives only a TabStripTabMovedEventArgs, with no sender.
 */
using DevComponents.DotNetBar;

namespace CalraVia.GalviVex.Gui.DynamicGrid.Managers
{
    internal delegate void TabManagerPageMovedEventHandler(TabStripTabMovedEventArgs e);
}
