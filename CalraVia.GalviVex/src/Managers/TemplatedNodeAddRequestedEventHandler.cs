/*
 * Declares a delegate taking a DynamicNode, a NodeEvent and a new entity id string.
 */
using System;
using CalraVia.GalviVex.Model;

namespace CalraVia.GalviVex.Managers
{
    internal delegate void TemplatedNodeAddRequestedCallback(DynamicNode node, NodeEvent nodeEvent, String newEntityId);
}
