/*
 * Declares a delegate that returns a GridEntity for a DynamicNode and a showMsg flag; the tab id
 * may be null because it is int?.
 */
using CalraVia.GalviVex.Model;

namespace CalraVia.GalviVex.Managers
{
    internal delegate GridEntity GridEntityCreationRequestedCallback(DynamicNode dynamicNode, bool showMsg, int? tabId);
}
