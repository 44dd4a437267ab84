/*
 * Declares a delegate in sender-plus-arguments form that carries PageManagerEventArgs.
 */
using CalraVia.GUI.CommonComponents.Grids.Misc;

namespace CalraVia.GalviVex.Gui.DynamicGrid.Managers
{
    internal delegate void TabManagerEventHandler(object sender, PageManagerEventArgs e);
}
