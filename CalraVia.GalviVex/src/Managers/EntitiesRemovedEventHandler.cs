/*
 * Declares a delegate taking a DynamicNode and a list of integer ids.
 */
using System.Collections.Generic;
using CalraVia.GalviVex.Model;

namespace CalraVia.GalviVex.Managers
{
    internal delegate void EntitiesRemovedCallback(DynamicNode node, List<int> ids);
}
