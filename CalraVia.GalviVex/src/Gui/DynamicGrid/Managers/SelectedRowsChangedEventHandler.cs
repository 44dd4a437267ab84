/*
 * Declares a delegate that receives a list of GridEXRow objects and returns nothing.
 */
using System.Collections.Generic;
using Janus.Windows.GridEX;

namespace CalraVia.GalviVex.Gui.DynamicGrid.Managers
{
    internal delegate void SelectedRowsChangedEventHandler(List<GridEXRow> selectedRows);
}
