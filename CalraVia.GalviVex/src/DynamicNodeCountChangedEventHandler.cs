/*
 * Declares a public delegate receiving a publisher id, a node id, a count and a modified flag.
 */
using System;

namespace CalraVia.GalviVex
{
    public delegate void DynamicNodeCountChangedEventHandler(int idPublischer, String nodeId, int count, bool ismodified);
}
