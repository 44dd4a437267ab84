/*
 * Declares a delegate taking a DynamicNode, a GridCellEntity and a list of NodeEvent objects.
 */
using System.Collections.Generic;
using CalraVia.GalviVex.Model;
using CalraVia.GalviVex.Gui.DynamicGrid.GridEx;

namespace CalraVia.GalviVex.Managers
{
    internal delegate void PropertyModifiedCallback(DynamicNode dynamicNode, GridCellEntity col, List<NodeEvent> nodeEvent);
}
