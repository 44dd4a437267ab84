/*
 * Declares a delegate taking a DynamicNode, a NodeEvent and the GridEntity passed as newEntity.
 */
using CalraVia.GalviVex.Model;

namespace CalraVia.GalviVex.Managers
{
    internal delegate void AddItemToExternalEntityCallback(DynamicNode node, NodeEvent nodeEvent, GridEntity newEntity);
}
