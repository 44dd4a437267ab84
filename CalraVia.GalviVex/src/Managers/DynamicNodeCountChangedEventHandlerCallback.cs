/*
 * Declares a delegate that receives a node id, a count and an isModified flag, with no publisher
 * id.
 */
using System;

namespace CalraVia.GalviVex.Managers
{
    internal delegate void DynamicNodeCountChangedEventHandlerCallback(String nodeId, int count, bool isModified);
}
