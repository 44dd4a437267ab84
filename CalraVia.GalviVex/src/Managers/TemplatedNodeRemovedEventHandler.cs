/*
 * Declares a delegate taking a DynamicNode, a NodeEvent and a list of integer ids.
 */
using System.Collections.Generic;
using CalraVia.GalviVex.Model;

namespace CalraVia.GalviVex.Managers
{
    internal delegate void TemplatedNodeRemovedRequestedCallback(DynamicNode node, NodeEvent nodeEvent, List<int> ids);
}
