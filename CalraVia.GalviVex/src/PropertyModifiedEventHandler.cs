/*
 * Declares a public delegate carrying a publisher id, a node id, a linked node name and a node
 * value.
 */
using System;

namespace CalraVia.GalviVex
{
    public delegate void PropertyModifiedEventHandler(int idPublisher, String nodeId, String linkedNode, String nodeValue);
}
